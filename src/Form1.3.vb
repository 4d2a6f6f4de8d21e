' Checks CATIA documents in to an Aras Innovator server and rebuilds their CAD structure there.
' UploadAllFiles uploads the files listed in the check-in grid through a CheckinManager and
' versions or creates one CAD item per row. It then clears the CAD Structure links of the new
' product versions and rewrites them by walking the active CATIA product tree with
' ParseProductForStructure. UpdateCADParents versions the parents collected in CADsForUpdate and
' repoints their links to the new child versions. CheckinFailed stops the chain at the first
' server error, and the shared parts list must be cleared before each structure walk.
Imports INFITF
Imports ProductStructureTypeLib
Imports MECMOD
Imports DRAFTINGITF
Imports HybridShapeTypeLib
Imports Aras.IOM
Imports System.Security.Cryptography
Imports System.Security.AccessControl
Imports Aras.IOME
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Microsoft.WindowsAPICodePack.Shell
Imports System.Runtime.InteropServices.Marshal

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub HandleCheckinUploadFilesCompleted(ByVal sender As Object, ByVal e As UploadFilesCompletedEventArgs)
        ' A cancelled upload, or one that ends with no error, shows nothing.
        If e.Cancelled = False AndAlso e.Error IsNot Nothing Then
            Call ErrorMessage("Files uploading error: " + e.Error.Message)
        End If
    End Sub

    ''' <summary>
    ''' Builds a readable path from the active document's root product down to prod, naming each
    ''' level as reference name with instance name in brackets.
    ''' </summary>
    Private Function BuildHierarchy(ByVal prod As ProductStructureTypeLib.Product) As String

        Dim mainProd As ProductStructureTypeLib.Product = myCATIA.ActiveDocument.Product
        Dim strHier As String = prod.ReferenceProduct.Name + " (" + prod.Name + ")"
        ' In CATIA a Product's Parent is its Products collection, so Parent.Parent climbs one
        ' assembly level.
        Dim parentProd As ProductStructureTypeLib.Product = prod.Parent.Parent
        While Not parentProd Is mainProd
            strHier = parentProd.ReferenceProduct.Name + " (" + parentProd.Name + ") / " + strHier
            parentProd = parentProd.Parent.Parent
        End While
        ' The root is prefixed by its name alone; for root Top, instance Sub.1 of Sub and instance
        ' Bolt.1 of Bolt, the result is "Top / Sub (Sub.1) / Bolt (Bolt.1)".
        strHier = parentProd.Name + " / " + strHier
        Return strHier
    End Function

    ''' <summary>
    ''' Adds to item a CAD Structure link named after this instance and related to an edit of the
    ''' CAD whose keyed name is the reference product name, then recurses so that the links of the
    ''' children nest under that edit and the whole tree is sent by one apply.
    ''' </summary>
    Private Sub ParseProductForStructure(ByVal masterProd As ProductStructureTypeLib.Product, ByVal item As Item, ByVal isFake As Boolean)
        Dim expandChildren As Boolean = True
        If isFake = False Then
            ' The first instance of a reference product carries its children; later instances only
            ' get their own link, so each substructure is written once.
            If parts.Contains(masterProd.ReferenceProduct.Name) = True Then
                expandChildren = False
            Else
                parts.Add(masterProd.ReferenceProduct.Name)
            End If
        End If

        Dim cad As Item = inn.getItemByKeyedName("CAD", masterProd.ReferenceProduct.Name)
        Dim cad_ed As Item = inn.newItem("CAD", "edit")
        cad_ed.setID(cad.getID)
        cad_ed.removeAttribute("isNew")
        Dim link As Item = inn.newItem("CAD Structure", "add")
        link.setProperty("prirevik_instance_name", masterProd.Name)
        item.addRelationship(link)
        If expandChildren Then
            For Each childProd In masterProd.Products
                ' A child whose reference lives in another file is a separate document and is
                ' tracked in parts; a child stored in the same file is walked with isFake so it
                ' always expands.
                If childProd.ReferenceProduct.Parent.FullName <> masterProd.ReferenceProduct.Parent.FullName Then
                    Call ParseProductForStructure(childProd, cad_ed, False)
                Else
                    Call ParseProductForStructure(childProd, cad_ed, True)
                End If
            Next


        End If
        ' The related item is set after the recursion, once cad_ed holds all the child links.
        link.setRelatedItem(cad_ed)
    End Sub

    ''' <summary>
    ''' Checks in every open product and part document: uploads its file as a new File, makes a new
    ''' version of its CAD (or adds the CAD) pointing at that File, rebuilds the CAD Structure of
    ''' the checked-in products from CATIA, versions the current parents and unlocks everything.
    ''' </summary>
    Private Sub UploadAllFiles()
        ActionLabel.Text = "Checking in..."
        ActionProgressBar.Value = 0
        myCATIA = GetObject(, "CATIA.Application")

        ' One File item a document, in the order of the rows.
        Dim filesString As String = "<AML>"
        ' Each File item is built from the row's full path and concatenated into one AML batch so
        ' the CheckinManager uploads them together.
        For Each curRow As DataGridViewRow In DataGridViewCheckin.Rows
            Dim fileItem As Item = inn.newItem("File", "add")
            fileItem.attachPhysicalFile(curRow.Cells("DG2_fullname").Value)
            filesString &= fileItem.node.OuterXml
        Next
        filesString &= "</AML>"
        Dim files As Item = inn.newItem()
        files.loadAML(filesString)
        Dim ciMgr As New CheckinManager(files)
        AddHandler ciMgr.CheckinProgressChanged, AddressOf HandleCheckinProgressChanged
        AddHandler ciMgr.UploadFileCompleted, AddressOf HandleCheckinUploadFileCompleted
        AddHandler ciMgr.UploadFilesCompleted, AddressOf HandleCheckinUploadFilesCompleted
        Dim uploaded As Item = ciMgr.Checkin(3)
        If CheckinFailed(uploaded) Then Exit Sub

        ' A new version of each existing CAD, a new CAD (A.1) for each document the server lacks.
        Dim newIds As New List(Of String)
        Dim productIds As New List(Of String)
        Dim mainNewId As String = ""
        Dim result As Item
        For i As Integer = 0 To DataGridViewCheckin.Rows.Count - 1
            Dim partNumber As String = DataGridViewCheckin.Rows(i).Cells("DG2_part_number").Value
            Dim isProduct As Boolean = IO.Path.GetExtension(DataGridViewCheckin.Rows(i).Cells("DG2_fullname").Value) = ".CATProduct"
            Dim curItem As Item = inn.getItemByKeyedName("CAD", partNumber)
            If curItem Is Nothing Then
                result = inn.newItem("CAD", "add")
                result.setProperty("item_number", partNumber)
                result.setProperty("classification", If(isProduct, "Mechanical/Assembly", "Mechanical/Part"))
                result.setProperty("authoring_tool", "CATIA")
                ' For instance a Version of 5 and a Release of 28 give "V5R28".
                result.setProperty("authoring_tool_version", "V" & myCATIA.SystemConfiguration.Version & "R" & myCATIA.SystemConfiguration.Release)
            Else
                Dim ver As Item = inn.newItem("CAD", "version")
                ver.setID(curItem.getID())
                ver.removeAttribute("isNew")
                Dim updated As Item = ver.apply()
                If CheckinFailed(updated) Then Exit Sub
                result = inn.newItem("CAD", "edit")
                result.setID(updated.getID())
                result.removeAttribute("isNew")
            End If
            ' File items are matched to rows by index i, so the uploaded items are expected in the
            ' same order as the grid rows.
            result.setProperty("native_file", uploaded.getItemByIndex(i).getID())
            result = result.apply()
            If CheckinFailed(result) Then Exit Sub
            newIds.Add(result.getID())
            If isProduct Then productIds.Add(result.getID())
            ' Only the row whose part number equals mainProductName sets mainNewId, the root for
            ' the structure rebuild below.
            If partNumber = mainProductName Then mainNewId = result.getID()
        Next

        ' The links of the checked-in products come from CATIA, not from the versions they copy.
        For Each productId As String In productIds
            ' Every CAD Structure link under the product's new version is deleted, so the rebuild
            ' below starts from an empty structure.
            Dim links As Item = inn.newItem("CAD Structure", "get")
            links.setProperty("source_id", productId)
            links = links.apply()
            For j As Integer = 0 To links.getItemCount - 1
                Dim del As Item = inn.newItem("CAD Structure", "delete")
                del.setID(links.getItemByIndex(j).getID())
                If CheckinFailed(del.apply()) Then Exit Sub
            Next
        Next
        ' Cleared so that reference products recorded by an earlier check-in do not stop their
        ' children from being written this time.
        parts.Clear()
        Dim mainProd As ProductStructureTypeLib.Product = myCATIA.ActiveDocument.Product
        Dim mainEd As Item = inn.newItem("CAD", "edit")
        mainEd.setID(mainNewId)
        mainEd.removeAttribute("isNew")
        ' The root has no link of its own, so its children are walked here with the same same-file
        ' test as ParseProductForStructure.
        For Each childProd In mainProd.Products
            If childProd.ReferenceProduct.Parent.FullName <> mainProd.ReferenceProduct.Parent.FullName Then
                Call ParseProductForStructure(childProd, mainEd, False)
            Else
                Call ParseProductForStructure(childProd, mainEd, True)
            End If
        Next
        ' This single apply sends the whole nested tree of links built under mainEd.
        If CheckinFailed(mainEd.apply()) Then Exit Sub

        ' CheckCanCheckin put the main CAD first in CADsForUpdate, followed by its current parents.
        If CADsForUpdate.Count > 0 Then
            ' The main CAD was already versioned above, so its id is given here and
            ' UpdateCADParents skips versioning it again.
            CADsForUpdate(1).newId = mainNewId
            UpdateCADParents()
        End If
        For Each newId As String In newIds
            inn.getItemById("CAD", newId).unlockItem()
        Next

        UpdateCatiaStatus()
        Search()
        BtCheckin.Enabled = True
        BtCheckActions.Enabled = True
        ActionLabel.Text = "No action"
        ActionProgressBar.Value = 0
        InfoMessage(newIds.Count.ToString() + " CAD document(s) successfully checked in")
    End Sub

    ''' <summary>Reports a failed check-in step with the server's error and gives the buttons back.</summary>
    Private Function CheckinFailed(ByVal res As Item) As Boolean
        ' Returns False on success; on error it shows the server message and re-enables the
        ' buttons, leaving the progress bar as it is.
        If Not res.isError() Then Return False
        ErrorMessage("ERROR: " & res.getErrorString())
        BtCheckin.Enabled = True
        BtCheckActions.Enabled = True
        ActionLabel.Text = "No action"
        Return True
    End Function

    Public Sub UpdateCADParents()
        Dim updated As Item
        Dim newVersion As Item
        Dim first As Boolean = True

        ' The first entry is skipped here because its new id is set by the caller; each other
        ' entry gets a new version and records its new id.
        For Each cf As CADForUpdate In CADsForUpdate
            If first = True Then
                first = False
                Continue For
            End If
            Dim ver As Item = inn.newItem("CAD", "version")

            ver.setID(cf.oldId)
            ver.removeAttribute("isNew")
            updated = ver.apply
            cf.newId = updated.getID
        Next

        ' This runs only after every new id exists, because the query below looks up each parent
        ' by its new id.
        For Each cf As CADForUpdate In CADsForUpdate
            newVersion = inn.newItem("CAD")
            newVersion.setID(cf.newId)
            newVersion.removeAttribute("isNew")
            For Each parent As String In cf.parents
                ' Finds the links under the parent's new version that still point at this CAD's
                ' old id; each parent key must be a key of CADsForUpdate.
                Dim linksQuery As String = "<AML><Item type=""CAD Structure"" action=""get"" select=""source_id""><related_id condition=""eq"">" & cf.oldId & "</related_id><source_id condition=""eq"">" & CADsForUpdate.Item(parent).newId & "</source_id></Item></AML>"
                Dim request As Item
                Dim links As Item
                Dim link As Item
                request = inn.newItem()
                request.loadAML(linksQuery)
                links = request.apply()
                For i As Integer = 0 To links.getItemCount - 1
                    link = links.getItemByIndex(i)
                    link.setAction("edit")
                    ' The link is repointed to the new version of the child, so the parent's
                    ' structure follows the check-in.
                    link.setRelatedItem(newVersion)
                    link.apply()
                Next

            Next

        Next

        ' Every entry is unlocked, the first one included, once all links are repointed.
        For Each cf As CADForUpdate In CADsForUpdate
            Dim cad As Item = inn.getItemById("CAD", cf.newId)
            cad.unlockItem()
        Next
    End Sub

End Class
