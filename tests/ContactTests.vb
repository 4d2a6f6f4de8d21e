''' <summary>
''' Checks the contacts update on an opened structure: its message, that a second run replaces the
''' stored contacts rather than adding to them, and the contact items written to the server copy. It
''' also checks the error for a product that the server lacks.
''' </summary>
Public Class ContactTests

    <Fact>
    Public Sub UpdateContactsReplacesTheMainCadsContactsWithTheCadSystems()
        Using w As New ProgramWindow()
            w.Connect()
            w.Menu("ASM-100", "ToolStripMenuView")
            w.WaitForMessage("opened")
            ' Each pass must add exactly one more matching message, while the server still ends
            ' with two stored contacts, not four.
            For Each pass In {1, 2}
                w.Click("BtUpdateContacts")
                Assert.Equal(pass, w.Messages.Where(Function(m) m = "Information: 2 contact(s) stored on ASM-100").Count())
            Next
            Dim db = w.Database()
            Dim asmId = db.SelectSingleNode("//Item[item_number='ASM-100' and is_current='1']/@id").Value
            ' Each stored contact becomes "part1 ~ part2", so both ends compare as one string, and
            ' the strings are sorted before the check.
            Dim stored = db.SelectNodes("//Item[@type='PRIREVIK CAD Contacts' and source_id='" & asmId & "']").Cast(Of XmlElement).Select(Function(c) c("prirevik_part1").InnerText & " ~ " & c("prirevik_part2").InnerText)
            Assert.Equal({"ASM-100 / P-1 (P-1.1) ~ ASM-100 / P-4 (P-4.1)", "ASM-100 / SUB-200 (SUB-200.1) / P-2 (P-2.1) ~ ASM-100 / SUB-200 (SUB-200.1) / P-3 (P-3.1)"}, stored.OrderBy(Function(c) c))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateContactsOfAProductTheServerLacksSaysSo()
        Dim part = ProgramWindow.NewPart("A")
        Using w As New ProgramWindow(catia:=part)
            w.Connect()
            w.Click("BtUpdateContacts")
            Assert.Equal("Error: The CAD document 'X-1' is not in the database", w.WaitForMessage("X-1"))
        End Using
    End Sub
End Class
