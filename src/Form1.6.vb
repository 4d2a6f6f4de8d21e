Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports ProgressBar

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills the comparison sheet and returns the first row after the data, which is 3 when neither
    ''' structure has parts.
    ''' </summary>
    Private Function FillCompareSheet(compareSheet As Excel.Worksheet, v1Structure As List(Of CAD), v2Structure As List(Of CAD), v1Alpha1Sheet As Excel.Worksheet, v1Alpha2Sheet As Excel.Worksheet, v2Alpha1Sheet As Excel.Worksheet, v2Alpha2Sheet As Excel.Worksheet, v1Version As String, v2Version As String) As Integer
        ' Resets the match flags so the second pass lists only v1 parts left unmatched by this
        ' call.
        For Each r In v1Structure
            r.Check = False
        Next

        ' Rows 1 and 2 hold headers, so data starts at row 3.
        Dim iV2 As Integer = 3
        Dim iV1 As Integer
        ' The column names are offset from Excel letters: columnAddI is column A and columnAddAD
        ' is column V.
        Dim columnAddI As Integer = 1
        Dim columnAddJ As Integer = columnAddI + 1
        Dim columnAddK As Integer = columnAddJ + 1
        Dim columnAddL As Integer = columnAddK + 1
        Dim columnAddM As Integer = columnAddL + 1
        Dim columnAddN As Integer = columnAddM + 1
        Dim columnAddO As Integer = columnAddN + 1
        Dim columnAddP As Integer = columnAddO + 1
        Dim columnAddQ As Integer = columnAddP + 1
        Dim columnAddR As Integer = columnAddQ + 1
        Dim columnAddS As Integer = columnAddR + 1
        Dim columnAddT As Integer = columnAddS + 1
        Dim columnAddU As Integer = columnAddT + 1
        Dim columnAddV As Integer = columnAddU + 1
        Dim columnAddW As Integer = columnAddV + 1
        Dim columnAddX As Integer = columnAddW + 1
        Dim columnAddY As Integer = columnAddX + 1
        Dim columnAddZ As Integer = columnAddY + 1
        Dim columnAddAA As Integer = columnAddZ + 1
        Dim columnAddAB As Integer = columnAddAA + 1
        Dim columnAddAC As Integer = columnAddAB + 1
        Dim columnAddAD As Integer = columnAddAC + 1
        With compareSheet
            .Cells(1, columnAddI) = "Version " + v1Version
            .Cells(2, columnAddI) = "CAD instance"
            .Cells(2, columnAddJ) = "Version"
            .Cells(2, columnAddK) = "Surface"
            .Cells(2, columnAddL) = "α1"
            .Cells(2, columnAddM) = "α2"
            .Cells(2, columnAddN) = "α"

            .Cells(1, columnAddO) = "Version " + v2Version
            .Cells(2, columnAddO) = "CAD instance"
            .Cells(2, columnAddP) = "Version"
            .Cells(2, columnAddQ) = "Surface"
            .Cells(2, columnAddR) = "α1"
            .Cells(2, columnAddS) = "α2"
            .Cells(2, columnAddT) = "α"
            .Cells(2, columnAddU) = "α (average)"
            .Cells(2, columnAddV) = "Surface diff."
            .Cells(2, columnAddW) = "βm"
            .Cells(2, columnAddX) = "βi"
            .Cells(2, columnAddY) = "βc"
            .Cells(2, columnAddZ) = "βs"
            .Cells(2, columnAddAA) = "weighted βm"
            .Cells(2, columnAddAB) = "weighted βi"
            .Cells(2, columnAddAC) = "weighted βc"
            .Cells(2, columnAddAD) = "weighted βs"

            ' Only parts are compared, so the row positions used on the alpha sheets count parts
            ' only.
            Dim v1Parts As List(Of CAD) = v1Structure.FindAll(Function(x) x.IsPart)
            Dim v2Parts As List(Of CAD) = v2Structure.FindAll(Function(x) x.IsPart)

            For Each r In v2Parts
                .Cells(iV2, columnAddO) = r.Name
                .Cells(iV2, columnAddP) = r.Version
                .Cells(iV2, columnAddQ) = r.Surface

                .Cells(iV2, columnAddR).NumberFormat = "0.00%"
                ' This assumes the alpha sheets list v2 parts in the same order from row 3, with
                ' the value in column C.
                .Cells(iV2, columnAddR).Formula = "=" & v2Alpha1Sheet.Cells(iV2, 3).Address(External:=True)
                .Cells(iV2, columnAddS).NumberFormat = "0.00%"
                .Cells(iV2, columnAddS).Formula = "=" & v2Alpha2Sheet.Cells(iV2, 3).Address(External:=True)
                .Cells(iV2, columnAddT).NumberFormat = "0.00%"
                .Cells(iV2, columnAddT).Formula = "=AVERAGE(" & .Cells(iV2, columnAddR).Address & "," & .Cells(iV2, columnAddS).Address & ")"
                .Cells(iV2, columnAddU).NumberFormat = "0.00%"
                ' N may still be empty here; it is filled below by the match or set to 0, and
                ' Excel recalculates U.
                .Cells(iV2, columnAddU).Formula = "=AVERAGE(" & .Cells(iV2, columnAddN).Address & "," & .Cells(iV2, columnAddT).Address & ")"

                ' iV1 follows each v1 part's row on the v1 alpha sheets, so it advances for every
                ' part, matched or not.
                iV1 = 3
                Dim v As Boolean = False
                For Each rVersionOne In v1Parts
                    ' If several v1 parts share a name, each overwrites this row and the last one
                    ' wins, but all of them are flagged as matched.
                    If rVersionOne.Name = r.Name Then
                        .Cells(iV2, columnAddI) = rVersionOne.Name
                        .Cells(iV2, columnAddJ) = rVersionOne.Version
                        .Cells(iV2, columnAddK) = rVersionOne.Surface

                        .Cells(iV2, columnAddL).NumberFormat = "0.00%"
                        .Cells(iV2, columnAddL).Formula = "=" & v1Alpha1Sheet.Cells(iV1, 3).Address(External:=True)
                        .Cells(iV2, columnAddM).NumberFormat = "0.00%"
                        .Cells(iV2, columnAddM).Formula = "=" & v1Alpha2Sheet.Cells(iV1, 3).Address(External:=True)
                        .Cells(iV2, columnAddN).NumberFormat = "0.00%"
                        .Cells(iV2, columnAddN).Formula = "=AVERAGE(" & .Cells(iV2, columnAddL).Address & "," & .Cells(iV2, columnAddM).Address & ")"

                        If r.Surface <> rVersionOne.Surface Then
                            .Cells(iV2, columnAddV).Formula = "=ABS(" & .Cells(iV2, columnAddQ).Address & "-" & .Cells(iV2, columnAddK).Address & ")"
                            .Cells(iV2, columnAddW).NumberFormat = "0.00%"
                            .Cells(iV2, columnAddX).NumberFormat = "0.00%"
                            ' βm = 2|Q-K| / (|Q-K|+Q+K), or 0 when Q+K is 0; for Q=10 and K=6 this
                            ' gives 8/20 = 40%, so βi = 60%.
                            .Cells(iV2, columnAddW).Formula = "=IF(" & .Cells(iV2, columnAddQ).Address & "+" & .Cells(iV2, columnAddK).Address & " > 0, (2 * ABS(" & .Cells(iV2, columnAddQ).Address & "-" & .Cells(iV2, columnAddK).Address & ")) / (ABS(" & .Cells(iV2, columnAddQ).Address & "-" & .Cells(iV2, columnAddK).Address + ") + " & .Cells(iV2, columnAddQ).Address & " + " & .Cells(iV2, columnAddK).Address & "), 0)"
                            .Cells(iV2, columnAddX).Formula = "= 1 - " & .Cells(iV2, columnAddW).Address
                        Else
                            ' With equal surfaces W stays empty, so weighted βm evaluates to 0.
                            .Cells(iV2, columnAddV).Formula = "=ABS(" & .Cells(iV2, columnAddQ).Address & "-" & .Cells(iV2, columnAddK).Address & ")"
                            .Cells(iV2, columnAddX).NumberFormat = "0.00%"
                            .Cells(iV2, columnAddX) = 1
                        End If

                        v = True
                        rVersionOne.Check = True
                    End If

                    iV1 += 1
                Next

                ' A v2 part with no v1 counterpart gets v1 α = 0 and βc = 1. W and X stay empty,
                ' so their weighted values are 0.
                If Not v Then
                    .Cells(iV2, columnAddN).NumberFormat = "0.00%"
                    .Cells(iV2, columnAddN) = 0
                    .Cells(iV2, columnAddY).NumberFormat = "0.00%"
                    .Cells(iV2, columnAddY) = 1
                End If


                .Cells(iV2, columnAddAA).NumberFormat = "0.00%"
                .Cells(iV2, columnAddAA).Formula = "=" & .Cells(iV2, columnAddW).Address & "*" & .Cells(iV2, columnAddU).Address
                .Cells(iV2, columnAddAB).NumberFormat = "0.00%"
                .Cells(iV2, columnAddAB).Formula = "=" & .Cells(iV2, columnAddX).Address & "*" & .Cells(iV2, columnAddU).Address
                .Cells(iV2, columnAddAC).NumberFormat = "0.00%"
                .Cells(iV2, columnAddAC).Formula = "=" & .Cells(iV2, columnAddY).Address & "*" & .Cells(iV2, columnAddU).Address
                iV2 += 1
            Next

            ' Unmatched v1 parts are appended below; iV1 restarts so their alpha rows line up with
            ' the v1 alpha sheets again.
            iV1 = 3
            For Each r In v1Parts
                If Not r.Check Then

                    .Cells(iV2, columnAddI) = r.Name
                    .Cells(iV2, columnAddJ) = r.Version
                    .Cells(iV2, columnAddK) = r.Surface

                    .Cells(iV2, columnAddL).NumberFormat = "0.00%"
                    .Cells(iV2, columnAddL).Formula = "=" & v1Alpha1Sheet.Cells(iV1, 3).Address(External:=True)
                    .Cells(iV2, columnAddM).NumberFormat = "0.00%"
                    .Cells(iV2, columnAddM).Formula = "=" & v1Alpha2Sheet.Cells(iV1, 3).Address(External:=True)
                    .Cells(iV2, columnAddN).NumberFormat = "0.00%"
                    .Cells(iV2, columnAddN).Formula = "=AVERAGE(" & .Cells(iV2, columnAddL).Address & "," & .Cells(iV2, columnAddM).Address & ")"
                    .Cells(iV2, columnAddT).NumberFormat = "0.00%"
                    ' With v2 α = 0, the average halves the v1 α: N = 40% gives U = 20%.
                    .Cells(iV2, columnAddT) = 0
                    .Cells(iV2, columnAddU).NumberFormat = "0.00%"
                    .Cells(iV2, columnAddU).Formula = "=AVERAGE(" & .Cells(iV2, columnAddN).Address & "," & .Cells(iV2, columnAddT).Address & ")"
                    .Cells(iV2, columnAddZ).NumberFormat = "0.00%"
                    ' βs = 1, so weighted βs equals U.
                    .Cells(iV2, columnAddZ) = 1
                    .Cells(iV2, columnAddAD).NumberFormat = "0.00%"
                    .Cells(iV2, columnAddAD).Formula = "=" & .Cells(iV2, columnAddZ).Address & "*" & .Cells(iV2, columnAddU).Address

                    iV2 += 1
                End If

                iV1 += 1
            Next

            For column As Integer = 1 To columnAddAD
                .Columns(column).AutoFit()
            Next
        End With

        Return iV2
    End Function
End Class
