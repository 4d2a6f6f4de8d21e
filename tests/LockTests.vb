''' <summary>
''' Checks locking and unlocking of a whole structure and of an item's parents through the row
''' menus, using the message counts and the lock column of the search grid. LockOnServer edits the
''' server copy before Connect, so the grid starts with those locks. LockState reads column 1 of the
''' row whose column 2 holds the item number.
''' </summary>
Public Class LockTests
    ''' <summary>
    ''' The tests expect rows locked with this id to read "locked by me"; SearchTests uses the same
    ''' id for P-2.
    ''' </summary>
    Private Const Me_ As String = "AA000000000000000000000000000001"

    Private Shared Function LockState(w As ProgramWindow, itemNumber As String) As String
        ' First throws if no row has that number, which makes a missing item fail the test at
        ' once.
        Return w.Rows("DataGridViewSearch").First(Function(r) r(2) = itemNumber)(1)
    End Function

    Private Shared Sub LockOnServer(w As ProgramWindow, xpath As String)
        w.EditServer(Sub(db)
                         ' Each node the xpath matches gets a locked_by_id child set to Me_; the
                         ' callers pass is_current='1', so only current revisions are locked.
                         For Each cad As XmlElement In db.SelectNodes(xpath)
                             cad.AppendChild(db.CreateElement("locked_by_id")).InnerText = Me_
                         Next
                     End Sub)
    End Sub

    <Fact>
    Public Sub LockHierarchyLocksTheItemAndEveryCadBelowIt()
        Using w As New ProgramWindow()
            w.Connect()
            w.Menu("ASM-100", "ToolStripMenuLock")
            ' The count is of CAD documents, so seven are reported for the six items checked
            ' below.
            Assert.Equal("Information: 7 CAD document(s) successfully locked", w.WaitForMessage("locked"))
            For Each number In {"ASM-100", "P-1", "P-4", "SUB-200", "P-2", "P-3"}
                Assert.Equal("locked by me", LockState(w, number))
            Next
            ' P-5 and TOP-900 lie outside ASM-100's current structure and stay unlocked.
            Assert.Equal("not locked", LockState(w, "P-5"))
            Assert.Equal("not locked", LockState(w, "TOP-900"))
        End Using
    End Sub

    <Fact>
    Public Sub LockHierarchyNamesTheCadLockedByAnotherAndLocksTheOthers()
        Using w As New ProgramWindow()
            w.Connect()
            w.Menu("ASM-300", "ToolStripMenuLock")
            Dim message = w.WaitForMessage("locked")
            ' The message starts with the count that was locked, then lists each refused document
            ' on its own line ending in CRLF; here the only one is P-9, which is locked by
            ' another.
            Assert.StartsWith("Error: 2 CAD document(s) successfully locked" & vbCrLf & "Following CAD documents can not be locked:", message)
            Assert.EndsWith(" P-9" & vbCrLf, message)
            Assert.Equal("locked by me", LockState(w, "ASM-300"))
            Assert.Equal("locked by other", LockState(w, "P-9"))
        End Using
    End Sub

    <Fact>
    Public Sub UnlockHierarchyUnlocksTheItemAndEveryCadBelowIt()
        Using w As New ProgramWindow()
            LockOnServer(w, "//Item[is_current='1' and (item_number='ASM-100' or item_number='P-1' or item_number='P-4' or item_number='SUB-200')]")
            w.Connect()
            w.Menu("ASM-100", "ToolStripMenuUnlock")
            Assert.Equal("Information: 7 CAD document(s) successfully unlocked", w.WaitForMessage("unlocked"))
            ' P-9 is skipped because it stays locked by another.
            Assert.All(w.Rows("DataGridViewSearch").Where(Function(r) r(2) <> "P-9"), Sub(r) Assert.Equal("not locked", r(1)))
        End Using
    End Sub

    <Fact>
    Public Sub LockParentsLocksTheItemAndItsCurrentParentsOnly()
        Using w As New ProgramWindow()
            w.Connect()
            w.Menu("P-4", "LockParentsToolStripMenuItem")
            Assert.Equal("Information: 3 CAD document(s) successfully locked", w.WaitForMessage("locked"))
            For Each number In {"P-4", "ASM-100", "TOP-900"}
                Assert.Equal("locked by me", LockState(w, number))
            Next
            ' The ?. and the & "" turn a missing node into an empty string, so generation 1 of
            ' TOP-900 must carry no lock: only the current parent is locked.
            Assert.Equal("", w.Database().SelectSingleNode("//Item[item_number='TOP-900' and generation='1']/locked_by_id")?.InnerText & "")
        End Using
    End Sub

    <Fact>
    Public Sub UnlockParentsUnlocksTheItemAndItsCurrentParents()
        Using w As New ProgramWindow()
            LockOnServer(w, "//Item[is_current='1' and (item_number='ASM-100' or item_number='TOP-900')]")
            w.Connect()
            w.Menu("ASM-100", "UnlockParentsToolStripMenuItem")
            Assert.Equal("Information: 2 CAD document(s) successfully unlocked", w.WaitForMessage("unlocked"))
            Assert.Equal("not locked", LockState(w, "ASM-100"))
            Assert.Equal("not locked", LockState(w, "TOP-900"))
        End Using
    End Sub
End Class
