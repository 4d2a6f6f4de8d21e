''' <summary>
''' Checks View, Edit and the refresh of the open-document list. It looks at the files downloaded to
''' the working directory, the check-in grid, the main document and revision labels, and the lock
''' states. Errors are read from captured message boxes, and a queued No answers the question that
''' Edit asks when some documents cannot be locked. NewPart writes a single part file for the
''' refresh test.
''' </summary>
Public Class ViewTests

    <Fact>
    Public Sub ViewDownloadsTheStructureAndOpensItInTheCadSystem()
        Using w As New ProgramWindow()
            w.Connect()
            w.Menu("ASM-100", "ToolStripMenuView")
            Assert.Equal("Information: The CAD document 'ASM-100' has been opened in CATIA", w.WaitForMessage("opened"))
            ' Six files, one for each item of ASM-100's current structure; P-5 appears only in an
            ' older revision.
            Assert.Equal({"ASM-100.CATProduct", "P-1.CATPart", "P-2.CATPart", "P-3.CATPart", "P-4.CATPart", "SUB-200.CATProduct"},
                         Directory.GetFiles(w.WorkDir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
            Dim rows = w.Rows("DataGridViewCheckin")
            Assert.Equal({"ASM-100", "P-1", "P-2", "P-3", "P-4", "SUB-200"}, rows.Select(Function(r) r(1)).OrderBy(Function(n) n))
            ' The last row is the main document: a blank first cell, then number, state, revision
            ' and full path.
            Assert.Equal({"", "ASM-100", "Saved", "A.3", Path.Combine(w.WorkDir, "ASM-100.CATProduct")}, rows.Last())
            Assert.Equal("ASM-100", w.Control(Of Label)("LabelMainDocumentNumber").Text)
            Assert.Equal("A.3", w.Control(Of Label)("LabelRevision").Text)
            ' View leaves the locks untouched, unlike Edit.
            Assert.Equal("not locked", w.Rows("DataGridViewSearch")(0)(1))
        End Using
    End Sub

    <Fact>
    Public Sub ViewOfAnOlderRevisionOpensThatVersionsFiles()
        Using w As New ProgramWindow()
            w.Connect()
            ' The revision argument sets the row's generation cell before the menu opens, so View
            ' works on A.1.
            w.Menu("ASM-100", "ToolStripMenuView", revision:="A.1")
            w.WaitForMessage("opened")
            Assert.Equal("A.1", w.Control(Of Label)("LabelRevision").Text)
            Assert.Contains(w.Rows("DataGridViewCheckin"), Function(r) r(1) = "P-5" AndAlso r(3) = "A.1")
        End Using
    End Sub

    <Fact>
    Public Sub ViewWithTheCadSystemNotRunningSaysSo()
        Using w As New ProgramWindow(catia:=Nothing)
            w.Connect()
            w.Menu("ASM-100", "ToolStripMenuView")
            Assert.Equal("Error: CATIA is not started", w.WaitForMessage("CATIA"))
            ' Nothing is downloaded while the CAD system is not running.
            Assert.Empty(Directory.GetFiles(w.WorkDir))
        End Using
    End Sub

    <Fact>
    Public Sub ViewOfAStructureWithoutFilesSaysSo()
        Using w As New ProgramWindow()
            ' Removing P-9's native_file leaves its structure with no file to download.
            w.EditServer(Sub(db) db.SelectSingleNode("//Item[item_number='P-9']").RemoveChild(db.SelectSingleNode("//Item[item_number='P-9']/native_file")))
            w.Connect()
            w.Menu("P-9", "ToolStripMenuView")
            Assert.Equal("Error: No file is attached to this CAD structure", w.WaitForMessage("Error"))
        End Using
    End Sub

    <Fact>
    Public Sub EditLocksTheStructureThenOpensIt()
        Using w As New ProgramWindow()
            w.Connect()
            w.Menu("ASM-100", "ToolStripMenuEdit")
            w.WaitForMessage("opened")
            Assert.Equal(6, w.Rows("DataGridViewCheckin").Count)
            For Each number In {"ASM-100", "P-1", "P-2", "P-3", "P-4", "SUB-200"}
                Assert.Equal("locked by me", w.Rows("DataGridViewSearch").First(Function(r) r(2) = number)(1))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub EditOfAStructureThatCannotBeLockedAsksAndNoStops()
        Using w As New ProgramWindow()
            w.Connect()
            ' Queued before the click, so the question box gets No, which stops the download.
            w.Answers.Enqueue(DialogResult.No)
            w.Menu("ASM-300", "ToolStripMenuEdit")
            Assert.Equal("Question: Some CAD documents can not be locked" & vbCrLf & "Continue downloading ?", w.WaitForMessage("Continue"))
            Assert.Equal("Information: Some CAD documents are still locked", w.WaitForMessage("still locked"))
            ' No files and an empty check-in grid show that the No stopped everything.
            Assert.Empty(Directory.GetFiles(w.WorkDir))
            Assert.Empty(w.Rows("DataGridViewCheckin"))
        End Using
    End Sub

    <Fact>
    Public Sub RefreshListFollowsTheOpenDocuments()
        Dim part = ProgramWindow.NewPart("B")
        Using w As New ProgramWindow(catia:=part)
            ' The part is read from its file: number X-1, state Saved, revision B, then its path.
            Assert.Equal({"", "X-1", "Saved", "B", part}, w.Rows("DataGridViewCheckin").Single())
            ' After the file is rewritten with revision C, the refresh marks it Modified, while
            ' the revision label still shows B.
            File.WriteAllText(part, "<Part PartNumber=""X-1"" Revision=""C""/>")
            w.Click("BtUpdateList")
            Assert.Equal("Modified", w.Rows("DataGridViewCheckin").Single()(2))
            Assert.Equal("X-1", w.Control(Of Label)("LabelMainDocumentNumber").Text)
            Assert.Equal("B", w.Control(Of Label)("LabelRevision").Text)
        End Using
    End Sub
End Class
