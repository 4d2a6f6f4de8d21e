' Stand-in for the IOM client library's file transfer (namespace Aras.IOME): files go between the
' server folder's vault and local folders.
Imports System.ComponentModel
Imports System.Threading
Imports Aras.IOM

Namespace Aras.IOME

    Public Class DownloadFilesProgressChangedEventArgs
        Inherits ProgressChangedEventArgs

        Public Sub New(percentage As Integer)
            MyBase.New(percentage, Nothing)
        End Sub
    End Class

    Public Class DownloadFilesCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Public Sub New([error] As Exception)
            MyBase.New([error], False, Nothing)
        End Sub
    End Class

    Public Class CheckinProgressChangedEventArgs
        Inherits ProgressChangedEventArgs

        Public Sub New(percentage As Integer)
            MyBase.New(percentage, Nothing)
        End Sub
    End Class

    Public Class UploadFileCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Public Sub New([error] As Exception, fileName As String)
            MyBase.New([error], False, fileName)
        End Sub
    End Class

    Public Class UploadFilesCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Public Sub New([error] As Exception)
            MyBase.New([error], False, Nothing)
        End Sub
    End Class

    ''' <summary>Copies the File items' vault content into a folder, each as its filename.</summary>
    Public Class CheckoutManager
        Private ReadOnly files As Item

        Public Event DownloadFilesProgressChanged As EventHandler(Of DownloadFilesProgressChangedEventArgs)
        Public Event DownloadFilesCompleted As EventHandler(Of DownloadFilesCompletedEventArgs)

        Public Sub New(files As Item)
            Me.files = files
        End Sub

        ' The copy runs on another thread; the events come through the caller's
        ' SynchronizationContext, so they run after this call has returned.
        Public Sub DownloadFilesAsync(folder As String, threads As Integer)
            Dim context = If(SynchronizationContext.Current, New SynchronizationContext)
            Dim nodes = files.AllNodes
            ' The threads argument is ignored here; one background thread copies the files in
            ' turn.
            Dim worker As New Thread(
                Sub()
                    Dim failure As Exception = Nothing
                    Try
                        For i = 0 To nodes.Count - 1
                            Dim f = nodes(i)
                            File.Copy(files.conn.VaultFile(f.GetAttribute("id")), Path.Combine(folder, f.Item("filename").InnerText), True)
                            Dim percentage = CInt((i + 1) * 100 / nodes.Count)
                            context.Post(Sub(s) RaiseEvent DownloadFilesProgressChanged(Me, New DownloadFilesProgressChangedEventArgs(percentage)), Nothing)
                        Next
                    Catch ex As Exception
                        failure = ex
                    End Try
                    context.Post(Sub(s) RaiseEvent DownloadFilesCompleted(Me, New DownloadFilesCompletedEventArgs(failure)), Nothing)
                End Sub)
            worker.IsBackground = True
            worker.Start()
        End Sub
    End Class

    ''' <summary>Stores the files attached to File items in the vault as new File items.</summary>
    Public Class CheckinManager
        Private ReadOnly files As Item

        Public Event CheckinProgressChanged As EventHandler(Of CheckinProgressChangedEventArgs)
        Public Event UploadFileCompleted As EventHandler(Of UploadFileCompletedEventArgs)
        Public Event UploadFilesCompleted As EventHandler(Of UploadFilesCompletedEventArgs)

        Public Sub New(files As Item)
            Me.files = files
        End Sub

        ''' <summary>Returns the new File items in the order of the attached ones, or an error.</summary>
        Public Function Checkin(threads As Integer) As Item
            Dim inn As New Innovator(files.conn)
            Dim aml As String = "<AML>"
            Dim failure As Exception = Nothing
            Dim count = files.getItemCount()
            ' threads is ignored here too; the files are added one by one on the calling thread,
            ' so each event is raised before Checkin returns.
            For i = 0 To count - 1
                Dim local = files.getItemByIndex(i)
                Dim fileError As Exception = Nothing
                Try
                    Dim req = inn.newItem("File", "add")
                    req.setProperty("filename", local.getProperty("filename"))
                    Dim added = req.apply()
                    If added.isError() Then Throw New IOException(added.getErrorString())
                    Directory.CreateDirectory(Path.GetDirectoryName(files.conn.VaultFile(added.getID())))
                    File.Copy(local.getProperty("actual_filename"), files.conn.VaultFile(added.getID()), True)
                    aml &= added.node.OuterXml
                Catch ex As Exception
                    fileError = ex
                    failure = ex
                End Try
                RaiseEvent UploadFileCompleted(Me, New UploadFileCompletedEventArgs(fileError, local.getProperty("filename") & ": "))
                RaiseEvent CheckinProgressChanged(Me, New CheckinProgressChangedEventArgs(CInt((i + 1) * 100 / count)))
            Next
            RaiseEvent UploadFilesCompleted(Me, New UploadFilesCompletedEventArgs(failure))
            If failure IsNot Nothing Then Return Item.MakeError(files.conn, failure.Message)
            Dim result = inn.newItem()
            result.loadAML(aml & "</AML>")
            Return result
        End Function
    End Class

End Namespace
