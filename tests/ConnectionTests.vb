''' <summary>
''' Drives the program's window through ProgramWindow to check several behaviours: listing the
''' server's databases, logging in by button and by Enter, disconnecting, choosing the working
''' directory, and what closing does. Each test opens its own window on a fresh copy of the sample
''' server. It then checks control text, enabled state, grid rows, captured message boxes and the
''' saved settings. Folders and answers must be queued before the action that opens a dialog,
''' because the window thread's timer takes them from the queues when it closes each box.
''' </summary>
Public Class ConnectionTests

    <Fact>
    Public Sub UpdateDbListsTheServerDatabasesAndChoosesTheSavedOneAgain()
        Using w As New ProgramWindow(argument:="/nonexistent/server")
            ' Copying PLM.xml as ARCHIVE.xml gives the server copy a second database, so the list
            ' must hold two entries in that order with the saved PLM still chosen.
            File.Copy(Path.Combine(w.Server, "PLM.xml"), Path.Combine(w.Server, "ARCHIVE.xml"))
            ' The window started on a folder that does not exist, so only after typing the real
            ' server copy's path can the update find any databases.
            w.Type("TBServer", w.Server)
            w.Click("BtDbUpdate")
            Assert.Equal({"ARCHIVE", "PLM"}, w.Control(Of ComboBox)("CBDatabase").Items.Cast(Of String))
            Assert.Equal("PLM", w.Control(Of ComboBox)("CBDatabase").Text)
            Assert.True(w.Control(Of Button)("BtLogin").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectShowsTheUserTheWorkingDirectoryAndTheItems()
        Using w As New ProgramWindow()
            w.Connect()
            Assert.Equal("Disconnect", w.Control(Of Button)("BtLogin").Text)
            Assert.Equal("John Doe", w.Status("ToolStripStatusLabelIdentity"))
            Assert.Equal(w.WorkDir, w.Control(Of Label)("LabelWorkingDirectory").Text)
            Assert.True(w.Control(Of Button)("BtSearch").Enabled)
            Assert.True(w.Control(Of Button)("BtCheckin").Enabled)
            ' The database list cannot be refreshed while connected; the disconnect test checks
            ' that it is enabled again afterwards.
            Assert.False(w.Control(Of Button)("BtDbUpdate").Enabled)
            ' Ten rows means every sample item is listed on connect, because the constructor saves
            ' the search pattern as "*".
            Assert.Equal(10, w.Rows("DataGridViewSearch").Count)
            Assert.Empty(w.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub EnterInThePasswordConnectsAndAWrongOneFails()
        Using w As New ProgramWindow()
            w.Type("TBPassword", "wrong")
            w.PressEnter("TBPassword")
            ' A captured message reads caption, then ": ", then the box text; WaitForMessage
            ' returns the first one holding the given words.
            Assert.Equal("Error: Login failed", w.WaitForMessage("Login"))
            Assert.Equal("Connect", w.Control(Of Button)("BtLogin").Text)
            Assert.Equal("Not connected", w.Status("ToolStripStatusLabelIdentity"))
            w.Type("TBPassword", "innovator")
            w.PressEnter("TBPassword")
            Assert.Equal("Disconnect", w.Control(Of Button)("BtLogin").Text)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheServersFolderTheSavedOneElseTheChosenOneIsTheWorkingDirectory()
        ' A fresh folder that exists, so the saved setting is usable when the server gives no
        ' working directory.
        Dim saved = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        ' With serverWorkDir False, the user's working_directory on the server copy is left as the
        ' sample has it instead of being set to WorkDir.
        Using w As New ProgramWindow(serverWorkDir:=False, savedWorkDir:=saved)
            w.Connect()
            Assert.Equal(saved, w.Control(Of Label)("LabelWorkingDirectory").Text)
        End Using
        ' A saved folder that does not exist makes the program ask for one, and the dialog closer
        ' answers with the queued WorkDir.
        Using w As New ProgramWindow(serverWorkDir:=False, savedWorkDir:="/nonexistent")
            w.Folders.Enqueue(w.WorkDir)
            w.Connect()
            Assert.Equal("Information: Select a working directory", w.WaitForMessage("working directory"))
            Assert.Equal(w.WorkDir, w.Control(Of Label)("LabelWorkingDirectory").Text)
            Assert.Equal(w.WorkDir, ProgramWindow.Settings.wDir)
            ' Choosing the folder must leave no files behind in it.
            Assert.Empty(Directory.GetFiles(w.WorkDir))
        End Using
    End Sub

    <Fact>
    Public Sub DisconnectClearsAll()
        Using w As New ProgramWindow()
            w.Connect()
            ' The same button now reads Disconnect, so a second click logs out.
            w.Click("BtLogin")
            Assert.Empty(w.Rows("DataGridViewSearch"))
            Assert.Equal("Not connected", w.Status("ToolStripStatusLabelIdentity"))
            Assert.Equal("No working directory", w.Control(Of Label)("LabelWorkingDirectory").Text)
            Assert.Equal("Connect", w.Control(Of Button)("BtLogin").Text)
            Assert.True(w.Control(Of Button)("BtDbUpdate").Enabled)
            Assert.False(w.Control(Of Button)("BtSearch").Enabled)
            Assert.False(w.Control(Of Button)("BtCheckin").Enabled)
            ' The call is late-bound on the private connection field, and after logout the
            ' connection has no user id.
            Assert.Null(w.Field("conn").getUserID())
        End Using
    End Sub

    <Fact>
    Public Sub ChangeWorkingDirectoryTakesAWritableFolderAndSavesIt()
        Using w As New ProgramWindow()
            w.Connect()
            Dim chosen = Directory.CreateDirectory(Path.Combine(w.WorkDir, "other")).FullName
            ' Queued before the click, so the folder dialog the click opens is answered with this
            ' folder.
            w.Folders.Enqueue(chosen)
            w.Click("BtChangeWDir")
            Assert.Equal(chosen, w.Control(Of Label)("LabelWorkingDirectory").Text)
            Assert.Equal(chosen, ProgramWindow.Settings.wDir)
            Assert.Empty(Directory.GetFiles(chosen))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingSavesTheSearchTextAndLogsOut()
        ' There is no Using block because the connection has to be fetched before Dispose closes
        ' the form, and the checks run after closing.
        Dim w As New ProgramWindow()
        w.Connect()
        w.Type("SearchItemNumber", "P-*")
        Dim conn = w.Field("conn")
        w.Dispose()
        Assert.Equal("P-*", ProgramWindow.Settings.search)
        Assert.Null(conn.getUserID())
    End Sub
End Class
