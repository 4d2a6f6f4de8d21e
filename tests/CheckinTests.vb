Public Class CheckinTests

    ''' <summary>ASM-100 edited and its parents locked; in CATIA a new part P-NEW is added to it and
    ''' saved, and CATIA is started again on it.</summary>
    Private Shared Function EditedWithNewPart() As ProgramWindow
        Dim w As New ProgramWindow()
        w.Connect()
        w.Menu("ASM-100", "ToolStripMenuEdit")
        w.WaitForMessage("opened")
        ' Locking the parents is what lets the check pass; opening ASM-100 through Edit without
        ' this step gives the parents message tested below.
        w.Menu("ASM-100", "LockParentsToolStripMenuItem")
        w.WaitForMessage("2 CAD document(s) successfully locked")
        Dim product = Path.Combine(w.WorkDir, "ASM-100.CATProduct")
        ' The new part declares its own number and revision, matching the "add -> A.1" expected
        ' for P-NEW in the check.
        File.WriteAllText(Path.Combine(w.WorkDir, "P-NEW.CATPart"), "<Part PartNumber=""P-NEW"" Revision=""A.1""/>")
        ' The instance is inserted just before the closing tag, so the product now references
        ' P-NEW.CATPart. Its name P-NEW.1 reappears among the rebuilt structure links after
        ' check-in.
        File.WriteAllText(product, File.ReadAllText(product).Replace("</Product>", "<Instance Name=""P-NEW.1"" File=""P-NEW.CATPart""/></Product>"))
        ProgramWindow.StartCad(product)
        Return w
    End Function

    <Fact>
    Public Sub CheckinPossibleShowsTheActionOfEachDocument()
        Using w = EditedWithNewPart()
            w.Click("BtCheckActions")
            Assert.Equal("Information: Checkin can be done", w.WaitForMessage("Checkin"))
            ' Cell 1 is the document number and cell 0 the action. ToDictionary throws on a
            ' repeated number, so each document must have exactly one row.
            Dim actions = w.Rows("DataGridViewCheckin").ToDictionary(Function(r) r(1), Function(r) r(0))
            ' The revision here agrees with the stored generation: after check-in ASM-100 is
            ' expected at generation 4 and shows A.4 in the search grid.
            Assert.Equal("version -> A.4", actions("ASM-100"))
            Assert.Equal("version -> A.3", actions("P-1"))
            Assert.Equal("version -> A.2", actions("SUB-200"))
            Assert.Equal("add -> A.1", actions("P-NEW"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckinPossibleRefusesEachCaseWithItsMessage()
        Dim part = ProgramWindow.NewPart("A")
        ' The catia argument is split on ';'. An empty pair gives no open file, and two different
        ' part paths (the second with "b" before the extension) give two CATIA windows.
        For Each refusal In {({";", "No CATIA file opened"}), ({part & ";" & part.Replace(".CATPart", "b.CATPart"), "Keep only 1 CATIA window"})}
            Using w As New ProgramWindow(catia:=refusal(0))
                w.Connect()
                w.Click("BtCheckActions")
                Assert.Equal("Error: " & refusal(1), w.WaitForMessage(refusal(1)))
            End Using
        Next
        ' Opening through View locks nothing, while Edit without LockParents still leaves the
        ' parents unlocked, so each case gets its own refusal.
        For Each refusal In {({"ToolStripMenuView", "Some CAD documents need to be locked"}), ({"ToolStripMenuEdit", "Some parents CAD documents need to be locked"})}
            Using w As New ProgramWindow()
                w.Connect()
                w.Menu("ASM-100", refusal(0))
                w.WaitForMessage("opened")
                w.Click("BtCheckActions")
                Assert.Equal("Error: " & refusal(1), w.WaitForMessage(refusal(1)))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub DoCheckinVersionsEveryDocumentRebuildsTheLinksAndVersionsTheParents()
        Using w = EditedWithNewPart()
            ' Yes is queued first, so the confirmation question that BtCheckin raises is answered
            ' and the check-in goes ahead.
            w.Answers.Enqueue(DialogResult.Yes)
            w.Click("BtCheckin")
            Assert.Equal("Information: 7 CAD document(s) successfully checked in", w.WaitForMessage("checked in"))
            Dim db = w.Database()
            ' This picks the current generation by number. SelectSingleNode gives Nothing where
            ' none exists, so an assertion that indexes the result would then fail with an
            ' exception.
            Dim current = Function(number As String) DirectCast(db.SelectSingleNode("//Item[@type='CAD' and item_number='" & number & "' and is_current='1']"), XmlElement)
            Dim asm = current("ASM-100")
            Assert.Equal("4", asm("generation").InnerText)
            ' The vault copy named by native_file must equal the edited product in the work
            ' folder, P-NEW instance included.
            Assert.Equal(File.ReadAllText(Path.Combine(w.WorkDir, "ASM-100.CATProduct")), File.ReadAllText(Path.Combine(w.Server, "vault", asm("native_file").InnerText)))
            Assert.Equal("1", current("P-NEW")("generation").InnerText)
            Assert.Equal("Mechanical/Part", current("P-NEW")("classification").InnerText)
            Dim links = db.SelectNodes("//Item[@type='CAD Structure' and source_id='" & asm.GetAttribute("id") & "']").Cast(Of XmlElement)
            ' Sorting makes the comparison independent of the order in which the links were
            ' stored.
            Assert.Equal({"P-1.1", "P-1.2", "P-4.1", "P-NEW.1", "SUB-200.1"}, links.Select(Function(l) l("prirevik_instance_name").InnerText).OrderBy(Function(n) n))
            ' Versioning copies links with their old related_id. Every link must still point at a
            ' current generation, so the links have to be rebuilt against the new generations.
            Assert.All(links, Sub(l) Assert.Equal("1", db.SelectSingleNode("//Item[@id='" & l("related_id").InnerText & "']/is_current").InnerText))
            Dim top = current("TOP-900")
            Assert.Equal("3", top("generation").InnerText)
            ' The parent's link must now point at the new ASM-100 id, not at its previous
            ' generation.
            Assert.Equal(asm.GetAttribute("id"), db.SelectSingleNode("//Item[@type='CAD Structure' and source_id='" & top.GetAttribute("id") & "']/related_id").InnerText)
            ' After check-in, no CAD document may remain locked by any id other than the one
            ' listed.
            Assert.Empty(db.SelectNodes("//Item[@type='CAD']/locked_by_id[text()!='' and text()!='AA000000000000000000000000000002']"))
            Assert.Equal("A.4", w.Rows("DataGridViewSearch").First(Function(r) r(2) = "ASM-100")(3))
        End Using
    End Sub

    <Fact>
    Public Sub AnsweringNoChangesNothing()
        Dim part = ProgramWindow.NewPart("A")
        Using w As New ProgramWindow(catia:=part)
            ' The database text is compared before and after, so any write, even one that rewrites
            ' the same content differently, fails the test.
            Dim before = File.ReadAllText(Path.Combine(w.Server, "PLM.xml"))
            w.Connect()
            w.Answers.Enqueue(DialogResult.No)
            w.Click("BtCheckin")
            Assert.Equal("Question: Do you really want to update all opened CAD documents ?", w.WaitForMessage("really"))
            Assert.Equal(before, File.ReadAllText(Path.Combine(w.Server, "PLM.xml")))
            ' After a No, both buttons must be usable again.
            Assert.True(w.Control(Of Button)("BtCheckin").Enabled)
            Assert.True(w.Control(Of Button)("BtCheckActions").Enabled)
        End Using
    End Sub
End Class
