' Stand-in for DevExpress.Spreadsheet (not served by any registry): a workbook of worksheets of cells,
' saved and loaded as OpenXml through ClosedXML, exported to PDF through PdfPig and to an HTML table.
Imports System.IO
Imports ClosedXML.Excel
Imports DevExpress.Office
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Writer

Namespace DevExpress.Office
    Public Enum UnderlineType
        None
        [Single]
    End Enum
End Namespace

Namespace DevExpress.Spreadsheet

    Public Enum DocumentFormat
        OpenXml
    End Enum

    Public Enum SpreadsheetFontStyle
        Regular
        Bold
    End Enum

    Public Enum SpreadsheetHorizontalAlignment
        General
        Center
    End Enum

    Public Enum PageOrientation
        Portrait
        Landscape
    End Enum

    <Flags> Public Enum ReferenceElement
        RowAbsolute = 1
        ColumnAbsolute = 2
    End Enum

    Public Class SpreadsheetFont
        Public Property FontStyle As SpreadsheetFontStyle
        Public Property UnderlineType As UnderlineType
    End Class

    Public Class Alignment
        Public Property Horizontal As SpreadsheetHorizontalAlignment
    End Class

    Public Class WorksheetView
        Private ReadOnly workbook As IWorkbook
        Private zoomFactor As Integer = 100
        Public Sub New(workbook As IWorkbook)
            Me.workbook = workbook
        End Sub
        Public Property Zoom As Integer
            Get
                Return zoomFactor
            End Get
            Set(value As Integer)
                zoomFactor = value : workbook.OnChanged()
            End Set
        End Property
        Public Property Orientation As PageOrientation
    End Class

    ''' <summary>Rows and columns are 0-based; the R1C1 reference is 1-based and absolute.</summary>
    Public Class Range
        Public ReadOnly TopRowIndex, LeftColumnIndex, BottomRowIndex, RightColumnIndex As Integer
        Public Property Value As Object = ""

        Public Sub New(top As Integer, left As Integer, bottom As Integer, right As Integer)
            TopRowIndex = top : LeftColumnIndex = left : BottomRowIndex = bottom : RightColumnIndex = right
        End Sub

        ''' <summary>
        ''' Both arguments are ignored, so the reference is always absolute, unlike DevExpress. A
        ''' single cell gives "R3C2" with no colon.
        ''' </summary>
        Public Function GetReferenceR1C1(elements As ReferenceElement, relativeTo As Cell) As String
            Dim first = String.Format("R{0}C{1}", TopRowIndex + 1, LeftColumnIndex + 1)
            If TopRowIndex = BottomRowIndex And LeftColumnIndex = RightColumnIndex Then Return first
            Return String.Format("{0}:R{1}C{2}", first, BottomRowIndex + 1, RightColumnIndex + 1)
        End Function
    End Class

    Public Class Cell
        Inherits Range
        Public ReadOnly Font As New SpreadsheetFont
        Public ReadOnly Alignment As New Alignment
        Public Sub New(row As Integer, column As Integer)
            MyBase.New(row, column, row, column)
        End Sub
    End Class

    Public Class Column
        Private ReadOnly sheet As Worksheet, index As Integer
        Public Sub New(sheet As Worksheet, index As Integer)
            Me.sheet = sheet : Me.index = index
        End Sub
        ''' <summary>Sets the width, in characters, to the longest text in the column.</summary>
        Public Sub AutoFit()
            ' The width is the longest text's length plus two characters, or 10, rather than a
            ' measure of the rendered content as in DevExpress.
            sheet.ColumnWidths(index) = sheet.UsedCells.Where(Function(c) c.LeftColumnIndex = index).
                Select(Function(c) Len(c.Value.ToString) + 2).DefaultIfEmpty(10).Max()
            sheet.Workbook.OnChanged()
        End Sub
    End Class

    Public Class Worksheet
        Public ReadOnly Workbook As IWorkbook
        Public ReadOnly Name As String
        Public ReadOnly ActiveView As WorksheetView
        Public ReadOnly ColumnWidths As New Dictionary(Of Integer, Double)
        ''' <summary>Gives the selected range, or Nothing; the control that shows the sheet sets it.</summary>
        Public SelectionSource As Func(Of Range)
        ''' <summary>Rows and columns that any cell was made in, for the grid.</summary>
        Public GridRows, GridColumns As Integer
        Private ReadOnly store As New Dictionary(Of Long, Cell)

        Public Sub New(workbook As IWorkbook, name As String)
            Me.Workbook = workbook : Me.Name = name : ActiveView = New WorksheetView(workbook)
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return Workbook.Worksheets.IndexOf(Me)
            End Get
        End Property

        ''' <summary>The cell, made empty on first use. Changed is raised, since the caller may set it.</summary>
        Public ReadOnly Property Cells(row As Integer, column As Integer) As Cell
            Get
                Dim key = CLng(row) << 20 Or column
                If Not store.ContainsKey(key) Then
                    store(key) = New Cell(row, column)
                    GridRows = Math.Max(GridRows, row + 1) : GridColumns = Math.Max(GridColumns, column + 1)
                End If
                ' Every read raises Changed, while in DevExpress merely reading a cell does not
                ' change the document.
                Workbook.OnChanged()
                Return store(key)
            End Get
        End Property

        ''' <summary>The cell if it was ever made, else Nothing; raises no Changed.</summary>
        Friend Function Peek(row As Integer, column As Integer) As Cell
            Dim c As Cell = Nothing
            store.TryGetValue(CLng(row) << 20 Or column, c)
            Return c
        End Function

        Public ReadOnly Property Columns(index As Integer) As Column
            Get
                Return New Column(Me, index)
            End Get
        End Property

        ''' <summary>The cells that hold a value.</summary>
        Public Function UsedCells() As IEnumerable(Of Cell)
            Return store.Values.Where(Function(c) c.Value.ToString <> "")
        End Function

        Public Function RowCount() As Integer
            Return UsedCells.Select(Function(c) c.TopRowIndex + 1).DefaultIfEmpty(0).Max()
        End Function

        Public Function ColumnCount() As Integer
            Return UsedCells.Select(Function(c) c.LeftColumnIndex + 1).DefaultIfEmpty(0).Max()
        End Function

        ''' <summary>
        ''' At most one range comes back, where DevExpress returns every selected area.
        ''' </summary>
        Public Function GetSelectedRanges() As IList(Of Range)
            Dim ranges As New List(Of Range)
            Dim selection = SelectionSource?.Invoke()
            If selection IsNot Nothing Then ranges.Add(selection)
            Return ranges
        End Function
    End Class

    Public Class IWorkbook
        Public ReadOnly Worksheets As New List(Of Worksheet)
        Public Event Changed As EventHandler

        Public Sub New()
            CreateNewDocument()
        End Sub

        Friend Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Public Sub CreateNewDocument()
            Worksheets.Clear()
            Worksheets.Add(New Worksheet(Me, "Sheet1"))
            OnChanged()
        End Sub

        ''' <summary>
        ''' The format is ignored, and zoom and orientation are not saved, so a reload resets them.
        ''' DevExpress keeps page setup in the file.
        ''' </summary>
        Public Sub SaveDocument(stream As Stream, format As DocumentFormat)
            Using book As New XLWorkbook
                For Each sheet In Worksheets
                    Dim target = book.AddWorksheet(sheet.Name)
                    For Each c In sheet.UsedCells
                        Dim xc = target.Cell(c.TopRowIndex + 1, c.LeftColumnIndex + 1)
                        If TypeOf c.Value Is Double Then xc.Value = CDbl(c.Value) Else xc.Value = c.Value.ToString
                        xc.Style.Font.Bold = c.Font.FontStyle = SpreadsheetFontStyle.Bold
                        If c.Font.UnderlineType = UnderlineType.Single Then xc.Style.Font.Underline = XLFontUnderlineValues.Single
                        If c.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center Then xc.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                    Next
                    For Each width In sheet.ColumnWidths
                        target.Column(width.Key + 1).Width = width.Value
                    Next
                Next
                book.SaveAs(stream)
            End Using
        End Sub

        Public Sub LoadDocument(stream As Stream, format As DocumentFormat)
            Using book As New XLWorkbook(stream)
                Worksheets.Clear()
                For Each source In book.Worksheets
                    Dim sheet As New Worksheet(Me, source.Name)
                    Worksheets.Add(sheet)
                    For Each xc In source.CellsUsed
                        Dim c = sheet.Cells(xc.Address.RowNumber - 1, xc.Address.ColumnNumber - 1)
                        ' Only numbers keep their type. Dates and Booleans become their formatted
                        ' text, which DevExpress would keep typed.
                        c.Value = If(xc.Value.IsNumber, CObj(xc.Value.GetNumber), xc.GetFormattedString)
                        If xc.Style.Font.Bold Then c.Font.FontStyle = SpreadsheetFontStyle.Bold
                        If xc.Style.Font.Underline <> XLFontUnderlineValues.None Then c.Font.UnderlineType = UnderlineType.Single
                        If xc.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center Then c.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center
                    Next
                    For Each col In source.ColumnsUsed
                        sheet.ColumnWidths(col.ColumnNumber - 1) = col.Width
                    Next
                Next
            End Using
            OnChanged()
        End Sub

        ''' <summary>The first worksheet as a table on A4 pages in its ActiveView's orientation.</summary>
        Public Sub ExportToPdf(stream As Stream)
            Dim sheet = Worksheets(0)
            Dim builder As New PdfDocumentBuilder
            Dim regular = builder.AddStandard14Font(Standard14Font.Helvetica)
            Dim bold = builder.AddStandard14Font(Standard14Font.HelveticaBold)
            Dim portrait = sheet.ActiveView.Orientation = PageOrientation.Portrait
            Dim lefts(sheet.ColumnCount) As Double
            For i = 1 To sheet.ColumnCount
                lefts(i) = lefts(i - 1) + 6 * If(sheet.ColumnWidths.ContainsKey(i - 1), sheet.ColumnWidths(i - 1), 10)
            Next
            Dim page As PdfPageBuilder = Nothing, y As Double, byRow = sheet.UsedCells.ToLookup(Function(c) c.TopRowIndex)
            For row = 0 To sheet.RowCount - 1
                If page Is Nothing OrElse y < 40 Then
                    page = builder.AddPage(PageSize.A4, portrait)
                    y = page.PageSize.Height - 40
                End If
                ' Only text and bold are drawn, in fixed 14-point rows without wrapping, grid,
                ' underline or centering, unlike the formatted DevExpress export.
                For Each c In byRow(row)
                    page.AddText(c.Value.ToString, 10, New PdfPoint(40 + lefts(c.LeftColumnIndex), y),
                                 If(c.Font.FontStyle = SpreadsheetFontStyle.Bold, bold, regular))
                Next
                y -= 14
            Next
            If page Is Nothing Then builder.AddPage(PageSize.A4, portrait)
            Dim bytes = builder.Build()
            stream.Write(bytes, 0, bytes.Length)
        End Sub

        Public Sub ExportToHtml(stream As Stream, sheetIndex As Integer)
            Dim sheet = Worksheets(sheetIndex)
            Dim writer As New StreamWriter(stream)
            writer.WriteLine("<html><body><table border=""1"">")
            For row = 0 To sheet.RowCount - 1
                writer.Write("<tr>")
                For column = 0 To sheet.ColumnCount - 1
                    ' Reading through Cells makes each blank cell and raises Changed for it. Only
                    ' bold reaches the HTML, unlike DevExpress's formatted export.
                    Dim c = sheet.Cells(row, column)
                    Dim text = Net.WebUtility.HtmlEncode(c.Value.ToString)
                    If c.Font.FontStyle = SpreadsheetFontStyle.Bold Then text = "<b>" & text & "</b>"
                    writer.Write("<td>" & text & "</td>")
                Next
                writer.WriteLine("</tr>")
            Next
            writer.WriteLine("</table></body></html>")
            writer.Flush()
        End Sub
    End Class

End Namespace
