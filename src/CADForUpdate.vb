''' <summary>
''' A CAD to version at check-in: its current id, the id of its new version, and the ids of its
''' current parents, keyed by id.
''' </summary>
Public Class CADForUpdate
    Public oldId As String
    Public newId As String
    Public parents As New Collection

    Public Sub New(ByVal oldId As String)
        Me.oldId = oldId
    End Sub
End Class
