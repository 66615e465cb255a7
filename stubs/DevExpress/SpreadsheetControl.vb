' Stand-in for DevExpress.XtraSpreadsheet (not served by any registry): a DataGridView that shows the
' first worksheet of its Document, and the ribbon button that runs its Save As.
Imports System.IO
Imports DevExpress.Spreadsheet

Namespace DevExpress.XtraSpreadsheet

    Public Class SpreadsheetControl
        Inherits DataGridView
        Public WithEvents Document As New IWorkbook
        Private shownZoom As Integer = 100

        Public Sub New()
            VirtualMode = True
            ' Cells cannot be edited in this stub, while the DevExpress control lets the user edit
            ' cells.
            Me.ReadOnly = True
            AllowUserToAddRows = False
            Sync()
        End Sub

        Private ReadOnly Property Sheet As Worksheet
            Get
                ' Only the first worksheet is ever shown here, while the DevExpress control shows
                ' the active sheet and offers tabs for the others.
                Return Document.Worksheets(0)
            End Get
        End Property

        Private Sub Sync() Handles Document.Changed
            Sheet.SelectionSource = AddressOf SelectedRange
            If Sheet.ActiveView.Zoom <> shownZoom Then
                shownZoom = Sheet.ActiveView.Zoom
                DefaultCellStyle.Font = New Font(Font.FontFamily, 8.25F * shownZoom / 100)
                RowTemplate.Height = CInt(22 * shownZoom / 100)
                RowCount = 0 ' the rows are made again at the new height
            End If
            ColumnCount = Math.Max(Sheet.GridColumns, 10)
            RowCount = Math.Max(Sheet.GridRows, 30)
            For Each pair In Sheet.ColumnWidths
                Columns(pair.Key).Width = CInt(pair.Value * 7 * shownZoom / 100)
            Next
            Invalidate()
        End Sub

        Protected Overrides Sub OnCellValueNeeded(e As DataGridViewCellValueEventArgs)
            Dim c = Sheet.Peek(e.RowIndex, e.ColumnIndex)
            If c IsNot Nothing Then e.Value = c.Value
        End Sub

        Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
            Dim c = Sheet.Peek(e.RowIndex, e.ColumnIndex)
            If c Is Nothing Then Return
            Dim style = If(c.Font.FontStyle = SpreadsheetFontStyle.Bold, FontStyle.Bold, FontStyle.Regular) Or
                        If(c.Font.UnderlineType = Office.UnderlineType.Single, FontStyle.Underline, FontStyle.Regular)
            If style <> FontStyle.Regular Then e.CellStyle.Font = New Font(e.CellStyle.Font, style)
            If c.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center Then e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        End Sub

        ''' <summary>The selected cells, as one range from the top left to the bottom right.</summary>
        Private Function SelectedRange() As Range
            Dim cells = SelectedCells.Cast(Of DataGridViewCell)()
            Return If(cells.Any, New Range(cells.Min(Function(c) c.RowIndex), cells.Min(Function(c) c.ColumnIndex),
                                                      cells.Max(Function(c) c.RowIndex), cells.Max(Function(c) c.ColumnIndex)), Nothing)
        End Function

        Public Sub SaveDocumentAs()
            Using dialog As New SaveFileDialog With {.Filter = "Excel Workbook (*.xlsx)|*.xlsx", .AddExtension = True}
                If dialog.ShowDialog = DialogResult.OK Then
                    Using stream As New FileStream(dialog.FileName, FileMode.Create)
                        Document.SaveDocument(stream, Spreadsheet.DocumentFormat.OpenXml)
                    End Using
                End If
            End Using
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraSpreadsheet.UI

    ''' <summary>The ribbon's Save As command of a spreadsheet control.</summary>
    Public Class SpreadsheetCommandBarButtonItem
        Inherits XtraBars.BarButtonItem
        Public Property Control As SpreadsheetControl

        ''' <summary>
        ''' In this stub every click runs Save As, while the DevExpress item runs whichever
        ''' spreadsheet command it is set to.
        ''' </summary>
        Public Overrides Sub PerformClick()
            Control.SaveDocumentAs()
        End Sub
    End Class

End Namespace
