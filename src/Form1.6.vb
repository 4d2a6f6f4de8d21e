' Builds a worksheet that compares the parts of two versions of a CAD structure. It places each
' part's surface and α values side by side and derives β shares as live Excel formulas. Parts from
' the second version come first, one row each from row 3. A first-version part with the same name
' fills the left columns of that same row, and first-version parts that were never matched are
' appended below. α cells are external references into the four alpha sheets, read at row 3 plus
' the part's position among the parts of its version, so those sheets must list parts in the same
' order. The Check flag on each CAD entry carries match state from the first pass to the second.
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports ProgressBar

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the row after the last one written. With no parts in either list this is 3, which
    ''' leaves only the two header rows.
    ''' </summary>
    Private Function FillCompareSheet(compareSheet As Excel.Worksheet, v1Structure As List(Of CAD), v2Structure As List(Of CAD), v1Alpha1Sheet As Excel.Worksheet, v1Alpha2Sheet As Excel.Worksheet, v2Alpha1Sheet As Excel.Worksheet, v2Alpha2Sheet As Excel.Worksheet, v1Version As String, v2Version As String) As Integer
        ' Flags on every v1 entry, not just parts, are cleared first, so marks left by an earlier
        ' call cannot hide unmatched parts in the second pass.
        For Each r In v1Structure
            r.Check = False
        Next

        ' Data starts at row 3, below the version titles in row 1 and the captions in row 2. The
        ' alpha sheets are read with the same starting row.
        Dim iV2 As Integer = 3
        Dim iV1 As Integer
        ' Columns A–F hold v1 values, G–L hold v2 values, and M onwards hold combined results. V
        ' is column 22, the last column autofitted.
        Dim columnA As Integer = 1
        Dim columnB As Integer = columnA + 1
        Dim columnC As Integer = columnB + 1
        Dim columnD As Integer = columnC + 1
        Dim columnE As Integer = columnD + 1
        Dim columnF As Integer = columnE + 1
        Dim columnG As Integer = columnF + 1
        Dim columnH As Integer = columnG + 1
        Dim columnI As Integer = columnH + 1
        Dim columnJ As Integer = columnI + 1
        Dim columnK As Integer = columnJ + 1
        Dim columnL As Integer = columnK + 1
        Dim columnM As Integer = columnL + 1
        Dim columnN As Integer = columnM + 1
        Dim columnO As Integer = columnN + 1
        Dim columnP As Integer = columnO + 1
        Dim columnQ As Integer = columnP + 1
        Dim columnR As Integer = columnQ + 1
        Dim columnS As Integer = columnR + 1
        Dim columnT As Integer = columnS + 1
        Dim columnU As Integer = columnT + 1
        Dim columnV As Integer = columnU + 1
        With compareSheet
            .Cells(1, columnA) = "Version " + v1Version
            .Cells(2, columnA) = "CAD instance"
            .Cells(2, columnB) = "Version"
            .Cells(2, columnC) = "Surface"
            .Cells(2, columnD) = "α1"
            .Cells(2, columnE) = "α2"
            .Cells(2, columnF) = "α"

            .Cells(1, columnG) = "Version " + v2Version
            .Cells(2, columnG) = "CAD instance"
            .Cells(2, columnH) = "Version"
            .Cells(2, columnI) = "Surface"
            .Cells(2, columnJ) = "α1"
            .Cells(2, columnK) = "α2"
            .Cells(2, columnL) = "α"
            .Cells(2, columnM) = "α (average)"
            .Cells(2, columnN) = "Surface diff."
            .Cells(2, columnO) = "βm"
            .Cells(2, columnP) = "βi"
            .Cells(2, columnQ) = "βc"
            .Cells(2, columnR) = "βs"
            .Cells(2, columnS) = "weighted βm"
            .Cells(2, columnT) = "weighted βi"
            .Cells(2, columnU) = "weighted βc"
            .Cells(2, columnV) = "weighted βs"

            ' Only entries with IsPart set are compared. The order of these filtered lists decides
            ' which row is read from each alpha sheet.
            Dim v1Parts As List(Of CAD) = v1Structure.FindAll(Function(x) x.IsPart)
            Dim v2Parts As List(Of CAD) = v2Structure.FindAll(Function(x) x.IsPart)

            For Each r In v2Parts
                .Cells(iV2, columnG) = r.Name
                .Cells(iV2, columnH) = r.Version
                .Cells(iV2, columnI) = r.Surface

                .Cells(iV2, columnJ).NumberFormat = "0.00%"
                ' Address(External:=True) yields a workbook- and sheet-qualified reference, so the
                ' formula can point into the other sheet.
                .Cells(iV2, columnJ).Formula = "=" & v2Alpha1Sheet.Cells(iV2, 3).Address(External:=True)
                .Cells(iV2, columnK).NumberFormat = "0.00%"
                .Cells(iV2, columnK).Formula = "=" & v2Alpha2Sheet.Cells(iV2, 3).Address(External:=True)
                .Cells(iV2, columnL).NumberFormat = "0.00%"
                .Cells(iV2, columnL).Formula = "=AVERAGE(" & .Cells(iV2, columnJ).Address & "," & .Cells(iV2, columnK).Address & ")"
                .Cells(iV2, columnM).NumberFormat = "0.00%"
                ' F may still be empty here; it is filled below by the match or set to 0, and
                ' Excel recalculates M.
                .Cells(iV2, columnM).Formula = "=AVERAGE(" & .Cells(iV2, columnF).Address & "," & .Cells(iV2, columnL).Address & ")"

                ' iV1 restarts at 3 for each v2 part and advances for every v1 part, matched or
                ' not, so it always equals that v1 part's row on the v1 alpha sheets.
                iV1 = 3
                Dim v As Boolean = False
                For Each rVersionOne In v1Parts
                    ' Names must match exactly. If several v1 parts share a name, each match
                    ' rewrites columns A–F and N–P of this row and all of them are marked, so the
                    ' last one in list order is what remains visible.
                    If rVersionOne.Name = r.Name Then
                        .Cells(iV2, columnA) = rVersionOne.Name
                        .Cells(iV2, columnB) = rVersionOne.Version
                        .Cells(iV2, columnC) = rVersionOne.Surface

                        .Cells(iV2, columnD).NumberFormat = "0.00%"
                        .Cells(iV2, columnD).Formula = "=" & v1Alpha1Sheet.Cells(iV1, 3).Address(External:=True)
                        .Cells(iV2, columnE).NumberFormat = "0.00%"
                        .Cells(iV2, columnE).Formula = "=" & v1Alpha2Sheet.Cells(iV1, 3).Address(External:=True)
                        .Cells(iV2, columnF).NumberFormat = "0.00%"
                        .Cells(iV2, columnF).Formula = "=AVERAGE(" & .Cells(iV2, columnD).Address & "," & .Cells(iV2, columnE).Address & ")"

                        ' Column N gets the absolute surface difference in both branches. Only the
                        ' β split depends on whether the surfaces differ.
                        If r.Surface <> rVersionOne.Surface Then
                            .Cells(iV2, columnN).Formula = "=ABS(" & .Cells(iV2, columnI).Address & "-" & .Cells(iV2, columnC).Address & ")"
                            .Cells(iV2, columnO).NumberFormat = "0.00%"
                            .Cells(iV2, columnP).NumberFormat = "0.00%"
                            ' βm = 2|I-C| / (|I-C|+I+C), or 0 when I+C is 0; for I=10 and C=6 this
                            ' gives 8/20 = 40%, so βi = 60%.
                            .Cells(iV2, columnO).Formula = "=IF(" & .Cells(iV2, columnI).Address & "+" & .Cells(iV2, columnC).Address & " > 0, (2 * ABS(" & .Cells(iV2, columnI).Address & "-" & .Cells(iV2, columnC).Address & ")) / (ABS(" & .Cells(iV2, columnI).Address & "-" & .Cells(iV2, columnC).Address + ") + " & .Cells(iV2, columnI).Address & " + " & .Cells(iV2, columnC).Address & "), 0)"
                            .Cells(iV2, columnP).Formula = "= 1 - " & .Cells(iV2, columnO).Address
                        Else
                            ' With equal surfaces O stays empty, so weighted βm evaluates to 0.
                            .Cells(iV2, columnN).Formula = "=ABS(" & .Cells(iV2, columnI).Address & "-" & .Cells(iV2, columnC).Address & ")"
                            .Cells(iV2, columnP).NumberFormat = "0.00%"
                            ' Equal surfaces count the part as wholly identical: βi is 1, shown as
                            ' 100.00%.
                            .Cells(iV2, columnP) = 1
                        End If

                        v = True
                        ' Marking the match keeps this v1 part out of the second loop, which only
                        ' writes parts still unmarked.
                        rVersionOne.Check = True
                    End If

                    iV1 += 1
                Next

                ' A v2 part with no v1 counterpart gets v1 α = 0 and βc = 1. O and P stay empty,
                ' so their weighted values are 0.
                If Not v Then
                    .Cells(iV2, columnF).NumberFormat = "0.00%"
                    .Cells(iV2, columnF) = 0
                    .Cells(iV2, columnQ).NumberFormat = "0.00%"
                    .Cells(iV2, columnQ) = 1
                End If


                ' Each weighted β is its share times the mean α in M. For example, βi = 60% with M
                ' = 25% gives 15%. Column V is left empty for these rows.
                .Cells(iV2, columnS).NumberFormat = "0.00%"
                .Cells(iV2, columnS).Formula = "=" & .Cells(iV2, columnO).Address & "*" & .Cells(iV2, columnM).Address
                .Cells(iV2, columnT).NumberFormat = "0.00%"
                .Cells(iV2, columnT).Formula = "=" & .Cells(iV2, columnP).Address & "*" & .Cells(iV2, columnM).Address
                .Cells(iV2, columnU).NumberFormat = "0.00%"
                .Cells(iV2, columnU).Formula = "=" & .Cells(iV2, columnQ).Address & "*" & .Cells(iV2, columnM).Address
                ' The row advances once per v2 part, whether or not a match was found.
                iV2 += 1
            Next

            ' iV1 restarts at 3 so each unmatched v1 part still reads its own alpha-sheet row. iV2
            ' carries on directly below the last v2 row.
            iV1 = 3
            For Each r In v1Parts
                If Not r.Check Then

                    ' For these rows the v2 columns G–K stay empty, and only L is set, to 0, so
                    ' the average in M has two operands.
                    .Cells(iV2, columnA) = r.Name
                    .Cells(iV2, columnB) = r.Version
                    .Cells(iV2, columnC) = r.Surface

                    .Cells(iV2, columnD).NumberFormat = "0.00%"
                    .Cells(iV2, columnD).Formula = "=" & v1Alpha1Sheet.Cells(iV1, 3).Address(External:=True)
                    .Cells(iV2, columnE).NumberFormat = "0.00%"
                    .Cells(iV2, columnE).Formula = "=" & v1Alpha2Sheet.Cells(iV1, 3).Address(External:=True)
                    .Cells(iV2, columnF).NumberFormat = "0.00%"
                    .Cells(iV2, columnF).Formula = "=AVERAGE(" & .Cells(iV2, columnD).Address & "," & .Cells(iV2, columnE).Address & ")"
                    .Cells(iV2, columnL).NumberFormat = "0.00%"
                    ' With v2 α = 0, the average halves the v1 α: F = 40% gives M = 20%.
                    .Cells(iV2, columnL) = 0
                    .Cells(iV2, columnM).NumberFormat = "0.00%"
                    .Cells(iV2, columnM).Formula = "=AVERAGE(" & .Cells(iV2, columnF).Address & "," & .Cells(iV2, columnL).Address & ")"
                    .Cells(iV2, columnR).NumberFormat = "0.00%"
                    ' βs = 1, so weighted βs equals M.
                    .Cells(iV2, columnR) = 1
                    .Cells(iV2, columnV).NumberFormat = "0.00%"
                    .Cells(iV2, columnV).Formula = "=" & .Cells(iV2, columnR).Address & "*" & .Cells(iV2, columnM).Address

                    iV2 += 1
                End If

                iV1 += 1
            Next

            ' Autofitting runs after all writes, so the widths take in the header captions and the
            ' formatted values.
            For column As Integer = 1 To columnV
                .Columns(column).AutoFit()
            Next
        End With

        ' The result is one past the last used row, so a caller can treat it as the next free row
        ' on the sheet.
        Return iV2
    End Function
End Class
