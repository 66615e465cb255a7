Imports System.Reflection
Imports ClosedXML.Excel
Imports UglyToad.PdfPig
Imports Xunit

Public Class SpreadsheetJobs

    <Fact>
    Public Sub OpenReportShowsTheWorkbookAndItsPath()
        Dim path = TestUser.TempFile("sales.xlsx")
        Using book As New XLWorkbook
            ' ClosedXML counts from 1, so row 2, column 1 is row 1, column 0 of the sheet here.
            book.AddWorksheet("Sales").Cell(2, 1).Value = "Apples"
            book.SaveAs(path)
        End Using
        Dim ui As New TestUser
        ui.Click(ui.Control.rbOpenReport, {path})
        Assert.Equal("Apples", ui.Text(1, 0))
        ' The status bar must show the path of the opened workbook.
        Assert.Equal(path, ui.Control.sbFileName.Caption)

        Dim missing = TestUser.TempFile("missing.rxml")
        ' OpenFile is not public, so it is called through reflection, inside Run so that its
        ' message box is recorded.
        ui.Run(Sub() ui.Control.GetType().GetMethod("OpenFile", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ui.Control, {missing}))
        Assert.Equal({"Open File: File does not exist: " & missing}, ui.Messages)
        Dim old = TestUser.TempFile("old.xls")
        ' An empty file is no readable workbook; opening it must leave the caption on the earlier
        ' path.
        IO.File.WriteAllText(old, "")
        ui.Click(ui.Control.rbOpenReport, {old})
        Assert.Equal(path, ui.Control.sbFileName.Caption)
    End Sub

    <Fact>
    Public Sub SaveReportWritesTheSheetThatOpenReportReadsBack()
        ' A second TestUser reads the file back, so the check does not rest on what the first
        ' control still shows.
        Dim path = TestUser.TempFile("saved.rxml")
        Dim ui As New TestUser
        ui.Fill("Name|Amount", "Apples|12")
        ui.Click(ui.Control.rbSaveReport, {path})
        Dim reader As New TestUser
        reader.Click(reader.Control.rbOpenReport, {path})
        Assert.Equal({"Name", "Amount", "Apples", "12"}, {reader.Text(0, 0), reader.Text(0, 1), reader.Text(1, 0), reader.Text(1, 1)})
        ' Filter index 4 picks Web Page, and SaveTheFile then overwrites the same path with HTML.
        ui.Control.SaveDialog.FilterIndex = 4 ' Web Page
        ui.Control.GetType().GetMethod("SaveTheFile", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ui.Control, {path})
        Assert.Contains("<td>Apples</td>", IO.File.ReadAllText(path))
    End Sub

    <Fact>
    Public Sub ExportExcelWritesAnOpenXmlWorkbook()
        Dim path = TestUser.TempFile("export.xlsx")
        Dim ui As New TestUser
        ui.Fill("Apples")
        ui.Click(ui.Control.rbExportExcel, {path})
        Using book As New XLWorkbook(path)
            ' ClosedXML counts from 1, so Cell(1, 1) is the top-left cell that Fill wrote.
            Assert.Equal("Apples", book.Worksheet(1).Cell(1, 1).GetString())
        End Using
    End Sub

    <Fact>
    Public Sub ExportHtmlWritesTheSheetAsATable()
        Dim path = TestUser.TempFile("export.html")
        Dim ui As New TestUser
        ui.Fill("Name|Amount", "Apples & Pears|12")
        ui.Click(ui.Control.rbExportHTML, {path})
        ' Each sheet row must become one tr with a td per cell, and the ampersand must be escaped.
        Assert.Contains("<tr><td>Apples &amp; Pears</td><td>12</td></tr>", IO.File.ReadAllText(path))
    End Sub

    <Fact>
    Public Sub ExportPdfWritesTheCellsInThePageSetupOrientation()
        Dim portrait = TestUser.TempFile("portrait.pdf"), landscape = TestUser.TempFile("landscape.pdf")
        Dim ui As New TestUser
        ui.Fill("Name|Amount", "Apples|12")
        ' This first export comes before any page setup, so it must use the default portrait
        ' orientation.
        ui.Click(ui.Control.rbExportPDF, {portrait})
        ui.Click(ui.Control.rbPageSetup, onForm:=Sub(f)
                                                      CType(f, Reports.frmPrintSetup).optLandscape.Checked = True
                                                      CType(f, Reports.frmPrintSetup).btnOK.PerformClick()
                                                  End Sub)
        ui.Click(ui.Control.rbExportPDF, {landscape})
        Using document = PdfDocument.Open(portrait)
            Assert.Contains("Apples", document.GetPage(1).Text)
            ' A page taller than it is wide is portrait; the landscape file must have the
            ' opposite.
            Assert.True(document.GetPage(1).Height > document.GetPage(1).Width)
        End Using
        Using document = PdfDocument.Open(landscape)
            Assert.True(document.GetPage(1).Width > document.GetPage(1).Height)
        End Using
    End Sub

    <Fact>
    Public Sub ZoomInFromTheStartGives110AndZoomOutStopsAt50()
        Dim ui As New TestUser
        ui.Click(ui.Control.rbZoomIn)
        Assert.Equal(110, ui.Control.SS1.Document.Worksheets(0).ActiveView.Zoom)
        For i = 1 To 8
            ui.Click(ui.Control.rbZoomOut)
        Next
        Assert.Equal(50, ui.Control.SS1.Document.Worksheets(0).ActiveView.Zoom)
    End Sub

End Class
