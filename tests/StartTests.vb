''' <summary>
''' Checks what the window shows before any login: the status bar, the server path taken from the
''' first argument, and the saved database and login. On a folder that holds no server, it checks
''' for the error, the disabled Connect button and the empty document labels.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartShowsTheServerDatabaseAndTheCadSystem()
        Using w As New ProgramWindow()
            Assert.Equal("Not connected", w.Status("ToolStripStatusLabelIdentity"))
            Assert.Equal("CATIA V5R32 SP1", w.Status("ToolStripStatusLabel1"))
            Assert.Equal(w.Server, w.Control(Of TextBox)("TBServer").Text)
            Assert.Equal("PLM", w.Control(Of ComboBox)("CBDatabase").Text)
            Assert.Equal("jdoe", w.Control(Of TextBox)("TBLogin").Text)
            Assert.True(w.Control(Of Button)("BtLogin").Enabled)
            Assert.Empty(w.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub StartOnAFolderThatIsNoServerSaysSoAndCannotConnect()
        ' catia:=Nothing starts with the CAD system not running, so the status bar reports that as
        ' well.
        Using w As New ProgramWindow(catia:=Nothing, argument:="/nonexistent/server")
            Assert.StartsWith("Error: Unable to get Database list", w.WaitForMessage("Database list"))
            Assert.False(w.Control(Of Button)("BtLogin").Enabled)
            Assert.Equal("CATIA not started", w.Status("ToolStripStatusLabel1"))
            Assert.Equal("-", w.Control(Of Label)("LabelMainDocumentNumber").Text)
            Assert.Equal("-", w.Control(Of Label)("LabelRevision").Text)
        End Using
    End Sub
End Class
