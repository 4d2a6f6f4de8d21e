' Stand-in for the spreadsheet program's automation objects (namespace
' Microsoft.Office.Interop.Excel): workbooks, sheets, cells (value, formula, number format),
' ranges, charts. Formulas are kept, not computed. SaveAs writes the workbook as XML of its own:
' each sheet in order with every filled cell and each chart.
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlCalculation
        xlCalculationAutomatic = -4105
        xlCalculationManual = -4135
    End Enum

    Public Enum XlChartType
        xlLineMarkers = 65
    End Enum

    Public Enum XlRowCol
        xlColumns = 2
    End Enum

    Public Enum XlAxisType
        xlCategory = 1
        xlValue = 2
    End Enum

    Public Enum XlAxisGroup
        xlPrimary = 1
    End Enum

    Public Enum XlLookAt
        xlWhole = 1
        xlPart = 2
    End Enum

    <ProgId("EXCEL.Application")>
    Public Class Application
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayStatusBar As Boolean = True
        Public Property Visible As Boolean
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Public ReadOnly Property Workbooks As New Workbooks
    End Class

    Public Class Workbooks
        Private count As Integer

        Public Function Add() As Workbook
            count += 1
            Return New Workbook("Book" & count)
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Property Name As String
        Public ReadOnly Property Sheets As Sheets

        Friend Sub New(name As String)
            _Name = name
            _Sheets = New Sheets(Me)
            Sheets.Add()
        End Sub

        Public Sub SaveAs(Filename As Object)
            Dim xml As New XmlDocument
            Dim book = xml.CreateElement("Workbook")
            xml.AppendChild(book)
            For Each sheet In Sheets.List
                book.AppendChild(sheet.ToXml(xml))
            Next
            xml.Save(CStr(Filename).Replace("\", "/"))
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly book As Workbook
        Friend ReadOnly List As New List(Of Worksheet)
        Private made As Integer

        Friend Sub New(book As Workbook)
            Me.book = book
        End Sub

        ''' <summary>1-based.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                ' Only a numeric index works here; Excel also takes a sheet name, which CInt
                ' cannot convert.
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add(Optional After As Object = Nothing) As Object
            made += 1
            Dim sheet As New Worksheet(book, "Sheet" & made)
            ' Without After, the new sheet goes last here. Excel puts it before the active sheet
            ' and makes the new sheet the active one.
            List.Insert(If(After Is Nothing, List.Count, List.IndexOf(DirectCast(After, Worksheet)) + 1), sheet)
            Return sheet
        End Function
    End Class

    Friend Class CellData
        Public Value As Object
        Public Formula As String
        Public NumberFormat As String
        Public Color As Object
    End Class

    Public Class Worksheet
        Friend Const MaxRow As Integer = 1048576
        Friend Const MaxColumn As Integer = 16384
        Friend ReadOnly Book As Workbook
        Friend ReadOnly Data As New SortedDictionary(Of Long, CellData)
        Friend ReadOnly Merged As New List(Of String)
        Public Property Name As String
        Public ReadOnly Property Shapes As New Shapes

        Friend Sub New(book As Workbook, name As String)
            Me.Book = book
            Me.Name = name
        End Sub

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxColumn)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxColumn, "rows")
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxColumn, "columns")
            End Get
        End Property

        ''' <summary>The rectangle that spans both cells.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim a = DirectCast(Cell1, Range)
                Dim b = If(Cell2 Is Nothing, a, DirectCast(Cell2, Range))
                Return New Range(Me, Math.Min(a.Row, b.Row), Math.Min(a.Column, b.Column), Math.Max(a.LastRow, b.LastRow), Math.Max(a.LastColumn, b.LastColumn))
            End Get
        End Property

        ''' <summary>
        ''' Does nothing here; in Excel it makes this the active sheet.
        ''' </summary>
        Public Sub Activate()
        End Sub

        Friend Function Cell(row As Integer, column As Integer, create As Boolean) As CellData
            Dim key = CLng(row) * (MaxColumn + 1) + column
            Dim found As CellData = Nothing
            If Not Data.TryGetValue(key, found) AndAlso create Then
                found = New CellData
                Data(key) = found
            End If
            Return found
        End Function

        Friend Function ToXml(xml As XmlDocument) As XmlElement
            Dim e = xml.CreateElement("Sheet")
            e.SetAttribute("name", Name)
            For Each pair In Data
                Dim row = CInt(pair.Key \ (MaxColumn + 1))
                Dim col = CInt(pair.Key Mod (MaxColumn + 1))
                Dim c = xml.CreateElement("Cell")
                c.SetAttribute("address", Excel.Range.ColumnName(col) & row)
                If pair.Value.Formula IsNot Nothing Then c.SetAttribute("formula", pair.Value.Formula)
                If pair.Value.Value IsNot Nothing Then c.SetAttribute("value", Excel.Range.Text(pair.Value.Value))
                If pair.Value.NumberFormat IsNot Nothing Then c.SetAttribute("format", pair.Value.NumberFormat)
                If pair.Value.Color IsNot Nothing Then c.SetAttribute("color", Excel.Range.Text(pair.Value.Color))
                e.AppendChild(c)
            Next
            For Each m In Merged
                Dim c = xml.CreateElement("Merge")
                c.SetAttribute("range", m)
                e.AppendChild(c)
            Next
            For Each s In Shapes.List
                Dim c = xml.CreateElement("Chart")
                c.SetAttribute("title", s.Chart.ChartTitle.Text)
                c.SetAttribute("source", s.Chart.Source.Address)
                Dim axis = s.Chart.CategoryAxis
                If axis.CategoryNames IsNot Nothing Then c.SetAttribute("categories", DirectCast(axis.CategoryNames, Range).Address)
                e.AppendChild(c)
            Next
            Return e
        End Function
    End Class

    Public Class Range
        Private ReadOnly sheet As Worksheet
        Private ReadOnly kind As String
        Friend ReadOnly LastRow, LastColumn As Integer
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Public Property Orientation As Object

        Friend Sub New(sheet As Worksheet, row As Integer, column As Integer, lastRow As Integer, lastColumn As Integer, Optional kind As String = "")
            Me.sheet = sheet
            _Row = row
            _Column = column
            Me.LastRow = lastRow
            Me.LastColumn = lastColumn
            Me.kind = kind
        End Sub

        ''' <summary>The cell at (row, column) of the range; with one index, a row of Rows, a
        ''' column of Columns.</summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Dim r = Row + CInt(RowIndex) - 1
                If ColumnIndex IsNot Nothing Then Return New Range(sheet, r, Column + CInt(ColumnIndex) - 1, r, Column + CInt(ColumnIndex) - 1)
                If kind = "rows" Then Return New Range(sheet, r, Column, r, LastColumn)
                If kind = "columns" Then Return New Range(sheet, Row, Column + CInt(RowIndex) - 1, LastRow, Column + CInt(RowIndex) - 1)
                ' With one index on a plain range, this steps down the first column. Excel counts
                ' across the columns first and then wraps, so Cells(2) is B1 there but A2 here.
                Return New Range(sheet, r, Column, r, Column)
            End Get
            Set(value As Object)
                DirectCast(Item(RowIndex, ColumnIndex), Range).Value = value
            End Set
        End Property

        Public WriteOnly Property Value As Object
            Set(value As Object)
                ' Only the range's first cell is written, here and likewise in Formula,
                ' NumberFormat and Interior; Excel applies the setting to every cell of the range.
                ' Value also cannot be read back here, unlike in Excel.
                Dim c = sheet.Cell(Row, Column, True)
                c.Value = value
                c.Formula = Nothing
            End Set
        End Property

        Public WriteOnly Property Formula As Object
            Set(value As Object)
                Dim c = sheet.Cell(Row, Column, True)
                c.Formula = CStr(value)
                c.Value = Nothing
            End Set
        End Property

        Public WriteOnly Property NumberFormat As Object
            Set(value As Object)
                sheet.Cell(Row, Column, True).NumberFormat = CStr(value)
            End Set
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(sheet.Cell(Row, Column, True))
            End Get
        End Property

        ''' <summary>In points, rows being 15 points high.</summary>
        Public ReadOnly Property Top As Double
            Get
                Return (Row - 1) * 15.0
            End Get
        End Property

        Public ReadOnly Property Address(Optional RowAbsolute As Object = True, Optional ColumnAbsolute As Object = True, Optional ReferenceStyle As Object = Nothing, Optional External As Object = False, Optional RelativeTo As Object = Nothing) As String
            Get
                ' Always absolute here, because RowAbsolute, ColumnAbsolute and ReferenceStyle are
                ' ignored. In Excel, RowAbsolute False gives for example $A1.
                Dim a = "$" & ColumnName(Column) & "$" & Row
                If LastRow <> Row OrElse LastColumn <> Column Then a &= ":$" & ColumnName(LastColumn) & "$" & LastRow
                If Not CBool(External) Then Return a
                Return "'[" & sheet.Book.Name & "]" & sheet.Name.Replace("'", "''") & "'!" & a
            End Get
        End Property

        Public Sub Merge()
            sheet.Merged.Add(Address.Replace("$", ""))
        End Sub

        ''' <summary>Column widths are not kept, so there is nothing to fit.</summary>
        Public Sub AutoFit()
        End Sub

        ''' <summary>The first cell, row by row, whose value contains the text (xlWhole: is the
        ''' text), case ignored.</summary>
        Public Function Find(What As Object, Optional LookAt As XlLookAt = XlLookAt.xlPart) As Range
            ' Excel starts after the range's first cell and checks that cell last. When LookAt and
            ' the other search options are omitted, it reuses those of the previous search. Here
            ' the first filled cell in row order comes first, LookAt defaults to xlPart, and case
            ' is always ignored.
            Dim text = CStr(What)
            For Each pair In sheet.Data
                Dim r = CInt(pair.Key \ (Worksheet.MaxColumn + 1))
                Dim c = CInt(pair.Key Mod (Worksheet.MaxColumn + 1))
                If r >= Row AndAlso r <= LastRow AndAlso c >= Column AndAlso c <= LastColumn AndAlso pair.Value.Value IsNot Nothing AndAlso
                   If(LookAt = XlLookAt.xlWhole, String.Equals(Range.Text(pair.Value.Value), text, StringComparison.OrdinalIgnoreCase), Range.Text(pair.Value.Value).IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0) Then
                    Return New Range(sheet, r, c, r, c)
                End If
            Next
            Return Nothing
        End Function

        Friend Shared Function ColumnName(column As Integer) As String
            Dim name = ""
            While column > 0
                name = ChrW(AscW("A"c) + (column - 1) Mod 26) & name
                column = (column - 1) \ 26
            End While
            Return name
        End Function

        Friend Shared Function Text(value As Object) As String
            If TypeOf value Is Date Then Return DirectCast(value, Date).ToString("yyyy-MM-dd")
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class Interior
        Private ReadOnly cell As CellData

        Friend Sub New(cell As CellData)
            Me.cell = cell
        End Sub

        Public WriteOnly Property Color As Object
            Set(value As Object)
                cell.Color = value
            End Set
        End Property
    End Class

    Public Class Shapes
        Friend ReadOnly List As New List(Of Shape)

        Public Function AddChart2(Optional Style As Object = Nothing, Optional XlChartType As Object = Nothing, Optional Left As Object = Nothing, Optional Top As Object = Nothing, Optional Width As Object = Nothing, Optional Height As Object = Nothing, Optional NewLayout As Object = Nothing) As Shape
            ' Style, chart type, position and size are ignored here, so the shape keeps Left 0,
            ' Top 0 and 360 by 216 points and ChartType stays unset. Excel places and sizes the
            ' chart from these arguments.
            Dim s As New Shape
            List.Add(s)
            Return s
        End Function
    End Class

    Public Class Shape
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double = 360
        Public Property Height As Double = 216
        Public ReadOnly Property Chart As New Chart
    End Class

    Public Class Chart
        Friend Source As Range
        Friend ReadOnly CategoryAxis As New Axis
        Private ReadOnly valueAxis As New Axis
        Public Property ChartType As XlChartType
        Public ReadOnly Property ChartTitle As New ChartTitle

        Public Sub SetSourceData(Source As Range, Optional PlotBy As Object = Nothing)
            Me.Source = Source
        End Sub

        Public Function Axes(Optional Type As Object = Nothing, Optional AxisGroup As Object = Nothing) As Object
            Return If(CInt(Type) = XlAxisType.xlCategory, CategoryAxis, valueAxis)
        End Function
    End Class

    Public Class ChartTitle
        Public Property Text As String
    End Class

    Public Class Axis
        Public Property CategoryNames As Object
        Public Property MaximumScale As Double
    End Class

End Namespace
