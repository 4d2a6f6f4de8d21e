' Links a Windows Forms tool to an Aras Innovator server and a running CATIA session, so that CAD
' documents can be listed, locked, unlocked, downloaded and prepared for check-in. UpdateDB and
' UpdateInnovatorStatus fill the connection and identity parts of the form, UpdateCatiaStatus
' reads the open CATIA documents into the check-in grid, and Search fills the search grid with one
' row per CAD item number. The lock, unlock and download methods expand a CAD structure or its
' parent chain on the server, act on each CAD item, then call Search again so the grid shows the
' new lock states. CheckCanCheckin runs a chain of guards before a check-in and uses
' FindCADParents, which shares the CADsForUpdate collection with LockParents and UnlockParents.
' Downloads run asynchronously through a CheckoutManager whose completion handler opens the main
' file in CATIA.
Imports System.IO
Imports System
Imports System.Reflection
Imports Aras.IOM
Imports Aras.IOME

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the database list from the URL typed in TBServer. The URL is saved to settings
    ''' before the server is contacted, so an unreachable URL is still stored. The connection is
    ''' used only to list databases and is dropped again on both success and failure, and login
    ''' stays disabled unless at least one database came back.
    ''' </summary>
    Private Sub UpdateDB()
        CBDatabase.Items.Clear()
        BtLogin.Enabled = False
        If conn IsNot Nothing Then
            conn = Nothing
        End If
        serverUrl = TBServer.Text
        My.Settings.url = serverUrl
        My.Settings.Save()
        ' An empty URL leaves the list empty and login disabled.
        If serverUrl <> String.Empty Then
            conn = IomFactory.CreateHttpServerConnection(serverUrl)
            Dim databases As String()
            Dim bdSaved As Boolean = False
            Try
                databases = conn.GetDatabases()
                For Each databaseName As String In databases
                    ' Reselects the database saved in settings. For example, with databases
                    ' {"A","B"} and "B" saved, index 1 is selected; with "C" saved, no name
                    ' matches and index 0 is chosen below.
                    Dim dbId As Integer = CBDatabase.Items.Add([databaseName])
                    If databaseName = My.Settings.db Then
                        CBDatabase.SelectedIndex = dbId
                        bdSaved = True
                    End If
                Next
                If databases.Count > 0 Then
                    If Not bdSaved Then
                        CBDatabase.SelectedIndex = 0
                    End If
                    BtLogin.Enabled = True
                End If
            Catch ex As Exception
                ErrorMessage("Unable to get Database list." + vbCr + "Error: " + ex.Message)
            End Try
            conn = Nothing
        End If
    End Sub


    Private Sub EmptyDataGrid()
        DataGridViewSearch.Rows.Clear()
    End Sub

    ''' <summary>
    ''' Expects currentUserItem to be set whenever currentUserId is non-empty, because its
    ''' keyed_name is read without a check.
    ''' </summary>
    Private Sub UpdateInnovatorStatus()
        If currentUserId <> "" Then
            ToolStripStatusLabelIdentity.Text = currentUserItem.getProperty("keyed_name")
        Else
            ToolStripStatusLabelIdentity.Text = "Not connected"
        End If
        If wDir <> "" Then
            LabelWorkingDirectory.Text = wDir
        Else
            LabelWorkingDirectory.Text = "No working directory"
        End If
    End Sub

    ''' <summary>
    ''' Attaches late-bound to an already running CATIA through COM. Any failure, including CATIA
    ''' not running, lands in the Catch, which resets the product labels. The check-in grid is
    ''' cleared before the Try, so it stays empty in that case.
    ''' </summary>
    Private Sub UpdateCatiaStatus()
        'Update status bar and datagrid the 1st time    
        Dim fileTyp As String

        DataGridViewCheckin.Rows.Clear()

        Try
            myCATIA = GetObject(, "CATIA.Application")
            ToolStripStatusLabel1.Text = "CATIA V" & myCATIA.SystemConfiguration.Version & "R" & myCATIA.SystemConfiguration.Release & " SP" & myCATIA.SystemConfiguration.ServicePack
            If myCATIA.Documents.Count > 0 Then
                ' mainProductName comes from the active document and is later used by
                ' CheckCanCheckin to find the root CAD item and by the download completion
                ' message.
                mainProductName = myCATIA.ActiveDocument.Product.Name
                mainProductRevision = myCATIA.ActiveDocument.Product.Revision
                LabelMainDocumentNumber.Text = mainProductName
                LabelRevision.Text = mainProductRevision
            Else
                mainProductName = ""
                mainProductRevision = ""
                LabelMainDocumentNumber.Text = "-"
                LabelRevision.Text = "-"
            End If
            For Each catDoc In myCATIA.Documents
                ' An empty Path means the document was never saved to disk; otherwise the Saved
                ' flag separates unchanged from modified files.
                If catDoc.Path = "" Then
                    fileTyp = "New"
                Else
                    If catDoc.Saved Then
                        fileTyp = "Saved"
                    Else
                        fileTyp = "Modified"
                    End If
                End If
                ' Only product and part documents are listed; other document types are classified
                ' but skipped.
                If TypeName(catDoc) = "ProductDocument" Or TypeName(catDoc) = "PartDocument" Then
                    'ajout dans datagrid
                    Dim row() As String = New String() {"", catDoc.Product.Name, fileTyp, catDoc.Product.Revision, catDoc.FullName}
                    DataGridViewCheckin.Rows.Add(row)
                End If
            Next
            ' Updating contacts needs both a reachable CATIA and a logged-in user.
            If currentUserId <> "" Then
                BtUpdateContacts.Enabled = True
            Else
                BtUpdateContacts.Enabled = False
            End If
        Catch ex As Exception
            ToolStripStatusLabel1.Text = "CATIA not started"
            BtUpdateContacts.Enabled = False
            mainProductName = ""
            mainProductRevision = ""
            LabelMainDocumentNumber.Text = "-"
            LabelRevision.Text = "-"
        End Try

    End Sub

    ''' <summary>
    ''' Lists CAD items whose item_number matches the search text, grouping every returned
    ''' generation of one item number into a single grid row. Each row shows the values of the
    ''' group's last result and offers all generations in its id and generation combo cells.
    ''' </summary>
    Private Sub Search()
        ActionLabel.Text = "Searching..."
        DataGridViewSearch.Rows.Clear()
        Dim request As Item
        Dim result As Item
        Dim curResult As Item
        Dim primaryCell As DataGridViewComboBoxCell
        Dim genCell As DataGridViewComboBoxCell

        request = inn.newItem("CAD", "get")
        ' native_file(filename) makes the server return the related File item with only its
        ' filename, read below through getPropertyItem.
        request.setAttribute("select", "id,is_current,item_number,major_rev,generation,classification,state,locked_by_id,native_file(filename),authoring_tool,authoring_tool_version")
        request.setProperty("item_number", SearchItemNumber.Text)
        request.setPropertyCondition("item_number", "like")
        ' generation > 0 returns every generation of an item, not just the current one, which is
        ' what fills the version choices.
        request.setProperty("generation", "0")
        request.setPropertyCondition("generation", "gt")
        ' This ordering is required: the loop below starts a new row only when item_number differs
        ' from the previous result, so unsorted results would split one item over several rows.
        ' Sorting by generation also makes the last result of each group the highest generation.
        request.setAttribute("orderBy", "item_number,generation")
        ' Index 0 of SearchType means all classifications, so no filter is added.
        If SearchType.SelectedIndex <> 0 Then
            '(case 0 = All)
            request.setProperty("classification", SearchType.Text)
            request.setPropertyCondition("classification", "like")
        End If
        'Send request
        result = request.apply()
        Dim nbResults As Integer
        Dim i As Integer
        nbResults = result.getItemCount()
        Dim curRow As Integer = 0
        Dim previousLockStatus As String = ""

        If nbResults > 0 Then
            Dim curArray() As String
            ' versionList holds the generations gathered so far for the current item number: row 0
            ' holds item ids, row 1 holds "major_rev.generation" labels. An upper bound of -1 in
            ' the second dimension means empty.
            Dim versionList(1, -1) As String
            Dim primaryCurResult As Item = Nothing
            ' primaryCurResult holds the previous result. When the item number changes, the
            ' previous group is written as a row and the current result starts a new list.
            ' Example: results X gen 1, X gen 2, Y gen 1 produce, at Y, a row for X offering both
            ' generations with gen 2 selected; Y's row is written after the loop.
            For i = 0 To nbResults - 1

                curResult = result.getItemByIndex(i)
                If primaryCurResult Is Nothing Then
                    ' The first result is a primary one
                    primaryCurResult = curResult
                End If
                If primaryCurResult.getProperty("item_number") <> curResult.getProperty("item_number") Then
                    ' new item => new line
                    Select Case primaryCurResult.getLockStatus()
                        Case 0 : previousLockStatus = "not locked"
                        Case 1 : previousLockStatus = "locked by me"
                        Case 2 : previousLockStatus = "locked by other"
                    End Select
                    Dim nfile As Item
                    nfile = primaryCurResult.getPropertyItem("native_file")
                    Dim sFilename As String
                    sFilename = ""
                    If nfile IsNot Nothing Then
                        sFilename = nfile.getProperty("filename")
                    End If
                    ' The array positions must follow the grid's column order.
                    curArray = New String() {"", previousLockStatus, primaryCurResult.getProperty("item_number"), "", primaryCurResult.getProperty("classification"), primaryCurResult.getProperty("authoring_tool") + " " + primaryCurResult.getProperty("authoring_tool_version"), primaryCurResult.getProperty("state"), sFilename}

                    DataGridViewSearch.Rows.Add(curArray)

                    ' The combo cells get their Items before Value is set, because a
                    ' DataGridViewComboBoxCell value that is not in its Items list raises a
                    ' DataError when the row is shown.
                    primaryCell = DataGridViewSearch.Rows(curRow).Cells("id")
                    genCell = DataGridViewSearch.Rows(curRow).Cells("generation")
                    For j As Integer = 0 To versionList.GetUpperBound(1)
                        primaryCell.Items.Add(versionList(0, j))
                        genCell.Items.Add(versionList(1, j))
                    Next

                    ' The selected id and label are those of the group's last result.
                    primaryCell.Value = primaryCurResult.getID()
                    genCell.Value = primaryCurResult.getProperty("major_rev") + "." + primaryCurResult.getProperty("generation")

                    versionList = New String(1, -1) {}
                    DataGridViewSearch.Rows(curRow).ContextMenuStrip = ContextMenuStrip1
                    curRow += 1
                End If
                ' ReDim Preserve can only grow the last dimension, which is why each version is a
                ' column of the 2-row array.
                ReDim Preserve versionList(1, versionList.GetUpperBound(1) + 1)
                versionList(0, versionList.GetUpperBound(1)) = curResult.getID()
                versionList(1, versionList.GetUpperBound(1)) = curResult.getProperty("major_rev") + "." + curResult.getProperty("generation")

                primaryCurResult = curResult
            Next
            ' store last result

            Select Case primaryCurResult.getLockStatus()
                Case 0 : previousLockStatus = "not locked"
                Case 1 : previousLockStatus = "locked by me"
                Case 2 : previousLockStatus = "locked by other"
            End Select
            If primaryCurResult.getPropertyItem("native_file") Is Nothing Then
                curArray = New String() {"", previousLockStatus, primaryCurResult.getProperty("item_number"), "", primaryCurResult.getProperty("classification"), primaryCurResult.getProperty("authoring_tool") + " " + primaryCurResult.getProperty("authoring_tool_version"), primaryCurResult.getProperty("state"), ""}
            Else
                curArray = New String() {"", previousLockStatus, primaryCurResult.getProperty("item_number"), "", primaryCurResult.getProperty("classification"), primaryCurResult.getProperty("authoring_tool") + " " + primaryCurResult.getProperty("authoring_tool_version"), primaryCurResult.getProperty("state"), primaryCurResult.getPropertyItem("native_file").getProperty("filename")}
            End If
            DataGridViewSearch.Rows.Add(curArray)

            primaryCell = DataGridViewSearch.Rows(curRow).Cells("id")
            genCell = DataGridViewSearch.Rows(curRow).Cells("generation")
            For j As Integer = 0 To versionList.GetUpperBound(1)
                primaryCell.Items.Add(versionList(0, j))
                genCell.Items.Add(versionList(1, j))
            Next

            primaryCell.Value = primaryCurResult.getID()
            genCell.Value = primaryCurResult.getProperty("major_rev") + "." + primaryCurResult.getProperty("generation")

            DataGridViewSearch.Rows(curRow).ContextMenuStrip = ContextMenuStrip1
        End If
        ActionLabel.Text = "No action"
    End Sub

    ''' <summary>
    ''' Fetches the CAD item and its CAD Structure children, repeated through related_id, then
    ''' unlocks each CAD node found anywhere in the returned tree. Failures are collected by item
    ''' number rather than stopping the loop.
    ''' </summary>
    Private Sub UnlockHierarchy(curId As String)
        ActionLabel.Text = "Unlocking hierarchy..."
        Dim curItem As Item
        Dim items As Item

        Dim hasError As Boolean = False
        Dim nbUnlocked As Integer = 0
        Dim failedList As String = "Following CAD documents can not be unlocked:" & vbCrLf
        Dim structureAml As String = "<AML><Item type='CAD' id='" & curId & "' action='GetItemRepeatConfig' select='*'><Relationships><Item type='CAD Structure' select='*' repeatProp='related_id' repeatTimes='0' /></Relationships><native_file><Item type='File' select='filename' action='get'></Item></native_file></Item></AML>"
        curItem = inn.newItem
        curItem.loadAML(structureAml)

        items = curItem.apply()
        If (items.isError()) Then
            ErrorMessage("ERROR: " & items.getErrorString())
            Exit Sub
        End If

        Dim curCADs As Item
        ' The XPath matches the root and every nested CAD item in the response.
        curCADs = items.getItemsByXPath("//Item[@type='CAD']")
        For i As Integer = 0 To curCADs.getItemCount - 1
            Dim curCAD As Item = curCADs.getItemByIndex(i)
            Dim resLock As Item = curCAD.unlockItem()
            If resLock.isError() Then
                hasError = True
                failedList &= Chr(149) & " " & curCAD.getProperty("item_number") & vbCrLf
            Else
                nbUnlocked += 1
            End If
        Next

        ' Search refreshes the grid from the current search fields so the lock column shows the
        ' new states; it does not search for curId specifically.
        Search()
        ' Partial success and total failure both give an error message with the failed list;
        ' success with no failures, even with zero items, gives an info message.
        If hasError Then
            If nbUnlocked > 0 Then
                ErrorMessage(nbUnlocked.ToString() + " CAD document(s) successfully unlocked" & vbCrLf & failedList)
            Else
                ErrorMessage("No CAD document successfully unlocked" & vbCrLf & failedList)
            End If
        Else
            InfoMessage(nbUnlocked.ToString() + " CAD document(s) successfully unlocked")
        End If
        ActionLabel.Text = "No action"
    End Sub

    ''' <summary>
    ''' Same structure expansion as UnlockHierarchy, but each CAD node is locked instead.
    ''' </summary>
    Private Sub LockHierarchy(curId As String)
        ActionLabel.Text = "Locking hierarchy..."
        Dim curItem As Item
        Dim items As Item

        Dim hasError As Boolean = False
        Dim nbLocked As Integer = 0
        Dim failedList As String = "Following CAD documents can not be locked:" & vbCrLf
        Dim structureAml As String = "<AML><Item type='CAD' id='" & curId & "' action='GetItemRepeatConfig' select='*'><Relationships><Item type='CAD Structure' select='*' repeatProp='related_id' repeatTimes='0' /></Relationships><native_file><Item type='File' select='filename' action='get'></Item></native_file></Item></AML>"
        curItem = inn.newItem
        curItem.loadAML(structureAml)

        items = curItem.apply()
        If (items.isError()) Then
            ErrorMessage("ERROR: " & items.getErrorString())
            Exit Sub
        End If

        Dim curCADs As Item
        curCADs = items.getItemsByXPath("//Item[@type='CAD']")
        For i As Integer = 0 To curCADs.getItemCount - 1
            Dim curCAD As Item = curCADs.getItemByIndex(i)
            Dim resLock As Item = curCAD.lockItem()
            If resLock.isError() Then
                hasError = True
                failedList &= Chr(149) & " " & curCAD.getProperty("item_number") & vbCrLf
            Else
                nbLocked += 1
            End If
        Next

        Search()
        If hasError Then
            If nbLocked > 0 Then
                ErrorMessage(nbLocked.ToString() + " CAD document(s) successfully locked" & vbCrLf & failedList)
            Else
                ErrorMessage("No CAD document successfully locked" & vbCrLf & failedList)
            End If
        Else
            InfoMessage(nbLocked.ToString() + " CAD document(s) successfully locked")
        End If
        ActionLabel.Text = "No action"
    End Sub

    ''' <summary>
    ''' Locks the given CAD item and every current ancestor collected by FindCADParents.
    ''' FindCADParents adds curId itself first, so it is locked too; its returned flag is not used
    ''' here.
    ''' </summary>
    Private Sub LockParents(curId As String)
        ActionLabel.Text = "Locking parents..."
        Dim curItem As Item

        Dim hasError As Boolean = False
        Dim nbLocked As Integer = 0
        Dim failedList As String = "Following CAD documents can not be locked:" & vbCrLf
        ' CADsForUpdate must be empty first because FindCADParents adds keyed entries and ignores
        ' duplicate-key errors, so stale entries would otherwise stay in the list and be locked as
        ' well.
        CADsForUpdate.Clear()

        FindCADParents(curId)

        For Each cadUpdate As CADForUpdate In CADsForUpdate
            ' Each item is fetched again by its stored id before locking.
            curItem = inn.getItemById("CAD", cadUpdate.oldId)
            Dim lockres As Item
            lockres = curItem.lockItem()

            If lockres.isError Then
                hasError = True
                failedList &= Chr(149) & " " & curItem.getProperty("item_number") & vbCrLf
            Else
                nbLocked += 1
            End If
        Next

        Search()
        If hasError Then
            If nbLocked > 0 Then
                ErrorMessage(nbLocked.ToString() + " CAD document(s) successfully locked" & vbCrLf & failedList)
            Else
                ErrorMessage("No CAD document successfully locked" & vbCrLf & failedList)
            End If
        Else
            InfoMessage(nbLocked.ToString() + " CAD document(s) successfully locked")
        End If
        ActionLabel.Text = "No action"
    End Sub

    ''' <summary>
    ''' Mirror of LockParents: unlocks the given item and its current ancestors.
    ''' </summary>
    Private Sub UnlockParents(curId As String)
        ActionLabel.Text = "Unlocking parents..."
        Dim curItem As Item

        Dim hasError As Boolean = False
        Dim nbUnlocked As Integer = 0
        Dim failedList As String = "Following CAD documents can not be unlocked:" & vbCrLf
        CADsForUpdate.Clear()

        FindCADParents(curId)

        For Each cadUpdate As CADForUpdate In CADsForUpdate
            curItem = inn.getItemById("CAD", cadUpdate.oldId)
            Dim lockres As Item
            lockres = curItem.unlockItem()

            If lockres.isError Then
                hasError = True
                failedList &= Chr(149) & " " & curItem.getProperty("item_number") & vbCrLf
            Else
                nbUnlocked += 1
            End If
        Next

        Search()
        If hasError Then
            If nbUnlocked > 0 Then
                ErrorMessage(nbUnlocked.ToString() + " CAD document(s) successfully unlocked" & vbCrLf & failedList)
            Else
                ErrorMessage("No CAD document successfully unlocked" & vbCrLf & failedList)
            End If
        Else
            InfoMessage(nbUnlocked.ToString() + " CAD document(s) successfully unlocked")
        End If
        ActionLabel.Text = "No action"
    End Sub


    ''' <summary>
    ''' Loads the CAD structure under curId, optionally locks every CAD node, then downloads all
    ''' attached files to wDir through a CheckoutManager. The download runs asynchronously; opening
    ''' the file in CATIA happens in HandleDownloadFilesCompleted.
    ''' </summary>
    Private Sub DownloadAllFiles(curId As String, mustLock As Boolean)
        Dim curItem As Item
        Dim items As Item
        Dim filesString As String
        Dim filesItem As Item
        Dim files As Item
        Dim rootCad As Item
        Dim mainFileItem As Item
        Dim fileName As String

        Dim structureAml As String = "<AML><Item type='CAD' id='" & curId & "' action='GetItemRepeatConfig' select='*'><Relationships><Item type='CAD Structure' select='*' repeatProp='related_id' repeatTimes='0' /></Relationships><native_file><Item type='File' select='filename' action='get'></Item></native_file></Item></AML>"
        curItem = inn.newItem
        curItem.loadAML(structureAml)

        items = curItem.apply()
        If (items.isError()) Then
            ErrorMessage("ERROR: " & items.getErrorString())
            Exit Sub
        End If

        ' When some locks fail, the user may continue or stop. Stopping does not release the locks
        ' already taken, which is what the info message reports.
        If mustLock Then
            Dim hasError As Boolean = False
            Dim nbLocked As Integer = 0
            Dim curCADs As Item = items.getItemsByXPath("//Item[@type='CAD']")
            For i As Integer = 0 To curCADs.getItemCount - 1
                Dim curCAD As Item = curCADs.getItemByIndex(i)
                If curCAD.lockItem().isError Then
                    hasError = True
                Else
                    nbLocked += 1
                End If
            Next
            If hasError Then
                If QuestionMessage("Some CAD documents can not be locked" + vbCrLf + "Continue downloading ?") = Windows.Forms.DialogResult.No Then
                    If nbLocked > 0 Then
                        InfoMessage("Some CAD documents are still locked")
                    End If
                    Exit Sub
                End If
            End If
        End If
        filesString = "<AML>"
        ' Every File node in the response is gathered, and an empty result ends the method before
        ' any download.
        filesItem = items.getItemsByXPath("//Item[@type='File']")
        If filesItem.getItemCount = 0 Then
            ErrorMessage("No file is attached to this CAD structure")
            Exit Sub
        End If
        For i As Integer = 0 To filesItem.getItemCount - 1
            ' Each File node's XML is copied into one flat AML batch, which is the input the
            ' CheckoutManager is built from.
            filesString &= filesItem.getItemByIndex(i).node.OuterXml
        Next
        filesString &= "</AML>"

        files = inn.newItem()
        files.loadAML(filesString)
        ' A new CheckoutManager is created on each call, and the handlers below are attached to
        ' that instance.
        coMgr = New CheckoutManager(files)

        ' The first File node in response order is the file that will be opened, and the first
        ' returned item supplies the product name for the final message.
        mainFileItem = filesItem.getItemByIndex(0)
        rootCad = items.getItemByIndex(0)

        mainProductName = rootCad.getProperty("item_number")
        fileName = mainFileItem.getProperty("filename")

        AddHandler coMgr.DownloadFilesCompleted, AddressOf HandleDownloadFilesCompleted
        AddHandler coMgr.DownloadFilesProgressChanged, AddressOf HandleDownloadFileProgressChanged

        ActionProgressBar.Value = 0
        ActionLabel.Text = "Downloading..."
        coMgr.DownloadFilesAsync(wDir, 3)
        ' mainFile is the path the completion handler opens in CATIA.
        mainFile = wDir + "\" + fileName
    End Sub

    ''' <summary>
    ''' On a download error nothing is opened. Otherwise the file is opened through myCATIA, so
    ''' CATIA must already be attached, and the check-in grid and labels are then refreshed.
    ''' </summary>
    Private Sub HandleDownloadFilesCompleted(ByVal sender As Object, ByVal e As DownloadFilesCompletedEventArgs)
        ActionLabel.Text = "No action"
        ActionProgressBar.Value = 0

        If Not IsNothing(e.Error) Then
            ErrorMessage("Unable to download some files." + vbCr + "Error: " & e.Error.Message)
            Exit Sub
        End If
        myCATIA.Documents.Open(mainFile)
        UpdateCatiaStatus()
        InfoMessage("The CAD document '" & mainProductName & "' has been opened in CATIA")
    End Sub

    Private Sub HandleDownloadFileProgressChanged(sender As Object, e As DownloadFilesProgressChangedEventArgs)
        ActionProgressBar.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' Runs the check-in guards in order and returns False at the first one that fails: CATIA
    ''' running, at least one document, a single window, no unsaved product or part documents, every
    ''' listed document's CAD item locked by the user, and the main product's current ancestors
    ''' locked. Along the way it writes the planned action into each check-in row.
    ''' </summary>
    Private Function CheckCanCheckin() As Boolean
        ActionLabel.Text = "Checking CAD Items..."
        ' UpdateCatiaStatus refills the grid read below, but it swallows errors, so GetObject is
        ' called again to detect a missing CATIA.
        UpdateCatiaStatus()
        Try
            myCATIA = GetObject(, "CATIA.Application")
        Catch ex As Exception
            ErrorMessage("CATIA is not started")
            Return False
        End Try
        If myCATIA.Documents.Count = 0 Then
            ErrorMessage("No CATIA file opened")
            Return False
        End If
        If myCATIA.Windows.Count > 1 Then
            ErrorMessage("Keep only 1 CATIA window")
            Return False
        End If
        Dim hasDocToSave As Boolean = False
        For Each catDoc In myCATIA.Documents
            If TypeName(catDoc) = "ProductDocument" Or TypeName(catDoc) = "PartDocument" Then
                If catDoc.Path = "" Then
                    hasDocToSave = True
                Else
                    If Not catDoc.Saved Then
                        hasDocToSave = True
                    End If
                End If
            End If
        Next
        If hasDocToSave Then
            ErrorMessage("Some CATIA files need to be saved")
            Return False
        End If
        Dim curItem As Item
        Dim newVersion As String
        Dim hasLockError As Boolean = False
        For Each curRow In DataGridViewCheckin.Rows

            ' Documents are matched to CAD items by keyed name, using the part number shown in the
            ' grid.
            curItem = inn.getItemByKeyedName("CAD", curRow.Cells("DG2_part_number").value)
            If Not curItem Is Nothing Then
                ' Lock status 1 is the same value Search shows as "locked by me".
                If curItem.fetchLockStatus() <> 1 Then
                    hasLockError = True
                    curRow.Cells("DG2_action").Value = "not locked"
                Else
                    ' Example: major_rev "B" and generation "3" give "version -> B.4". A document
                    ' with no CAD item is planned as "add -> A.1".
                    newVersion = curItem.getProperty("major_rev") + "." + (CInt(curItem.getProperty("generation")) + 1).ToString
                    curRow.Cells("DG2_action").Value = "version -> " + newVersion
                End If
            Else
                curRow.Cells("DG2_action").Value = "add -> A.1"
            End If
        Next
        ' Every row is labeled before this check fails, so the user sees all documents that still
        ' need locking.
        If hasLockError Then
            ErrorMessage("Some CAD documents need to be locked")
            Return False
        End If
        CADsForUpdate.Clear()
        ' The ancestor check runs only when the main product already exists as a CAD item.
        curItem = inn.getItemByKeyedName("CAD", mainProductName)
        If Not curItem Is Nothing Then
            If FindCADParents(curItem.getID()) Then
                ErrorMessage("Some parents CAD documents need to be locked")
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Recursively records CADSonId and its current ancestors in CADsForUpdate, keyed by id. It
    ''' returns True when this item or any recorded ancestor is not locked by the current user.
    ''' Parents are found through CAD Structure rows whose related_id is the son, and only parents
    ''' whose is_current is set are followed.
    ''' </summary>
    Public Function FindCADParents(ByVal CADSonId As String) As Boolean
        Dim needToLock As Boolean = False
        Try
            ' Adding an id that is already present throws, and the error is ignored, so an item
            ' reached twice is kept once. The parent query below still runs again for it.
            CADsForUpdate.Add(New CADForUpdate(CADSonId), CADSonId)
            If inn.getItemById("CAD", CADSonId).fetchLockStatus <> 1 Then
                needToLock = True
            End If
        Catch
        End Try
        Dim query As String
        query = "<AML><Item type='CAD Structure' action='get' select='source_id'><related_id condition='eq'>" & CADSonId & "</related_id></Item></AML>"
        Dim curItem As Item
        Dim items As Item

        curItem = inn.newItem
        curItem.loadAML(query)

        items = curItem.apply()
        Dim resultCount As Integer
        resultCount = items.getItemCount()
        Dim CADParentId As String
        If resultCount > 0 Then

            For i As Integer = 0 To resultCount - 1
                CADParentId = items.getItemByIndex(i).getProperty("source_id")
                If inn.getItemById("CAD", CADParentId).getProperty("is_current") Then
                    Try
                        ' Each parent id is also listed in the son's parents, and a duplicate
                        ' parent is ignored the same way.
                        CADsForUpdate(CADSonId).parents.Add(CADParentId, CADParentId)
                    Catch
                    End Try
                    ' Or, not OrElse, so the recursion always runs and every ancestor is recorded
                    ' even after needToLock is already True.
                    needToLock = needToLock Or FindCADParents(CADParentId)
                End If
            Next
        End If
        Return needToLock
    End Function


    Private Sub HandleCheckinProgressChanged(sender As Object, e As CheckinProgressChangedEventArgs)
        ActionProgressBar.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' Upload errors are shown unless the upload was cancelled, with UserState placed before the
    ''' error text.
    ''' </summary>
    Private Sub HandleCheckinUploadFileCompleted(sender As Object, e As UploadFileCompletedEventArgs)
        If Not e.Cancelled Then
            If Not e.Error Is Nothing Then
                ErrorMessage("File uploading error: " + e.UserState + e.Error.Message)
            End If
        End If
    End Sub

End Class
