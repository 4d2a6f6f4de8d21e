' Builds an Excel workbook that measures how the CAD structure of the selected product changes
' from one revision to the next. The CAD revisions, optionally only released ones, are queried in
' revision order, and each revision's structure and contacts are loaded and written to two alpha
' sheets. Each consecutive pair of revisions gets a comparison sheet, and the Summary sheet gets
' one row per pair whose formulas point into that sheet's columns 15 to 22. Six line charts are
' then built from the Summary rows. Excel recalculation and screen updates are switched off while
' the workbook is built, then restored before saving to the working directory.
Imports Aras.IOM
Imports Microsoft.Office.Interop

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' When released is True, only released revisions are queried and each summary row is dated
    ''' with release_date instead of modified_on.
    ''' </summary>
    Private Sub GenerateCompletenessReport(released As Boolean)
        Dim exApp As Excel.Application
        Dim exBook As Excel.Workbook
        Dim exSheet As Excel.Worksheet

        ' These lists run in parallel and are indexed by the revision's position i in the query
        ' result, so entry i of each list belongs to the same revision.
        Dim allRevs As New List(Of String)
        Dim allCads As New List(Of List(Of CAD))
        Dim allContacts As New List(Of List(Of Contact))
        Dim cnt As Integer = 0
        ' Each new sheet is inserted after prevSheet, so the order is Summary, r0|α1, r0|α2,
        ' r1|α1, r1|α2, r0->r1, r2|α1, r2|α2, r1->r2, and so on.
        Dim prevSheet As Excel.Worksheet
        Dim alpha1Sheets As New List(Of Excel.Worksheet)
        Dim alpha2Sheets As New List(Of Excel.Worksheet)

        ActionLabel.Text = "Generating CAD completeness report..."
        ActionProgressBar.Value = 0

        ' Next Summary row to fill; rows 1 and 2 hold the title and headers, and after the loop
        ' line is one past the last data row.
        Dim line As Integer = 3

        Dim cadsToQuery As Item
        cadsToQuery = inn.newItem("CAD", "get")
        With cadsToQuery
            .setAttribute("select", "id,is_current,item_number,major_rev,generation,classification,prirevik_surface,modified_on,release_date")
            .setProperty("item_number", selectedProductName)
            ' Combined with the "gt" condition, this returns only generations above 0.
            .setProperty("generation", "0")
            .setPropertyCondition("generation", "gt")

            If released Then
                .setProperty("is_released", "1")
            End If

            ' The sort puts each revision next to its predecessor, which the loop relies on when
            ' it pairs index i-1 with i.
            .setAttribute("orderBy", "major_rev,generation")
        End With
        cadsToQuery = cadsToQuery.apply
        Dim numRevs As Integer = cadsToQuery.getItemCount
        ' With fewer than two revisions there is no pair to compare, so the method returns before
        ' Excel is touched.
        If numRevs < 2 Then
            If released Then
                InfoMessage("The CAD Item should have at least 2 released revisions.")
            Else
                InfoMessage("The CAD Item should have at least 2 revisions.")
            End If
            Exit Sub
        End If

        Try
            ' Reuses an already running Excel instance if one exists, otherwise starts a new one.
            exApp = GetObject(, "EXCEL.Application")
        Catch ex As Exception
            exApp = CreateObject("EXCEL.Application", "")
        End Try
        exBook = exApp.Workbooks.Add()
        ' These settings speed up the writing of many cells and formulas; all of them are restored
        ' at the end.
        exApp.ScreenUpdating = False
        exApp.DisplayStatusBar = False
        exApp.Visible = False
        exApp.Calculation = Excel.XlCalculation.xlCalculationManual

        ' Summary columns: 3 to 6 are part counts, 7 to 10 are β ratios, and 11 to 14 are weighted
        ' β ratios.
        exSheet = exBook.Sheets(1)
        With exSheet
            .Name = "Summary"
            .Cells(1, 1) = selectedProductName
            .Cells(2, 1) = "Date"
            .Cells(2, 2) = "Revisions"
            .Cells(2, 3) = "Modified parts"
            .Cells(2, 4) = "Unchanged parts"
            .Cells(2, 5) = "Created parts"
            .Cells(2, 6) = "Deleted parts"
            .Cells(2, 7) = "βm"
            .Cells(2, 8) = "βi"
            .Cells(2, 9) = "βc"
            .Cells(2, 10) = "βs"
            .Cells(2, 11) = "Weighted βm"
            .Cells(2, 12) = "Weighted βi"
            .Cells(2, 13) = "Weighted βc"
            .Cells(2, 14) = "Weighted βs"
            .Range(.Cells(1, 1), .Cells(1, 14)).Merge()
        End With
        prevSheet = exSheet
        ' The first revision has no predecessor, so only its alpha sheets are written.
        Dim first As Boolean = True

        For i As Integer = 0 To numRevs - 1
            Dim cadItm As Item = cadsToQuery.getItemByIndex(i)
            ' The revision label is major_rev and generation joined by a dot, for example "B" and
            ' "2" give "B.2". It is used in sheet names and in the Summary rows.
            allRevs.Add(cadItm.getProperty("major_rev") + "." + cadItm.getProperty("generation"))
            allCads.Add(New List(Of CAD))
            allContacts.Add(New List(Of Contact))
            ' These calls fill the lists just added at index i.
            GetVersionStructure(allCads(i), cadItm, selectedProductName)
            GetVersionContacts(allContacts(i), cadItm)
            alpha1Sheets.Add(exBook.Sheets.Add(After:=prevSheet))
            alpha1Sheets(i).Name = allRevs(i) + "|α1"
            alpha2Sheets.Add(exBook.Sheets.Add(After:=alpha1Sheets(i)))
            alpha2Sheets(i).Name = allRevs(i) + "|α2"
            prevSheet = alpha2Sheets(i)

            FillAlphaSheet(alpha1Sheets(i), alpha2Sheets(i), allCads(i), allContacts(i))

            If first Then
                first = False
            Else
                ' The comparison sheet goes right after the newer revision's α2 sheet.
                Dim compSheet As Excel.Worksheet = exBook.Sheets.Add(After:=prevSheet)
                compSheet.Name = allRevs(i - 1) + "->" + allRevs(i)
                ' FillCompareSheet returns the last row it filled, and every Summary formula
                ' covers rows 3 to lastLine of this sheet.
                Dim lastLine As Integer = FillCompareSheet(compSheet, allCads(i - 1), allCads(i), alpha1Sheets(i - 1), alpha2Sheets(i - 1), alpha1Sheets(i), alpha2Sheets(i), allRevs(i - 1), allRevs(i))

                With exSheet
                    Dim d As String
                    If released Then
                        d = cadItm.getProperty("release_date")
                    Else
                        d = cadItm.getProperty("modified_on")
                    End If

                    ' The row is dated by the newer revision of the pair. Only the first ten
                    ' characters of the property reach CDate, so any time part is dropped.
                    .Cells(line, 1).Value = CDate(Strings.Left(d, 10))
                    .Cells(line, 2).Value = allRevs(i - 1) + " -> " + allRevs(i)
                    ' External:=True yields sheet-qualified addresses, so the formulas on Summary
                    ' read compSheet. Column 15 counts rows greater than 0, while columns 16 to 18
                    ' count rows equal to 1.
                    .Cells(line, 3).Formula = "=COUNTIF(" & compSheet.Cells(3, 15).Address(External:=True) & ":" & compSheet.Cells(lastLine, 15).Address(External:=True) & ","">0"")"
                    .Cells(line, 4).Formula = "=COUNTIF(" & compSheet.Cells(3, 16).Address(External:=True) & ":" & compSheet.Cells(lastLine, 16).Address(External:=True) & ",""=1"")"
                    .Cells(line, 5).Formula = "=COUNTIF(" & compSheet.Cells(3, 17).Address(External:=True) & ":" & compSheet.Cells(lastLine, 17).Address(External:=True) & ",""=1"")"
                    .Cells(line, 6).Formula = "=COUNTIF(" & compSheet.Cells(3, 18).Address(External:=True) & ":" & compSheet.Cells(lastLine, 18).Address(External:=True) & ",""=1"")"

                    ' startCol and endCol span the block of columns 15 to 18. Each β is one
                    ' column's sum divided by the whole block's sum, or 0 when the block totals
                    ' zero. For example, column sums of 2, 5, 1 and 0 give a total of 8, so βm =
                    ' 2/8 = 25%.
                    Dim startCol As String = compSheet.Cells(3, 15).Address(External:=True)
                    Dim endCol As String = compSheet.Cells(lastLine, 18).Address(External:=True)

                    .Cells(line, 7).NumberFormat = "0.00%"
                    .Cells(line, 7).Formula = "=IF(SUM(" & startCol & ":" & endCol & ")>0,SUM(" & compSheet.Cells(3, 15).Address(External:=True) & ":" & compSheet.Cells(lastLine, 15).Address(External:=True) & ")/SUM(" & startCol & ":" & endCol & "),0)"
                    .Cells(line, 8).NumberFormat = "0.00%"
                    .Cells(line, 8).Formula = "=IF(SUM(" & startCol & ":" & endCol & ")>0,SUM(" & compSheet.Cells(3, 16).Address(External:=True) & ":" & compSheet.Cells(lastLine, 16).Address(External:=True) & ")/SUM(" & startCol & ":" & endCol & "),0)"
                    .Cells(line, 9).NumberFormat = "0.00%"
                    .Cells(line, 9).Formula = "=IF(SUM(" & startCol & ":" & endCol & ")>0,SUM(" & compSheet.Cells(3, 17).Address(External:=True) & ":" & compSheet.Cells(lastLine, 17).Address(External:=True) & ")/SUM(" & startCol & ":" & endCol & "),0)"
                    .Cells(line, 10).NumberFormat = "0.00%"
                    .Cells(line, 10).Formula = "=IF(SUM(" & startCol & ":" & endCol & ")>0,SUM(" & compSheet.Cells(3, 18).Address(External:=True) & ":" & compSheet.Cells(lastLine, 18).Address(External:=True) & ")/SUM(" & startCol & ":" & endCol & "),0)"

                    ' The weighted β values work the same way over the block of columns 19 to 22.
                    startCol = compSheet.Cells(3, 19).Address(External:=True)
                    endCol = compSheet.Cells(lastLine, 22).Address(External:=True)

                    .Cells(line, 11).NumberFormat = "0.00%"
                    .Cells(line, 11).Formula = "=IF(SUM(" & startCol & ":" & endCol & ")>0,SUM(" & compSheet.Cells(3, 19).Address(External:=True) & ":" & compSheet.Cells(lastLine, 19).Address(External:=True) & ")/SUM(" & startCol & ":" & endCol & "),0)"
                    .Cells(line, 12).NumberFormat = "0.00%"
                    .Cells(line, 12).Formula = "=IF(SUM(" & startCol & ":" & endCol & ")>0,SUM(" & compSheet.Cells(3, 20).Address(External:=True) & ":" & compSheet.Cells(lastLine, 20).Address(External:=True) & ")/SUM(" & startCol & ":" & endCol & "),0)"
                    .Cells(line, 13).NumberFormat = "0.00%"
                    .Cells(line, 13).Formula = "=IF(SUM(" & startCol & ":" & endCol & ")>0,SUM(" & compSheet.Cells(3, 21).Address(External:=True) & ":" & compSheet.Cells(lastLine, 21).Address(External:=True) & ")/SUM(" & startCol & ":" & endCol & "),0)"
                    .Cells(line, 14).NumberFormat = "0.00%"
                    .Cells(line, 14).Formula = "=IF(SUM(" & startCol & ":" & endCol & ")>0,SUM(" & compSheet.Cells(3, 22).Address(External:=True) & ":" & compSheet.Cells(lastLine, 22).Address(External:=True) & ")/SUM(" & startCol & ":" & endCol & "),0)"
                End With

                line += 1
                ' The next revision's sheets are inserted after this comparison sheet.
                prevSheet = compSheet
            End If

            cnt += 1
            ' Progress is the share of revisions processed, for example 3 of 4 gives 75.
            ActionProgressBar.Value = CInt(cnt * 100 / numRevs)
        Next

        ' Six charts form a 3-by-2 grid below the data: parts, β and weighted β from left to
        ' right. The top row uses dates (column 1) as categories and the bottom row uses revision
        ' labels (column 2).
        With exSheet
            Dim partsDateChart, betaDateChart, betaRevChart, weightedDateChart, weightedRevChart As Excel.Shape
            ' Columns are sized before the charts are placed, because the chart positions are
            ' taken from cell and chart geometry.
            For col As Integer = 1 To 14
                .Columns(col).AutoFit()
            Next
            .Activate()
            partsDateChart = .Shapes.AddChart2
            partsDateChart.Chart.ChartType = Excel.XlChartType.xlLineMarkers
            ' The source starts at header row 2, so the headers become the series names, and with
            ' xlColumns each column is a series.
            partsDateChart.Chart.SetSourceData(Source:=.Range(.Cells(2, 3), .Cells(line - 1, 6)), PlotBy:=Excel.XlRowCol.xlColumns)
            partsDateChart.Chart.ChartTitle.Text = "Parts"
            partsDateChart.Left = 5
            ' The chart sits 5 points below the first empty row under the data.
            partsDateChart.Top = .Cells(line, 1).Top + 5
            DirectCast(partsDateChart.Chart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary), Excel.Axis).CategoryNames = .Range(.Cells(3, 1), .Cells(line - 1, 1))

            Dim partsRevChart As Excel.Shape = .Shapes.AddChart2
            partsRevChart.Chart.ChartType = Excel.XlChartType.xlLineMarkers
            partsRevChart.Chart.SetSourceData(Source:=.Range(.Cells(2, 3), .Cells(line - 1, 6)), PlotBy:=Excel.XlRowCol.xlColumns)
            partsRevChart.Chart.ChartTitle.Text = "Parts"
            partsRevChart.Left = 5
            ' This chart is stacked directly under the date-based parts chart and plots the same
            ' data against revision labels.
            partsRevChart.Top = partsDateChart.Top + partsDateChart.Height + 5
            DirectCast(partsRevChart.Chart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary), Excel.Axis).CategoryNames = .Range(.Cells(3, 2), .Cells(line - 1, 2))

            betaDateChart = .Shapes.AddChart2
            betaDateChart.Chart.ChartType = Excel.XlChartType.xlLineMarkers
            betaDateChart.Chart.SetSourceData(Source:=.Range(.Cells(2, 7), .Cells(line - 1, 10)), PlotBy:=Excel.XlRowCol.xlColumns)
            betaDateChart.Chart.ChartTitle.Text = "β"
            ' The β values are ratios, so the value axis is capped at 1 (100%).
            betaDateChart.Chart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MaximumScale = 1
            ' The β charts form the middle column of the grid, to the right of the parts charts.
            betaDateChart.Left = partsDateChart.Left + partsDateChart.Width + 5
            betaDateChart.Top = .Cells(line, 1).Top + 5
            DirectCast(betaDateChart.Chart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary), Excel.Axis).CategoryNames = .Range(.Cells(3, 1), .Cells(line - 1, 1))

            betaRevChart = .Shapes.AddChart2
            betaRevChart.Chart.ChartType = Excel.XlChartType.xlLineMarkers
            betaRevChart.Chart.SetSourceData(Source:=.Range(.Cells(2, 7), .Cells(line - 1, 10)), PlotBy:=Excel.XlRowCol.xlColumns)
            betaRevChart.Chart.ChartTitle.Text = "β"
            betaRevChart.Chart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MaximumScale = 1
            betaRevChart.Left = partsDateChart.Left + partsDateChart.Width + 5
            betaRevChart.Top = betaDateChart.Top + betaDateChart.Height + 5
            DirectCast(betaRevChart.Chart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary), Excel.Axis).CategoryNames = .Range(.Cells(3, 2), .Cells(line - 1, 2))

            weightedDateChart = .Shapes.AddChart2
            weightedDateChart.Chart.ChartType = Excel.XlChartType.xlLineMarkers
            weightedDateChart.Chart.SetSourceData(Source:=.Range(.Cells(2, 11), .Cells(line - 1, 14)), PlotBy:=Excel.XlRowCol.xlColumns)
            weightedDateChart.Chart.ChartTitle.Text = "Weighted β"
            weightedDateChart.Chart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MaximumScale = 1
            ' The weighted charts form the right column of the grid, to the right of the β charts.
            weightedDateChart.Left = betaDateChart.Left + betaDateChart.Width + 5
            weightedDateChart.Top = .Cells(line, 1).Top + 5
            DirectCast(weightedDateChart.Chart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary), Excel.Axis).CategoryNames = .Range(.Cells(3, 1), .Cells(line - 1, 1))

            weightedRevChart = .Shapes.AddChart2
            weightedRevChart.Chart.ChartType = Excel.XlChartType.xlLineMarkers
            weightedRevChart.Chart.SetSourceData(Source:=.Range(.Cells(2, 11), .Cells(line - 1, 14)), PlotBy:=Excel.XlRowCol.xlColumns)
            weightedRevChart.Chart.ChartTitle.Text = "Weighted β"
            weightedRevChart.Chart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MaximumScale = 1
            weightedRevChart.Left = betaDateChart.Left + betaDateChart.Width + 5
            weightedRevChart.Top = weightedDateChart.Top + weightedDateChart.Height + 5
            DirectCast(weightedRevChart.Chart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary), Excel.Axis).CategoryNames = .Range(.Cells(3, 2), .Cells(line - 1, 2))
        End With

        ActionProgressBar.Value = 100
        ' Switching back to automatic calculation makes Excel compute the formulas written while
        ' calculation was manual, before the file is saved.
        exApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic

        Try
            ' A failed save is only reported; the workbook stays open so the user can save it.
            exBook.SaveAs(wDir + "\CAD COMPLETENESS REPORT " + selectedProductName + ".xlsx")
            InfoMessage("The CAD completeness report has been saved in your working directory.")
        Catch
            InfoMessage("Unable to save the Excel file. Be sure to save it manually.")
        End Try

        ' The UI is reset and Excel is shown whatever the save result, leaving the workbook open
        ' for the user.
        ActionLabel.Text = "No action"
        ActionProgressBar.Value = 0
        exApp.DisplayStatusBar = True
        exApp.ScreenUpdating = True
        exApp.Visible = True
    End Sub

End Class
