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
        If e.Cancelled = False AndAlso e.Error IsNot Nothing Then
            Call ErrorMessage("Files uploading error: " + e.Error.Message)
        End If
    End Sub

    ''' <summary>
    ''' Builds a path like "RootName / SubRef (Sub.1) / PartRef (Part.1)": reference name, then
    ''' instance name in brackets, for each level below the root.
    ''' </summary>
    Private Function BuildHierarchy(ByVal prod As ProductStructureTypeLib.Product) As String

        Dim mainProd As ProductStructureTypeLib.Product = myCATIA.ActiveDocument.Product
        Dim strHier As String = prod.ReferenceProduct.Name + " (" + prod.Name + ")"
        ' A product's Parent is its Products collection, so two steps up reach the owning product.
        Dim parentProd As ProductStructureTypeLib.Product = prod.Parent.Parent
        While Not parentProd Is mainProd
            strHier = parentProd.ReferenceProduct.Name + " (" + parentProd.Name + ") / " + strHier
            parentProd = parentProd.Parent.Parent
        End While
        ' The root is written with its name only, without a reference name.
        strHier = parentProd.Name + " / " + strHier
        Return strHier
    End Function

    Private Sub ParseProductForStructure(ByVal masterProd As ProductStructureTypeLib.Product, ByVal item As Item, ByVal isFake As Boolean)
        Dim r2 As Boolean = True
        ' Components that live in the same file as their parent are not tracked, so they are
        ' always expanded.
        If isFake = False Then
            If parts.Contains(masterProd.ReferenceProduct.Name) = True Then
                r2 = False
            Else
                parts.Add(masterProd.ReferenceProduct.Name)
            End If
        End If

        Dim cad As Item = inn.getItemByKeyedName("CAD", masterProd.ReferenceProduct.Name)
        Dim cad_ed As Item = inn.newItem("CAD", "edit")
        cad_ed.setID(cad.getID)
        cad_ed.removeAttribute("isNew")
        Dim ra As Item = inn.newItem("CAD Structure", "add")
        ra.setProperty("prirevik_instance_name", masterProd.Name)
        item.addRelationship(ra)
        ' Each reference product's children are added only the first time it is met, so a part
        ' used many times is expanded once.
        If r2 Then
            For Each childProd In masterProd.Products
                ' A child stored in a different document from its parent is a separate part and is
                ' tracked in parts.
                If childProd.ReferenceProduct.Parent.FullName <> masterProd.ReferenceProduct.Parent.FullName Then
                    Call ParseProductForStructure(childProd, cad_ed, False)
                Else
                    Call ParseProductForStructure(childProd, cad_ed, True)
                End If
            Next


        End If
        ' Set last, after the child links have been added to cad_ed, so the whole subtree goes
        ' into one request.
        ra.setRelatedItem(cad_ed)
    End Sub

    Private Sub UploadAllFiles()
        Throw New NotImplementedException("Do checkin")
    End Sub

    Public Sub UpdateCADParents()
        Dim updated As Item
        Dim item2up As Item
        Dim first As Boolean = True

        For Each cf As CADForUpdate In CADsForUpdate
            ' The first entry is not versioned here, so its newId must already be set before this
            ' runs.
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

        ' Runs only after every version exists, because the query uses the parent's newId.
        For Each cf As CADForUpdate In CADsForUpdate
            item2up = inn.newItem("CAD")
            item2up.setID(cf.newId)
            item2up.removeAttribute("isNew")
            For Each parent As String In cf.parents
                ' Finds links under the parent's new version that still point at the child's old
                ' id; each one is then re-pointed at the child's new version.
                Dim q As String = "<AML><Item type=""CAD Structure"" action=""get"" select=""source_id""><related_id condition=""eq"">" & cf.oldId & "</related_id><source_id condition=""eq"">" & CADsForUpdate.Item(parent).newId & "</source_id></Item></AML>"
                Dim item4 As Item
                Dim act_rels_reses As Item
                Dim item4_ed As Item
                item4 = inn.newItem()
                item4.loadAML(q)
                act_rels_reses = item4.apply()
                For i As Integer = 0 To act_rels_reses.getItemCount - 1
                    item4_ed = act_rels_reses.getItemByIndex(i)
                    item4_ed.setAction("edit")
                    item4_ed.setRelatedItem(item2up)
                    item4_ed.apply()
                Next

            Next

        Next

        ' Unlocked only after all links have been re-pointed.
        For Each cf As CADForUpdate In CADsForUpdate
            Dim item3 As Item = inn.getItemById("CAD", cf.newId)
            item3.unlockItem()
        Next
    End Sub

End Class
