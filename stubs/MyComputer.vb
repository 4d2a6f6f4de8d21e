' Stand-in for one member of the Visual Basic runtime under Mono, compiled into the program:
' My.Computer.FileSystem. There the runtime's FileSystemProxy.DeleteFile deletes through
' DeleteDirectory and throws DirectoryNotFoundException, so every working directory failed its
' write test and the folder prompt never ended. FileIO.FileSystem has the FileExists,
' DirectoryExists and DeleteFile that the program calls, and its DeleteFile works.
Namespace My

    Partial Friend Class MyComputer

        Public Shadows ReadOnly Property FileSystem As Global.Microsoft.VisualBasic.FileIO.FileSystem
            Get
                Return New Global.Microsoft.VisualBasic.FileIO.FileSystem
            End Get
        End Property
    End Class
End Namespace
