' Windows Forms front end that connects an Aras Innovator server, through the IOM library, to a
' running CATIA session. Login builds the server connection and the Innovator object from the form
' fields, then settles on a writable working directory; Logout undoes the button states. The
' search grid's context menu uses the cell last entered by the pointer to pick a row, maps that
' row's chosen generation to an id and dispatches view, edit, lock or report actions. The contacts
' button runs a CATIA contact clash and rewrites the stored contact relationships of the main CAD
' item in one edit. Actions that use inn or conn need a prior successful Login.
Imports System.ComponentModel
Imports Aras.IOM

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1

    Inherits Form
    ''' <summary>
    ''' Connection parameters, copied from the text boxes and the database combo each time Login
    ''' runs.
    ''' </summary>
    Dim serverUrl As String
    Dim db As String
    Dim user As String
    Dim password As String
    Dim myCATIA As INFITF.Application
    ''' <summary>
    ''' Set to the server user id on login and to "" on logout; Closing logs out only while it is
    ''' non-empty, and a Nothing value before any login also compares equal to "" in VB.
    ''' </summary>
    Dim currentUserId As String
    ''' <summary>
    ''' Working directory, resolved at Login and changed by BtChangeWDir; it is used only after a
    ''' write test in that folder succeeds.
    ''' </summary>
    Dim wDir As String
    Dim mainFile As String
    ''' <summary>
    ''' Keyed name of the CAD item that receives the contacts; Load sets it to "".
    ''' </summary>
    Dim mainProductName As String
    Dim mainProductRevision As String
    ''' <summary>
    ''' Item number of the row targeted by the context menu or by the current selection.
    ''' </summary>
    Dim selectedProductName As String
    ''' <summary>
    ''' Last cell entered by the pointer; the context menu reads its RowIndex, which is -1 for the
    ''' header row.
    ''' </summary>
    Dim mouseLocation As DataGridViewCellEventArgs 'variable for mouse location 
    Dim coMgr As Aras.IOME.CheckoutManager
    ''' <summary>
    ''' Contacts from the latest clash, cleared and refilled on each contact update.
    ''' </summary>
    Dim contacts As New List(Of Contact)
    Dim parts As New List(Of String)
    Dim CADsForUpdate As New Collection
    Dim oldId As String

    ''' <summary>
    ''' Created at Login; inn is built on top of it, so both are valid only after a successful
    ''' login.
    ''' </summary>
    Private conn As HttpServerConnection
    Private login_result As Item
    Private inn As Innovator
    Private currentUserItem As Item

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Swaps decimal separators, e.g. "12.5" becomes "12,5"; ReplaceCommaByPoint below reverses it.
    ''' </summary>
    Private Function ReplacePointByComma(ByVal str As String) As String
        Return Replace(str, ".", ",")
    End Function

    Private Function ReplaceCommaByPoint(ByVal str As String) As String
        Return Replace(str, ",", ".")
    End Function

    ''' <summary>
    ''' Rounds to four decimals using Math.Round's default to-even rule: 1.23455 gives 1.2346, but
    ''' 1.23445 gives 1.2344.
    ''' </summary>
    Private Function ArasDecimal(ByVal dec As Decimal) As Decimal
        Return Math.Round(dec, 4)
    End Function

    Private Sub ErrorMessage(ByVal message As String)
        MessageBox.Show(message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub InfoMessage(ByVal message As String)
        MessageBox.Show(message, "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Returns DialogResult.Yes or DialogResult.No, since only those two buttons are shown.
    ''' </summary>
    Private Function QuestionMessage(ByVal message As String) As DialogResult
        Return MessageBox.Show(message, "Question", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
    End Function

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Saved settings pre-fill the fields; a first command-line argument replaces the saved
        ' server URL, args(0) being the program path.
        TBServer.Text = My.MySettings.Default.url
        TBLogin.Text = My.MySettings.Default.login
        SearchItemNumber.Text = My.MySettings.Default.search

        Dim args As String() = System.Environment.GetCommandLineArgs()
        If args.Length > 1 Then
            TBServer.Text = args(1)
        End If

        UpdateInnovatorStatus()
        UpdateDB()
        mainProductName = ""
        mainProductRevision = ""
        UpdateCatiaStatus()
        SearchType.SelectedIndex = 0
        ' With a remembered login, focus moves straight to the password box.
        If TBLogin.Text <> "" Then
            TBPassword.Focus()
        End If
    End Sub

    Private Sub Form1_Closing(sender As Object, e As EventArgs) Handles Me.Closing
        My.MySettings.Default.search = SearchItemNumber.Text
        ' Logs out only when a login set currentUserId, so closing without a connection makes no
        ' server call.
        If currentUserId <> "" Then
            conn.Logout()
        End If
    End Sub

    Private Sub BtLogin_Click(sender As Object, e As EventArgs) Handles BtLogin.Click

        ' The button caption, set by Login and Logout, serves as the connection state.
        If BtLogin.Text = "Connect" Then
            Login()
        Else
            Logout()
        End If

    End Sub


    Private Sub BtDbUpdate_Click(sender As Object, e As EventArgs) Handles BtDbUpdate.Click
        UpdateDB()
    End Sub

    Private Sub BtCheckin_Click(sender As Object, e As EventArgs) Handles BtCheckin.Click

        ' Both buttons stay disabled while the check runs; they are restored on failure or on
        ' "No", and on "Yes" they are left disabled here.
        BtCheckin.Enabled = False
        BtCheckActions.Enabled = False

        If CheckCanCheckin() = False Then
            BtCheckin.Enabled = True
            BtCheckActions.Enabled = True
            Exit Sub
        End If

        If QuestionMessage("Do you really want to update all opened CAD documents ?") = DialogResult.Yes Then
            UploadAllFiles()
        Else
            BtCheckin.Enabled = True
            BtCheckActions.Enabled = True
        End If

    End Sub

    Private Sub BtSearch_Click(sender As Object, e As EventArgs) Handles BtSearch.Click
        Search()
    End Sub

    Private Sub BtUpdateList_Click(sender As Object, e As EventArgs) Handles BtUpdateList.Click
        UpdateCatiaStatus()
    End Sub

    ''' <summary>
    ''' Replaces the PRIREVIK CAD Contacts of the main CAD with the contacts that CATIA's clash
    ''' analysis finds in the active product, each part named by BuildHierarchy.
    ''' </summary>
    Private Sub BtUpdateContacts_Click(sender As Object, e As EventArgs) Handles BtUpdateContacts.Click
        Try
            ' GetObject with no path attaches to a CATIA instance already running and throws if
            ' none is, which the Catch turns into a message.
            myCATIA = GetObject(, "CATIA.Application")
        Catch
            ErrorMessage("CATIA is not started")
            Exit Sub
        End Try
        ActionLabel.Text = "Updating contacts..."
        contacts.Clear()
        ' A new clash on the active document restricted to contact interference; Compute fills
        ' Conflicts, whose items are indexed from 1.
        Dim clash = myCATIA.ActiveDocument.GetWorkbench("SPAWorkbench").Clashes.Add()
        clash.InterferenceType = SPATypeLib.CatClashInterferenceType.catClashInterferenceTypeContact
        clash.Compute()
        For i As Integer = 1 To clash.Conflicts.Count
            Dim conflict = clash.Conflicts.Item(i)
            ' Only conflicts of contact type are kept; each part is named through BuildHierarchy.
            If conflict.Type = SPATypeLib.CatConflictType.catConflictTypeContact Then
                contacts.Add(New Contact With {.Part1 = BuildHierarchy(conflict.FirstProduct), .Part2 = BuildHierarchy(conflict.SecondProduct)})
            End If
        Next

        ' The contacts are attached to the CAD item whose keyed name equals mainProductName; an
        ' unknown name stops before anything is changed.
        Dim cad As Item = inn.getItemByKeyedName("CAD", mainProductName)
        If cad Is Nothing Then
            ErrorMessage("The CAD document '" & mainProductName & "' is not in the database")
            ActionLabel.Text = "No action"
            Exit Sub
        End If
        ' One edit deletes the stored contacts and adds the new ones.
        Dim cadEd As Item = inn.newItem("CAD", "edit")
        cadEd.setID(cad.getID())
        cadEd.removeAttribute("isNew")
        Dim stored As Item = inn.newItem("PRIREVIK CAD Contacts", "get")
        stored.setProperty("source_id", cad.getID())
        stored = stored.apply()
        ' Every stored contact becomes a delete relationship inside the same edit, so old and new
        ' contacts are replaced together by one apply.
        For i As Integer = 0 To stored.getItemCount - 1
            Dim del As Item = inn.newItem("PRIREVIK CAD Contacts", "delete")
            del.setID(stored.getItemByIndex(i).getID())
            cadEd.addRelationship(del)
        Next
        For Each cont As Contact In contacts
            Dim rel As Item = inn.newItem("PRIREVIK CAD Contacts", "add")
            rel.setProperty("prirevik_part1", cont.Part1)
            rel.setProperty("prirevik_part2", cont.Part2)
            cadEd.addRelationship(rel)
        Next
        ' With no stored and no new contacts, the edit carries no relationships; with three new
        ' ones the message reads "3 contact(s) stored on" plus the name.
        Dim result As Item = cadEd.apply()
        If result.isError() Then
            ErrorMessage("ERROR: " & result.getErrorString())
        Else
            InfoMessage(contacts.Count.ToString() + " contact(s) stored on " & mainProductName)
        End If
        ActionLabel.Text = "No action"
    End Sub

    Private Sub BtCheckActions_Click(sender As Object, e As EventArgs) Handles BtCheckActions.Click
        If CheckCanCheckin() = True Then
            InfoMessage("Checkin can be done")
        End If
    End Sub

    Private Sub BtChangeWDir_Click(sender As Object, e As EventArgs) Handles BtChangeWDir.Click
        Dim accepted As Boolean = False
        ' Repeats until the chosen folder passes the write test or the dialog is cancelled, which
        ' keeps the old directory.
        While accepted = False
            Dim newWDir As String
            Dim fdlg = New FolderBrowserDialog
            If fdlg.ShowDialog() = DialogResult.OK Then
                newWDir = fdlg.SelectedPath

                Try
                    ' The test creates writeTest.tmp and removes it; any exception, including
                    ' access denied, rejects the folder and the dialog reopens.
                    Dim tempFilePath = newWDir + "/" + "writeTest.tmp"
                    Dim fs As New System.IO.FileStream(tempFilePath, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write)
                    fs.Close()
                    If My.Computer.FileSystem.FileExists(tempFilePath) = True Then
                        My.Computer.FileSystem.DeleteFile(tempFilePath,
                    FileIO.UIOption.OnlyErrorDialogs,
                    FileIO.RecycleOption.DeletePermanently)
                    End If
                    accepted = True
                    ' An accepted folder is applied to the label and saved in the settings at
                    ' once.
                    wDir = newWDir
                    LabelWorkingDirectory.Text = wDir
                    My.MySettings.Default.wDir = wDir
                    My.MySettings.Default.Save()
                Catch UnauthorizedExcp As UnauthorizedAccessException
                    accepted = False
                Catch Excp As Exception
                    accepted = False
                End Try
            Else
                accepted = True 'exit without change
            End If
        End While
    End Sub

    Private Sub SearchItemNumber_KeyDown(sender As Object, e As KeyEventArgs) Handles SearchItemNumber.KeyDown
        If e.KeyCode = Keys.Enter Then
            Search()
        End If
    End Sub

    Private Sub TBPassword_KeyDown(sender As Object, e As KeyEventArgs) Handles TBPassword.KeyDown  'Connexion via touche entrée
        ' Enter triggers a login only while disconnected, so it never logs out.
        If e.KeyCode = Keys.Enter And BtLogin.Text = "Connect" Then
            Login()
        End If
    End Sub

    Private Sub ContextMenuStrip1_Opening(sender As Object, e As CancelEventArgs) Handles ContextMenuStrip1.Opening
        ' The row comes from mouseLocation, the last cell the pointer entered, not from the
        ' selected row; the menu therefore opens only after the pointer entered a row's cell.
        If mouseLocation Is Nothing OrElse mouseLocation.RowIndex < 0 Then
            e.Cancel = True
            Exit Sub
        End If
        ' The row's item number becomes the target of the menu action.
        selectedProductName = DataGridViewSearch.Rows(mouseLocation.RowIndex).Cells("item_number").Value

        ' The two completeness entries are enabled only for rows classified "Mechanical/Assembly".
        If CStr(DataGridViewSearch.Rows(mouseLocation.RowIndex).Cells("classification").Value) = "Mechanical/Assembly" Then
            ContextMenuStrip1.Items("ToolStripMenuCompletudeReleased").Enabled = True
            ContextMenuStrip1.Items("ToolStripMenuCompletudeAll").Enabled = True
        Else
            ContextMenuStrip1.Items("ToolStripMenuCompletudeReleased").Enabled = False
            ContextMenuStrip1.Items("ToolStripMenuCompletudeAll").Enabled = False
        End If
    End Sub


    Private Sub ContextMenuStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ContextMenuStrip1.ItemClicked
        ContextMenuStrip1.Close()

        ' The "generation" and "id" combo cells hold parallel lists: the index of the shown
        ' generation picks the id at the same index.
        Dim cbId As DataGridViewComboBoxCell
        Dim cbG As DataGridViewComboBoxCell
        Dim result As String
        cbId = DataGridViewSearch.Rows(mouseLocation.RowIndex).Cells("id")
        cbG = DataGridViewSearch.Rows(mouseLocation.RowIndex).Cells("generation")

        Dim i As Integer

        ' Example: generations {"A","B","C"} with "B" shown give index 1, so the id cell takes its
        ' item 1; with no match the id cell keeps its value.
        For i = 0 To cbG.Items.Count - 1
            If cbG.Items(i) = cbG.EditedFormattedValue Then
                cbId.Value = cbId.Items(i)
                Exit For
            End If
        Next
        result = cbId.EditedFormattedValue

        selectedProductName = DataGridViewSearch.Rows(mouseLocation.RowIndex).Cells("item_number").Value
        Select Case e.ClickedItem.Name
            ' View and Edit differ only in the flag passed to DownloadAllFiles, and Edit reruns
            ' Search afterwards; both need CATIA running.
            Case "ToolStripMenuView"
                Try
                    myCATIA = GetObject(, "CATIA.Application")
                Catch
                    ErrorMessage("CATIA is not started")
                    Exit Sub
                End Try
                DownloadAllFiles(result, False)
            Case "ToolStripMenuEdit"
                Try
                    myCATIA = GetObject(, "CATIA.Application")
                Catch
                    ErrorMessage("CATIA is not started")
                    Exit Sub
                End Try
                DownloadAllFiles(result, True)
                Search()
            ' Lock, unlock and the parent variants act on the resolved id without CATIA.
            Case "ToolStripMenuLock"
                LockHierarchy(result)
            Case "ToolStripMenuUnlock"
                UnlockHierarchy(result)
            Case "LockParentsToolStripMenuItem"
                LockParents(result)
            Case "UnlockParentsToolStripMenuItem"
                UnlockParents(result)
            Case "ToolStripMenuCompletudeReleased"
                GenerateCompletenessReport(True)
            Case "ToolStripMenuCompletudeAll"
                GenerateCompletenessReport(False)
        End Select
    End Sub


    Private Sub DataGridViewSearch_RowStateChanged(sender As Object, e As DataGridViewRowStateChangedEventArgs) Handles DataGridViewSearch.RowStateChanged
        ' On selection, only an assembly row with at least one generation keeps its item number;
        ' any other row clears selectedProductName.
        If e.StateChanged = DataGridViewElementStates.Selected And DataGridViewSearch.SelectedRows.Count > 0 Then
            If DirectCast(DataGridViewSearch.SelectedRows(0).Cells("generation"), DataGridViewComboBoxCell).Items.Count > 0 And DataGridViewSearch.SelectedRows(0).Cells("classification").Value = "Mechanical/Assembly" Then
                selectedProductName = DataGridViewSearch.SelectedRows(0).Cells("item_number").Value
            Else
                selectedProductName = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records the cell so ContextMenuStrip1_Opening and ItemClicked know which row the pointer is
    ''' on.
    ''' </summary>
    Private Sub DataGridViewSearch_CellMouseEnter(sender As Object, location As DataGridViewCellEventArgs) Handles DataGridViewSearch.CellMouseEnter
        mouseLocation = location
    End Sub

    Private Sub DataGridViewSearch_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewSearch.CellMouseClick
        ' Mono's DataGridView never shows a row's own ContextMenuStrip on a right click, as Windows does.
        If e.Button = MouseButtons.Right And e.RowIndex >= 0 And Type.GetType("Mono.Runtime") IsNot Nothing Then
            ' Shows the row's own menu at the pointer, which then goes through the same Opening
            ' and ItemClicked handlers.
            DataGridViewSearch.Rows(e.RowIndex).ContextMenuStrip.Show(Cursor.Position)
        End If
    End Sub


    Private Sub TBLogin_Enter(sender As Object, e As EventArgs) Handles TBLogin.Enter
        TBLogin.SelectAll()
    End Sub

    Private Sub TBPassword_Enter(sender As Object, e As EventArgs) Handles TBPassword.Enter
        TBPassword.SelectAll()
    End Sub


    Private Sub Login()
        serverUrl = TBServer.Text
        db = CBDatabase.Text
        user = TBLogin.Text
        ' Login and database are saved before the attempt, so they persist even when the login
        ' fails.
        My.MySettings.Default.login = user
        My.MySettings.Default.db = db
        My.MySettings.Default.Save()
        password = TBPassword.Text

        conn = IomFactory.CreateHttpServerConnection(serverUrl, db, user, password)
        ' The button is disabled during the blocking conn.Login call and re-enabled whatever the
        ' result.
        BtLogin.Text = "Connecting..."
        BtLogin.Enabled = False
        login_result = conn.Login()


        If login_result.isError Then
            ErrorMessage("Login failed")
            BtLogin.Text = "Connect"
            BtLogin.Enabled = True
        Else
            BtLogin.Text = "Disconnect"
            BtLogin.Enabled = True

            inn = IomFactory.CreateInnovator(conn)
            currentUserId = conn.getUserID()
            currentUserItem = inn.getItemById("User", currentUserId)
            ' Working directory order: the user's "working_directory" property on the server, then
            ' the saved setting, then "" when neither folder exists.
            wDir = currentUserItem.getProperty("working_directory")
            If Not My.Computer.FileSystem.DirectoryExists(wDir) Then
                wDir = My.MySettings.Default.wDir
                If Not My.Computer.FileSystem.DirectoryExists(wDir) Then
                    wDir = ""
                End If
            End If

            ' A folder that exists but cannot take a test file is also treated as unset.
            If Not wDir = "" Then
                Try
                    Dim tempFilePath = wDir + "/" + "writeTest.tmp"
                    Dim fs As New System.IO.FileStream(tempFilePath, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write)
                    fs.Close()
                    If My.Computer.FileSystem.FileExists(tempFilePath) = True Then
                        My.Computer.FileSystem.DeleteFile(tempFilePath,
                    FileIO.UIOption.OnlyErrorDialogs,
                    FileIO.RecycleOption.DeletePermanently)
                    End If
                Catch Excp As Exception
                    wDir = ""
                End Try
            End If
            ' The prompt repeats until a writable folder is chosen; cancelling leaves wDir at "",
            ' so the loop runs again and a connected session always ends with a working directory.
            While wDir = ""
                InfoMessage("Select a working directory")
                Dim fdlg = New FolderBrowserDialog
                If fdlg.ShowDialog() = DialogResult.OK Then
                    wDir = fdlg.SelectedPath

                    Try
                        Dim tempFilePath = wDir + "/" + "writeTest.tmp"
                        Dim fs As New System.IO.FileStream(tempFilePath, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write)
                        fs.Close()
                        If My.Computer.FileSystem.FileExists(tempFilePath) = True Then
                            My.Computer.FileSystem.DeleteFile(tempFilePath,
                    FileIO.UIOption.OnlyErrorDialogs,
                    FileIO.RecycleOption.DeletePermanently)
                        End If
                    Catch Excp As Exception
                        wDir = ""
                    End Try
                End If
            End While
            ' The resolved folder is saved so the next login can fall back to it.
            My.MySettings.Default.wDir = wDir
            My.MySettings.Default.Save()

            UpdateInnovatorStatus()
            BtCheckin.Enabled = True
            BtSearch.Enabled = True
            BtCheckActions.Enabled = True
            ' While connected, the database list cannot be refreshed, and the actions needing inn
            ' are enabled.
            BtDbUpdate.Enabled = False
            BtChangeWDir.Enabled = True
            Search()

        End If
        ' Runs after both a failed and a successful login.
        UpdateCatiaStatus()
    End Sub


    Private Sub Logout()
        conn.Logout()
        BtLogin.Text = "Connect"
        ' Clearing currentUserId stops Form1_Closing from logging out a second time.
        currentUserId = ""
        wDir = ""
        EmptyDataGrid()
        UpdateInnovatorStatus()
        ' Button states mirror those set by a successful Login.
        BtCheckActions.Enabled = False
        BtCheckin.Enabled = False
        BtSearch.Enabled = False
        BtDbUpdate.Enabled = True
        BtChangeWDir.Enabled = False
        UpdateCatiaStatus()
    End Sub

End Class
