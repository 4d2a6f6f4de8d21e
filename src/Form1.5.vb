Imports CatiaInnovatorConnector.NamingFormat
Imports System.Drawing
Imports System.Xml.XPath
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class Form1
    Inherits Form

#Region "Attributes"
#End Region

#Region "Functions"
    Private Sub FillAlphaSheet(a1Sheet As Excel.Worksheet, a2Sheet As Excel.Worksheet, list As List(Of CAD), contacts As List(Of Contact))
        Dim REQcolumn = 4
        Dim rqCol2 = REQcolumn
        Dim REQRow = 3
        Dim reqRw2 = REQRow
        Dim lastReqCol_a1 = 0
        Dim lastCadRow_a1 = 0
        With a1Sheet
            .Rows.Item(1).Orientation = 90
            .Cells(2, 1) = "CAD instance"
            .Cells(2, 2) = "Version"
            .Cells(2, 3) = "α1"
        End With
        Dim REQColumn2 = 4
        Dim rqCol22 = REQColumn2
        Dim REQRow2 = 3
        Dim reqRw22 = REQRow2
        Dim lastReqCol_a2 = 0
        Dim lastCadRow_a2 = 0
        With a2Sheet
            .Rows.Item(1).Orientation = -90
            .Cells(2, 1) = "CAD instance"
            .Cells(2, 2) = "Version"
            .Cells(2, 3) = "α2"
        End With

        Dim brg = RGB(128, 128, 128)
        Dim selectedList = list.FindAll(Function(x) x.IsPart)
        For Each cad As CAD In selectedList
            With a1Sheet
                .Cells(reqRw2, 1) = cad.Name
                .Cells(reqRw2, 2) = cad.Version
            End With
            With a2Sheet
                .Cells(reqRw22, 1) = cad.Name
                .Cells(reqRw22, 2) = cad.Version
                .Cells(1, rqCol22) = cad.Name
                .Cells(2, rqCol22) = cad.Version
                ' This grey cell is the part's own diagonal entry, because row r pairs with column
                ' r + 1.
                .Cells(reqRw22, rqCol22).Interior.Color = brg
            End With
            For Each rq As Requirement In cad.Reqs
                With a1Sheet
                    ' The search spans up to the next free column, so requirement names already in
                    ' the header reuse their column and new names take the free one.
                    Dim rgF = .Range(.Cells(1, REQcolumn), .Cells(1, rqCol2)).Find(rq.Name, LookAt:=Excel.XlLookAt.xlWhole)
                    If rgF Is Nothing Then
                        .Cells(1, rqCol2) = rq.Name
                        .Cells(2, rqCol2) = rq.Priority
                        .Cells(reqRw2, rqCol2) = rq.Coef
                        rqCol2 += 1
                    Else
                        .Cells(reqRw2, rgF.Column) = rq.Coef
                    End If
                End With
            Next
            reqRw2 += 1
            reqRw22 += 1
            rqCol22 += 1
        Next
        ' With no requirements, this stays on column 4 so the α1 ranges never end on column 3,
        ' which holds the formula itself.
        If rqCol2 > REQcolumn Then
            lastReqCol_a1 = rqCol2 - 1
        Else
            lastReqCol_a1 = rqCol2
        End If
        lastCadRow_a1 = reqRw2 - 1
        ' The second pass walks selectedList in the same order, so rows must restart at the first
        ' part row.
        reqRw2 = REQRow
        lastReqCol_a2 = rqCol22 - 1
        lastCadRow_a2 = reqRw22 - 1
        reqRw22 = REQRow2

        Dim a1StartRq As String = a1Sheet.Cells(REQRow, REQcolumn).Address
        Dim a1EndRq As String = a1Sheet.Cells(lastCadRow_a1, lastReqCol_a1).Address

        Dim a2StartRq As String = a2Sheet.Cells(REQRow2, REQColumn2).Address
        Dim a2EndRq As String = a2Sheet.Cells(lastCadRow_a2, lastReqCol_a2).Address
        Dim rgFound As Excel.Range = a2Sheet.Range(a2Sheet.Cells(1, REQColumn2), a2Sheet.Cells(1, lastReqCol_a2))

        For Each cad In selectedList
            With a1Sheet
                ' α1 is this part's coefficient sum over the sum of all coefficients; the IF
                ' returns 0 when the total is 0. Example: a row of 2 and 3 against a total of 20
                ' gives 25.00%.
                .Cells(reqRw2, 3).Formula = "=IF(SUM(" & a1StartRq & ":" & a1EndRq & ")>0,SUM(" & .Cells(reqRw2, REQcolumn).Address & ":" & .Cells(reqRw2, lastReqCol_a1).Address & ")/SUM(" & a1StartRq & ":" & a1EndRq & "),0)"
                .Cells(reqRw2, 3).NumberFormat = "0.00%"
            End With
            Dim ctcgp1 = contacts.FindAll(Function(ct) ct.Part1 = cad.Name)
            For Each cont In ctcgp1
                ' A failing contact is reported and the remaining contacts are still processed.
                Try
                    With a2Sheet
                        Dim rgPart = rgFound.Find(cont.Part2.ToString(), LookAt:=Excel.XlLookAt.xlWhole)
                        If rgPart IsNot Nothing Then
                            .Cells(reqRw22, rgPart.Column) = 1
                            ' The matrix is offset by one: the part in row r has its column at r +
                            ' 1, so this mirrors the mark. Example: row 5 touching column 7 also
                            ' sets (6, 6).
                            .Cells(rgPart.Column - 1, reqRw22 + 1) = 1
                        End If
                    End With
                Catch ex As Exception
                    ErrorMessage($"Part2: {cont.Part2}{vbCrLf}{ex.Message}")
                End Try
            Next
            ctcgp1.Clear()
            ' A contact can name this part on either side, so both directions are marked.
            ctcgp1 = contacts.FindAll(Function(ct) ct.Part2 = cad.Name)
            For Each cont In ctcgp1
                Try
                    With a2Sheet
                        Dim rgPart = rgFound.Find(cont.Part1.ToString(), LookAt:=Excel.XlLookAt.xlWhole)
                        If rgPart IsNot Nothing Then
                            .Cells(reqRw22, rgPart.Column) = 1
                            .Cells(rgPart.Column - 1, reqRw22 + 1) = 1
                        End If
                    End With
                Catch ex As Exception
                    ErrorMessage($"Part1: {cont.Part1}{vbCrLf}{ex.Message}")
                End Try
            Next
            With a2Sheet
                .Cells(reqRw22, 3).Formula = "=IF(SUM(" & a2StartRq & ":" & a2EndRq & ")>0,SUM(" & .Cells(reqRw22, REQColumn2).Address & ":" & .Cells(reqRw22, lastReqCol_a2).Address & ")/SUM(" & a2StartRq & ":" & a2EndRq & "),0)"
                .Cells(reqRw22, 3).NumberFormat = "0.00%"
            End With

            reqRw2 += 1
            reqRw22 += 1
        Next
        'bucle para activar ajuste de tamaño
        With a1Sheet
            For i = 1 To lastReqCol_a1
                .Columns(i).AutoFit
            Next
        End With
        With a2Sheet
            For i = 1 To lastReqCol_a2
                .Columns(i).AutoFit
            Next
        End With
    End Sub
#End Region
End Class
