''' <summary>
''' Runs the completeness report from the row menu and reads the saved workbook from the working
''' directory as XML, by sheet name and cell address. Report loads the file named after the item.
''' Cell returns a cell's value, or its formula when what is "formula", and Nothing when the cell is
''' absent. The tests check the sheet order, summary rows and formulas, the per-revision and
''' per-pair sheets, and the refusals when there are too few revisions.
''' </summary>
Public Class ReportTests

    ''' <summary>The saved workbook: sheet name, then cell address, then what the cell holds.</summary>
    Private Shared Function Report(w As ProgramWindow, item As String) As XmlDocument
        Dim book As New XmlDocument
        book.Load(Path.Combine(w.WorkDir, "CAD COMPLETENESS REPORT " & item & ".xlsx"))
        Return book
    End Function

    Private Shared Function Cell(book As XmlDocument, sheet As String, address As String, Optional what As String = "value") As String
        ' The ?. makes an absent cell or attribute come back as Nothing instead of throwing.
        Return book.SelectSingleNode("//Sheet[@name=""" & sheet & """]/Cell[@address='" & address & "']/@" & what)?.Value
    End Function

    <Fact>
    Public Sub ReportOfAllRevisionsComparesEachPairOfSuccessiveRevisions()
        Using w As New ProgramWindow()
            w.Connect()
            w.Menu("ASM-100", "ToolStripMenuCompletudeAll")
            Assert.Equal("Information: The CAD completeness report has been saved in your working directory.", w.WaitForMessage("report"))
            Dim book = Report(w, "ASM-100")
            ' Each revision gets an α1 and an α2 sheet, and from the second revision on, a sheet
            ' comparing it with the one before follows its own sheets: A.1->A.2 comes after A.2's.
            Assert.Equal({"Summary", "A.1|α1", "A.1|α2", "A.2|α1", "A.2|α2", "A.1->A.2", "A.3|α1", "A.3|α2", "A.2->A.3"},
                         book.SelectNodes("//Sheet/@name").Cast(Of XmlAttribute).Select(Function(a) a.Value))
            Assert.Equal("2026-05-28", Cell(book, "Summary", "A3"))
            Assert.Equal("A.2 -> A.3", Cell(book, "Summary", "B4"))
            ' The summary row for the last pair counts the rows of that pair's sheet, P3 to P9,
            ' whose column P equals 1.
            Assert.Equal("=COUNTIF('[Book1]A.2->A.3'!$P$3:'[Book1]A.2->A.3'!$P$9,""=1"")", Cell(book, "Summary", "D4", "formula"))
            ' The summary sheet carries six charts.
            Assert.Equal(6, book.SelectNodes("//Sheet[@name='Summary']/Chart").Count)
            ' α1: the requirement coefficients of P-1 (Critical, High, Low), α2: the contact both ways.
            Assert.Equal("ASM-100 / P-1 (P-1.1)", Cell(book, "A.3|α1", "A3"))
            Assert.Equal({"1", "0.8", "0.2"}, {"D3", "E3", "F3"}.Select(Function(a) Cell(book, "A.3|α1", a)))
            Assert.Equal({"1", "1"}, {"E3", "D4"}.Select(Function(a) Cell(book, "A.3|α2", a)))
            ' P-1's surface changed from 12.5 to 14.25; P-4 is created and P-5 deleted.
            Assert.Equal({"12.5", "14.25"}, {"C3", "I3"}.Select(Function(a) Cell(book, "A.1->A.2", a)))
            ' The formula starts by testing that I3 + C3, here 14.25 + 12.5, is above zero.
            Assert.StartsWith("=IF($I$3+$C$3 > 0", Cell(book, "A.1->A.2", "O3", "formula"))
            Assert.Equal("1", Cell(book, "A.2->A.3", "P3"))
            Assert.Equal({"ASM-100 / P-4 (P-4.1)", "1"}, {"G5", "Q5"}.Select(Function(a) Cell(book, "A.2->A.3", a)))
            ' A created part is named in column G and flagged in Q, while a deleted one is named
            ' in column A and flagged in R.
            Assert.Equal({"ASM-100 / P-5 (P-5.1)", "1"}, {"A8", "R8"}.Select(Function(a) Cell(book, "A.2->A.3", a)))
        End Using
    End Sub

    <Fact>
    Public Sub ReportGivesARequirementNamedAsTheStartOfAnotherItsOwnColumn()
        Using w As New ProgramWindow()
            ' Adds a Medium requirement titled Load and links it to an existing source id through
            ' a requirements relation; its title is the start of "Load capacity".
            w.EditServer(Sub(db) db.DocumentElement.InnerXml &= "<Item type='Requirement' id='EA9'><req_rm_title>Load</req_rm_title><req_priority>Medium</req_priority></Item>" &
                "<Item type='PRIREVIK CAD Requirements' id='EB9'><source_id>CA000000000000000000000000000005</source_id><related_id>EA9</related_id></Item>")
            w.Connect()
            w.Menu("ASM-100", "ToolStripMenuCompletudeAll")
            w.WaitForMessage("report")
            Dim book = Report(w, "ASM-100")
            ' P-4 (row 5) has Load capacity (D), Corrosion (G) and Load.
            Assert.Equal({"Load capacity", "Load", "1", "0.5"}, {"D1", "H1", "D5", "H5"}.Select(Function(a) Cell(book, "A.3|α1", a)))
        End Using
    End Sub

    <Fact>
    Public Sub ReportOfReleasedRevisionsDatesThemByRelease()
        Using w As New ProgramWindow()
            w.Connect()
            w.Menu("ASM-100", "ToolStripMenuCompletudeReleased")
            w.WaitForMessage("report")
            Dim book = Report(w, "ASM-100")
            ' Counting only released revisions gives six sheets, against nine for all revisions.
            Assert.Equal(6, book.SelectNodes("//Sheet").Count)
            Assert.Equal("2026-06-01", Cell(book, "Summary", "A3"))
            Assert.Equal("A.1 -> A.2", Cell(book, "Summary", "B3"))
        End Using
    End Sub

    <Fact>
    Public Sub ReportNeedsTwoRevisionsAndAnAssembly()
        Using w As New ProgramWindow()
            w.Connect()
            w.Menu("SUB-200", "ToolStripMenuCompletudeAll")
            Assert.Equal("Information: The CAD Item should have at least 2 revisions.", w.WaitForMessage("at least"))
            w.Menu("TOP-900", "ToolStripMenuCompletudeReleased")
            Assert.Equal("Information: The CAD Item should have at least 2 released revisions.", w.WaitForMessage("released revisions"))
            ' Neither refusal writes a file to the working directory.
            Assert.Empty(Directory.GetFiles(w.WorkDir))
            ' For the part P-1, both report entries are disabled; MenuEntryEnabled opens and
            ' closes the menu without clicking anything.
            Assert.False(w.MenuEntryEnabled("P-1", "ToolStripMenuCompletudeAll"))
            Assert.False(w.MenuEntryEnabled("P-1", "ToolStripMenuCompletudeReleased"))
        End Using
    End Sub
End Class
