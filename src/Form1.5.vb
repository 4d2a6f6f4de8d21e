' Builds two Excel matrices from the part list. One sheet relates each part to the requirement
' coefficients it carries, and the other marks which parts touch each other, taken from the
' contact list. Only items flagged as parts are used. Both sheets share one layout: name in column
' 1, version in column 2, a share formula in column 3, and data from column 4 and row 3. A first
' pass writes headers and values and grows the requirement columns. A second pass runs once the
' data extent is known; it writes the share formulas and the contact marks, then autofits the
' columns.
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
        Dim a1FirstCol = 4
        Dim a1Col = a1FirstCol
        Dim a1FirstRow = 3
        Dim a1Row = a1FirstRow
        Dim lastReqCol_a1 = 0
        Dim lastCadRow_a1 = 0
        With a1Sheet
            ' Row 1 holds the requirement names, so its text is turned vertical.
            .Rows.Item(1).Orientation = 90
            .Cells(2, 1) = "CAD instance"
            .Cells(2, 2) = "Version"
            .Cells(2, 3) = "α1"
        End With
        Dim a2FirstCol = 4
        Dim a2Col = a2FirstCol
        Dim a2FirstRow = 3
        Dim a2Row = a2FirstRow
        Dim lastReqCol_a2 = 0
        Dim lastCadRow_a2 = 0
        With a2Sheet
            .Rows.Item(1).Orientation = -90
            .Cells(2, 1) = "CAD instance"
            .Cells(2, 2) = "Version"
            .Cells(2, 3) = "α2"
        End With

        Dim grey = RGB(128, 128, 128)
        Dim selectedList = list.FindAll(Function(x) x.IsPart)
        For Each cad As CAD In selectedList
            With a1Sheet
                .Cells(a1Row, 1) = cad.Name
                .Cells(a1Row, 2) = cad.Version
            End With
            With a2Sheet
                .Cells(a2Row, 1) = cad.Name
                .Cells(a2Row, 2) = cad.Version
                ' Each part gets both a row (3 + k) and a column (4 + k) on the second sheet, so
                ' its own diagonal cell is greyed; for the first part that is D3.
                .Cells(1, a2Col) = cad.Name
                .Cells(2, a2Col) = cad.Version
                .Cells(a2Row, a2Col).Interior.Color = grey
            End With
            For Each rq As Requirement In cad.Reqs
                With a1Sheet
                    ' Searches only the row 1 columns used so far, matching the whole name. A
                    ' requirement shared by several parts therefore keeps one column, and each
                    ' part writes its coefficient there; a new name takes the next free column.
                    Dim reqCell = .Range(.Cells(1, a1FirstCol), .Cells(1, a1Col)).Find(rq.Name, LookAt:=Excel.XlLookAt.xlWhole)
                    If reqCell Is Nothing Then
                        .Cells(1, a1Col) = rq.Name
                        .Cells(2, a1Col) = rq.Priority
                        .Cells(a1Row, a1Col) = rq.Coef
                        a1Col += 1
                    Else
                        .Cells(a1Row, reqCell.Column) = rq.Coef
                    End If
                End With
            Next
            a1Row += 1
            a2Row += 1
            a2Col += 1
        Next
        ' When no requirement was added, the last column stays at the first data column so the
        ' ranges below never end before they start.
        If a1Col > a1FirstCol Then
            lastReqCol_a1 = a1Col - 1
        Else
            lastReqCol_a1 = a1Col
        End If
        lastCadRow_a1 = a1Row - 1
        a1Row = a1FirstRow
        lastReqCol_a2 = a2Col - 1
        lastCadRow_a2 = a2Row - 1
        a2Row = a2FirstRow

        ' Address returns absolute references such as $D$3, so the total range stays fixed while
        ' the row range changes in each formula.
        Dim a1StartRq As String = a1Sheet.Cells(a1FirstRow, a1FirstCol).Address
        Dim a1EndRq As String = a1Sheet.Cells(lastCadRow_a1, lastReqCol_a1).Address

        Dim a2StartRq As String = a2Sheet.Cells(a2FirstRow, a2FirstCol).Address
        Dim a2EndRq As String = a2Sheet.Cells(lastCadRow_a2, lastReqCol_a2).Address
        Dim a2Header As Excel.Range = a2Sheet.Range(a2Sheet.Cells(1, a2FirstCol), a2Sheet.Cells(1, lastReqCol_a2))

        For Each cad In selectedList
            With a1Sheet
                ' Gives the row's share of the whole matrix. With two parts and three
                ' requirements, row 3 gets SUM($D$3:$F$3)/SUM($D$3:$F$4), and 0 when the total is
                ' zero.
                .Cells(a1Row, 3).Formula = "=IF(SUM(" & a1StartRq & ":" & a1EndRq & ")>0,SUM(" & .Cells(a1Row, a1FirstCol).Address & ":" & .Cells(a1Row, lastReqCol_a1).Address & ")/SUM(" & a1StartRq & ":" & a1EndRq & "),0)"
                .Cells(a1Row, 3).NumberFormat = "0.00%"
            End With
            Dim partContacts = contacts.FindAll(Function(ct) ct.Part1 = cad.Name)
            For Each cont In partContacts
                Try
                    With a2Sheet
                        ' Marks the contact in this part's row under the other part's column, then
                        ' in the mirrored cell, because column c belongs to the part in row c - 1.
                        ' A part in row 3 touching the part in column 6 sets F3 and D5.
                        Dim rgPart = a2Header.Find(cont.Part2.ToString(), LookAt:=Excel.XlLookAt.xlWhole)
                        If rgPart IsNot Nothing Then
                            .Cells(a2Row, rgPart.Column) = 1
                            .Cells(rgPart.Column - 1, a2Row + 1) = 1
                        End If
                    End With
                Catch ex As Exception
                    ' A failing contact is reported and skipped, so the remaining contacts are
                    ' still written.
                    ErrorMessage($"Part2: {cont.Part2}{vbCrLf}{ex.Message}")
                End Try
            Next
            partContacts.Clear()
            ' A contact can name this part on either side, so both directions are searched; a pair
            ' reached from both ends just writes 1 again.
            partContacts = contacts.FindAll(Function(ct) ct.Part2 = cad.Name)
            For Each cont In partContacts
                Try
                    With a2Sheet
                        Dim rgPart = a2Header.Find(cont.Part1.ToString(), LookAt:=Excel.XlLookAt.xlWhole)
                        If rgPart IsNot Nothing Then
                            .Cells(a2Row, rgPart.Column) = 1
                            .Cells(rgPart.Column - 1, a2Row + 1) = 1
                        End If
                    End With
                Catch ex As Exception
                    ErrorMessage($"Part1: {cont.Part1}{vbCrLf}{ex.Message}")
                End Try
            Next
            With a2Sheet
                ' Same share formula, here summing contact marks instead of coefficients.
                .Cells(a2Row, 3).Formula = "=IF(SUM(" & a2StartRq & ":" & a2EndRq & ")>0,SUM(" & .Cells(a2Row, a2FirstCol).Address & ":" & .Cells(a2Row, lastReqCol_a2).Address & ")/SUM(" & a2StartRq & ":" & a2EndRq & "),0)"
                .Cells(a2Row, 3).NumberFormat = "0.00%"
            End With

            a1Row += 1
            a2Row += 1
        Next
        'bucle para activar ajuste de tamaño
        With a1Sheet
            ' Autofits from column 1 through the last data column so names, versions and
            ' percentages fit their cells.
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
