' Supplies the report spreadsheet's ribbon actions: export, zoom of the first worksheet, a bar
' chart built from the current selection, and opening help PDFs. Charting runs in two passes. The
' click handler validates the range that GetCellRange reads, then DoChart reads the same range
' again, builds bar series and shows them on frmChart. The zoom handlers share ZoomFac, so each
' click steps from the last value they set, not from the view's current zoom.
Imports System.IO
Imports DevExpress.XtraCharts
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraPrinting
Imports DevExpress.Spreadsheet

Partial Public Class ExcelReports
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents SS1 As DevExpress.XtraSpreadsheet.SpreadsheetControl
    Friend WithEvents OpenDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents rbSaveAs As DevExpress.XtraSpreadsheet.UI.SpreadsheetCommandBarButtonItem

    ''' <summary>
    ''' Zoom percentage kept between clicks; it starts at 100 and the handlers clamp it to 50–225.
    ''' </summary>
    Private ZoomFac As Integer = 100

#Region "  Export  "

    Public Sub ExportExcel()
        ' Excel export is handed to the Save As ribbon command rather than a dialog set up here.
        Me.rbSaveAs.PerformClick()
    End Sub

    Public Sub ExportHTML()
        With Me.SaveDialog
            .AddExtension = True
            .Filter = "HyperText Markup Language (*.html)|*.html"
            .FilterIndex = 1
        End With
        If Me.SaveDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim wb As IWorkbook = Me.SS1.Document
            Dim ws As Worksheet = wb.Worksheets(0)
            ' FileMode.Create replaces an existing file of the same name, and only the first
            ' worksheet is written, whichever sheet is active.
            Using ms As New IO.FileStream(Me.SaveDialog.FileName, FileMode.Create)
                wb.ExportToHtml(ms, ws.Index)
            End Using
        End If
    End Sub

    Private Sub rbExportExcel_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbExportExcel.ItemClick
        ExportExcel()
    End Sub

    Private Sub rbExportHTML_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbExportHTML.ItemClick
        ExportHTML()
    End Sub

    Private Sub rbExportPDF_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbExportPDF.ItemClick
        ExportPDF()
    End Sub

#End Region

#Region "  View  "
    Private Sub rbZoomIn_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbZoomIn.ItemClick
        Dim wb As IWorkbook = Me.SS1.Document
        ' Steps of 10 from 100 reach 220; the next click gives 230, which is clamped to 225.
        ZoomFac += 10
        If ZoomFac > 225 Then ZoomFac = 225
        wb.Worksheets(0).ActiveView.Zoom = ZoomFac
    End Sub

    Private Sub rbZoomOut_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbZoomOut.ItemClick
        Dim wb As IWorkbook = Me.SS1.Document
        ' Going down from 225 gives 215, 205 … 55; the next click gives 45, which is clamped to
        ' 50.
        ZoomFac -= 10
        If ZoomFac < 50 Then ZoomFac = 50
        wb.Worksheets(0).ActiveView.Zoom = ZoomFac
    End Sub
#End Region

#Region "  Create Chart  "
    Private Sub rbCreateChart_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbCreateChart.ItemClick
        Dim CellColumn2 As Integer
        Dim CellColumn1 As Integer
        Dim CellRow2 As Integer
        Dim CellRow1 As Integer
        GetCellRange(CellRow1, CellRow2, CellColumn1, CellColumn2)
        Dim i As Integer
        Dim j As Integer

        ' Equal start and end indices mean a single cell, which cannot form a chart.
        If CellRow1 = CellRow2 And CellColumn1 = CellColumn2 Then
            MessageBox.Show("No information selected to base chart on", "Create Chart", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If
        ' run through the range and verify at least one of the cells contains a value
        ' this is important because a chart requires numeric information
        Dim wb As IWorkbook = Me.SS1.Document
        Dim ws As Worksheet = wb.Worksheets(0)
        Dim bHasNumbers As Boolean = False
        Dim s As String

        For i = CellRow1 To CellRow2
            For j = CellColumn1 To CellColumn2
                s = ws.Cells(i, j).Value.ToString
                ' bHasNumbers turns True as soon as any cell in the range is numeric.
                If IsNumeric(s) Then bHasNumbers = True
            Next
        Next
        If Not bHasNumbers Then
            MessageBox.Show("No numeric information selected to base chart on", "Create Chart", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If

        ' Only the top row of the selection is checked here: its numeric or blank cells are
        ' counted.
        Dim NumberOfNonTextItems As Integer = 0
        ' next, we must verify that all but one of the cells in each column contains a number
        ' the one item that does not contain a number must contain "Text"
        For j = CellColumn1 To CellColumn2
            If IsNumeric(ws.Cells(CellRow1, j).Value.ToString) Then
                NumberOfNonTextItems += 1
            ElseIf Trim(ws.Cells(CellRow1, j).Value.ToString) = "" Then
                NumberOfNonTextItems += 1
            End If
        Next
        ' Aborts when every top-row cell is numeric or blank, because count−1 ≥ width−1 means
        ' count ≥ width. Example: columns 2..4 with top row "Region", 5, 6 give a count of 2, and
        ' 1 ≥ 2 is false, so charting proceeds. A top row of 4, 5, 6 gives 2 ≥ 2 and aborts.
        If NumberOfNonTextItems - 1 >= CellColumn2 - CellColumn1 Then
            MessageBox.Show("The information you selected will not correctly buid a chart. Action Aborted", "Create Chart", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If

        ' The cursor is reset only after DoChart returns, which is after the modal chart window
        ' has closed.
        Me.Cursor = Cursors.WaitCursor
        DoChart()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Reads each selected range as an absolute R1C1 reference and returns zero-based rows and
    ''' columns. With several ranges the last one wins, and with none the arguments keep the values
    ''' passed in.
    ''' </summary>
    Private Sub GetCellRange(ByRef cR1 As Long, ByRef cR2 As Long, ByRef cC1 As Long, ByRef cC2 As Long)
        Dim wb As IWorkbook = Me.SS1.Document
        Dim ws As Worksheet = wb.Worksheets(0)
        Dim SelectedRanges As IList(Of Range) = ws.GetSelectedRanges()
        For Each r As Range In SelectedRanges
            Dim Address As String = r.GetReferenceR1C1(ReferenceElement.RowAbsolute Or ReferenceElement.ColumnAbsolute, Nothing)
            Dim at1, at2 As Short
            ' Example "R2C3:R5C7": at1 = 3 and at2 = 5. Mid from position 2 takes "2C", and Val
            ' stops at the letter, giving row 2. Mid from position 4 takes "3:", giving column 3.
            at1 = InStr(Address, "C")
            at2 = InStr(Address, ":")
            cR1 = CLng(Val(Mid(Address, 2, at1 - 1)))
            If at2 > 0 Then
                cC1 = CLng(Val(Mid(Address, at1 + 1, at2 - at1)))
                ' The remainder, "R5C7", is parsed the same way, giving row 5 and column 7.
                Address = Mid(Address, at2 + 1, Len(Address))
                at1 = InStr(Address, "C")
                cR2 = CLng(Val(Mid(Address, 2, at1 - 1)))
                cC2 = CLng(Val(Mid(Address, at1 + 1, Len(Address))))
            Else
                cR2 = cR1
                cC2 = cC1
            End If
            ' R1C1 numbers start at 1 while Worksheet.Cells indexes from 0, so the example becomes
            ' rows 1..4 and columns 2..6.
            cR1 -= 1 : cR2 -= 1 : cC1 -= 1 : cC2 -= 1
        Next r
    End Sub

    ''' <summary>
    ''' The longer side of the range supplies the categories. Within each category, numeric cells
    ''' fill series 1, 2, … in order, and the last text cell names the category.
    ''' </summary>
    Private Sub DoChart()
        Dim wb As IWorkbook = Me.SS1.Document
        Dim ws As Worksheet = wb.Worksheets(0)
        Dim i As Integer, j As Integer, cntr As Integer, cc1 As Long, cc2 As Long, cr1 As Long, cr2 As Long
        GetCellRange(cr1, cr2, cc1, cc2)
        ' One series per column beyond the first, on the assumption that one column or row holds
        ' the text labels. Element 0 of both arrays is never used.
        Dim Points As Integer = cc2 - cc1
        Dim ChartSeries(Points) As Series
        Dim ChartValues(Points) As Double
        Dim ChartCategoryName As String = "New Title"
        For i = 1 To Points
            ' Str puts a leading space before positive numbers, so the series are named "Series
            ' 1", "Series 2" and so on.
            ChartSeries(i) = New Series("Series" & Str(i), ViewType.Bar)
        Next i
        Dim strX As String = ""
        cntr = 0
        Try
            ' Example: rows 0..9 and columns 0..2 give 9 > 2, so each row becomes a category with
            ' up to two numeric values.
            If cr2 - cr1 > cc2 - cc1 Then
                ' the Rows in the range are greater than the Columns
                For i = cr1 To cr2
                    cntr = 0
                    For j = cc1 To cc2
                        strX = ws.Cells(i, j).Value.ToString
                        If IsNumeric(strX) Then
                            cntr += 1
                            ' If a line holds more numeric cells than Points, the index runs past
                            ' the array and the Catch below shows the selection message.
                            ChartValues(cntr) = Val(strX)
                        Else
                            ' A row or column with no text keeps the previous name, or "New Title"
                            ' if no text has been seen yet.
                            ChartCategoryName = strX
                        End If
                    Next j
                    For j = 1 To cntr
                        ChartSeries(j).Points.Add(New SeriesPoint(ChartCategoryName, ChartValues(j)))
                    Next j
                Next i
            Else
                ' the Columns in the Range are greater than or equal to the Rows
                For j = cc1 To cc2
                    cntr = 0
                    For i = cr1 To cr2
                        strX = ws.Cells(i, j).Value.ToString
                        If IsNumeric(strX) Then
                            cntr += 1
                            ChartValues(cntr) = Val(strX)
                        Else
                            ChartCategoryName = strX
                        End If
                    Next i
                    For i = 1 To cntr
                        ChartSeries(i).Points.Add(New SeriesPoint(ChartCategoryName, ChartValues(i)))
                    Next i
                Next j
            End If
        Catch ex As Exception
            Dim s As String = "The cell range you selected created an error. Make a different selection and try again."
            MessageBox.Show(s, "Create Chart", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            ' Disposing the default form instance means the next use of frmChart gets a new form.
            frmChart.Dispose()
            Exit Sub
        End Try
        Try
            ' The appearance and palette are set again, and old series are cleared, before the new
            ' ones are added.
            With frmChart.Chart1
                .AppearanceName = "Nature Colors"
                .PaletteName = "Northern Lights"
                .PaletteBaseColorNumber = 5
                .Series.Clear()
                For j = 1 To Points
                    .Series.Add(ChartSeries(j))
                Next j
            End With
            ' ShowDialog blocks until the chart window closes; the form is disposed afterwards on
            ' both the success and the error path.
            frmChart.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Report Chart", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        frmChart.Dispose()
    End Sub
#End Region

#Region "  Help   "
    Private Sub rbHelp_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbHelp.ItemClick
        ' Opens the fixed reports guide from the HelpFiles folder under AppPath by way of
        ' LaunchApp.
        LaunchApp(AppPath() & "\HelpFiles\" & "Reports and Graphics.pdf")
    End Sub

    Private Sub rbBrowseHelp_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbBrowseHelp.ItemClick
        With Me.OpenDialog
            .CheckPathExists = True
            .InitialDirectory = AppPath() & "\HelpFiles\"
            .FileName = "*.pdf"
            .Filter = "All Files (*.*)|*.*|PDF (*.pdf)|*.pdf"
            ' FilterIndex counts from 1, so 2 preselects the PDF filter to match the "*.pdf" file
            ' name.
            .FilterIndex = 2
        End With
        If Me.OpenDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            LaunchApp(Me.OpenDialog.FileName)
        End If
    End Sub
#End Region

End Class
