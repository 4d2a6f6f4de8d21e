''' <summary>
''' Checks the search grid: one row per item in item-number order, with its lock state, number,
''' current revision, type, system, state and file, and a revision list in each row. It also checks
''' narrowing the search by pattern and by type.
''' </summary>
Public Class SearchTests

    <Fact>
    Public Sub SearchListsOneRowAnItemWithItsRevisionsLockAndFile()
        Using w As New ProgramWindow()
            ' P-2 is locked with the id the lock tests treat as the user's, so its row must read
            ' "locked by me".
            w.EditServer(Sub(db) db.SelectSingleNode("//Item[item_number='P-2']").AppendChild(db.CreateElement("locked_by_id")).InnerText = "AA000000000000000000000000000001")
            w.Connect()
            Dim rows = w.Rows("DataGridViewSearch")
            ' Column 2 holds the item number, column 1 the lock state, and column 0 is left out of
            ' the row check below.
            Assert.Equal({"ASM-100", "ASM-300", "P-1", "P-2", "P-3", "P-4", "P-5", "P-9", "SUB-200", "TOP-900"}, rows.Select(Function(r) r(2)))
            Assert.Equal({"not locked", "ASM-100", "A.3", "Mechanical/Assembly", "CATIA V5R32", "Preliminary", "ASM-100.CATProduct"}, rows(0).Skip(1))
            Assert.Equal("locked by me", rows(3)(1))
            Assert.Equal("locked by other", rows(7)(1))
            Dim revisions As New List(Of String)
            ' The generation cell is a combo box that lists every revision of the item in order.
            w.Run(Sub() revisions.AddRange(DirectCast(w.Control(Of DataGridView)("DataGridViewSearch").Rows(0).Cells("generation"), DataGridViewComboBoxCell).Items.Cast(Of String)))
            Assert.Equal({"A.1", "A.2", "A.3"}, revisions)
        End Using
    End Sub

    <Fact>
    Public Sub APatternAndATypeNarrowTheSearch()
        Using w As New ProgramWindow()
            w.Connect()
            w.Type("SearchItemNumber", "P-1*")
            w.Click("BtSearch")
            Assert.Equal({"P-1"}, w.Rows("DataGridViewSearch").Select(Function(r) r(2)))
            w.Type("SearchItemNumber", "*")
            ' With index 2 of the type list, only the four ASM, SUB and TOP items remain.
            w.Run(Sub() w.Control(Of ComboBox)("SearchType").SelectedIndex = 2)
            w.PressEnter("SearchItemNumber")
            Assert.Equal({"ASM-100", "ASM-300", "SUB-200", "TOP-900"}, w.Rows("DataGridViewSearch").Select(Function(r) r(2)))
            w.Type("SearchItemNumber", "NOTHING*")
            w.Click("BtSearch")
            Assert.Empty(w.Rows("DataGridViewSearch"))
        End Using
    End Sub
End Class
