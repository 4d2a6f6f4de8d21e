' Walks an Aras Innovator CAD item tree to build a flat list of CAD entries, and collects contact
' pairs for a CAD item. GetVersionStructure recurses through assembly relationships and adds one
' entry per child, named by the slash-joined path. When it reaches a part, it fills in the entry
' that matches that path. Parts get a surface, a version string and a coefficient summed from
' their requirement priorities. GetVersionContacts reads contact relationships into a separate
' list, and neither method clears the list it is given.
Imports Aras.IOM

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub GetVersionStructure(ByRef list As List(Of CAD), CADItem As Item, hierarchy As String)
        If CADItem IsNot Nothing Then
            ' Only these two classifications are handled; an item with any other classification
            ' adds nothing.
            Select Case CADItem.getProperty("classification")
                Case "Mechanical/Assembly"
                    CADItem.fetchRelationships("CAD STructure")
                    Dim CADStructure As Item = CADItem.getRelationships("CAD Structure")
                    For j As Integer = 0 To CADStructure.getItemCount - 1
                        Dim CADChild As Item = CADStructure.getItemByIndex(j)
                        Dim CADElement As Item = CADChild.getRelatedItem()
                        If CADElement IsNot Nothing Then
                            ' Builds the child path, e.g. hierarchy "ROOT" with item_number "P100"
                            ' and instance name "Bolt1" gives "ROOT / P100 (Bolt1)".
                            Dim newHierarchy = hierarchy & " / " & CADElement.getProperty("item_number") & " (" & CADChild.getProperty("prirevik_instance_name") & ")"
                            ' The entry is added before recursing so a part child can find it by
                            ' this path; it starts as non-part and the Part branch sets it.
                            list.Add(New CAD With {.Name = newHierarchy, .IsPart = False})
                            GetVersionStructure(list, CADElement, newHierarchy)
                        End If
                    Next
                Case "Mechanical/Part"
                    ' Relies on the parent level having added an entry under this exact path; if
                    ' sibling paths collide, Find returns the first match.
                    Dim CADversion As CAD = list.Find(Function(entry) entry.Name = hierarchy)
                    CADversion.IsPart = True

                    'Calcul surface
                    CADversion.Surface = Convert.ToDecimal(ReplacePointByComma(CADItem.getProperty("prirevik_surface")))
                    ' Joins major revision and generation, e.g. "B" and "3" give "B.3".
                    CADversion.Version = CADItem.getProperty("major_rev") & "." & CADItem.getProperty("generation")

                    'get requirements coef
                    CADItem.fetchRelationships("PRIREVIK CAD Requirements")
                    Dim reqStructure As Item = CADItem.getRelationships("PRIREVIK CAD Requirements")
                    Dim TotalCoef As Double = 0
                    For j As Integer = 0 To reqStructure.getItemCount - 1
                        Dim req As Item = reqStructure.getItemByIndex(j).getRelatedItem
                        ' A priority outside the four listed keeps this default weight of 1.
                        Dim Coef As Double = 1
                        Select Case req.getProperty("req_priority")
                            Case "Critical"
                                Coef = 1.0
                            Case "High"
                                Coef = 0.8
                            Case "Medium"
                                Coef = 0.5
                            Case "Low"
                                Coef = 0.2
                        End Select
                        CADversion.Reqs.Add(New Requirement With {.Name = req.getProperty("req_rm_title"), .Priority = req.getProperty("req_priority"), .Coef = Coef})
                        ' Sums the weights, e.g. Critical, Medium and Low give 1.0 + 0.5 + 0.2 =
                        ' 1.7, and a part with no requirements gets 0.
                        TotalCoef += Coef
                    Next
                    CADversion.Coef = TotalCoef
            End Select
        End If
    End Sub

    Private Sub GetVersionContacts(ByRef list As List(Of Contact), CADItem As Item)
        If CADItem IsNot Nothing Then
            CADItem.fetchRelationships("PRIREVIK CAD Contacts")
            Dim contacts As Item = CADItem.getRelationships("PRIREVIK CAD Contacts")
            For i As Integer = 0 To contacts.getItemCount - 1
                Dim contact As Item = contacts.getItemByIndex(i)
                ' One Contact per relationship row, with both parts read from the relationship
                ' itself rather than a related item.
                list.Add(New Contact With {.Part1 = contact.getProperty("prirevik_part1"), .Part2 = contact.getProperty("prirevik_part2")})
            Next
        End If
    End Sub

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Placed in Finally so the base form is still disposed if disposing the components
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
