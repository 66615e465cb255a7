' Builds a spreadsheet report from a SQL select run against a SQL Server connection, and lets the
' user save, reload, page-set up and export it. The report wizard supplies the SQL and the
' connection string. These are kept in RptSQL and RptConn and passed to ShowReport, which fills
' the first worksheet of SS1 with a header row parsed from the select list by GetFields and one
' row per record from the reader. A setup file stores the connection, SQL and title joined by "|",
' and OpenSetup reads it back through BreakupFileString before reopening the wizard. Saving,
' opening and PDF export share SaveDialog and OpenDialog, setting their filters on each use, while
' sbFileName.Caption holds the path of the last opened workbook for SaveFile and ExportPDF.
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports System
Imports System.Data.SqlClient
Imports DevExpress.Spreadsheet
Imports System.IO
Imports System.Text
Imports DevExpress.Utils.Menu
Imports DevExpress.Office

Partial Public Class ExcelReports
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Declared WithEvents so that Handles clauses can bind to their ItemClick events.
    ''' </summary>
    Friend WithEvents rbExportExcel As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents rbExportHTML As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents rbExportPDF As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents rbZoomIn As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents rbZoomOut As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents rgZoom As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents rbCreateChart As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents rgChart As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents rmHelp As DevExpress.XtraBars.BarSubItem
    Friend WithEvents rbHelp As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents rbBrowseHelp As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' The wizard's Tag carries the built SQL and its connection box the connection string. Both
    ''' are kept in RptSQL and RptConn so that Save Setup can write them later. The wizard is
    ''' disposed whether or not OK was pressed.
    ''' </summary>
    Private Sub rbNewReport_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbNewReport.ItemClick

        If frmRptWizard.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.Cursor = Cursors.WaitCursor
            RptSQL = frmRptWizard.Tag
            RptConn = frmRptWizard.txtConnection.Text
            ShowReport(RptSQL, RptConn) 'execute the sql code above against the desired db
            Me.Cursor = Cursors.Default
        End If
        frmRptWizard.Dispose()

    End Sub

    ''' <summary>
    ''' Fills FNames from index 1 with the comma-separated select list. The loop stops at 99, and
    ''' one last field can be added after it, so the caller's array must allow index 100. For
    ''' "SELECT a.Name, b.City FROM t" this gives FNames(1) = "a.Name", FNames(2) = "b.City" and
    ''' FCount = 2.
    ''' </summary>
    Private Sub GetFields(ByVal strSQL As String, ByVal FNames() As String, ByRef FCount As Integer)
        ' Mid is 1-based, so starting at 7 skips the six letters of a leading SELECT, and "SELECT
        ' a, b FROM t" leaves " a, b FROM t".
        Dim strSelect As String = Mid(strSQL, 7, Len(strSQL))
        Dim intPos As Short = InStr(1, strSelect, "FROM", CompareMethod.Text)
        ' The first "FROM", in any letter case, and all after it are dropped, leaving the column list.
        strSelect = Mid(strSelect, 1, intPos - 1)

        FCount = 0
        Do While InStr(strSelect, ",") > 0 And FCount < 99
            intPos = InStr(strSelect, ",")
            If intPos > 0 Then
                FCount = FCount + 1
                ' Each entry is trimmed, so no spaces around a name stay in it.
                FNames(FCount) = Trim(Mid(strSelect, 1, intPos - 1))
                strSelect = Trim(Mid(strSelect, intPos + 1, Len(strSelect)))
            End If
        Loop
        ' The text after the last comma, or the whole list when there is no comma, becomes the
        ' final field. An empty list leaves FCount at 0.
        If Len(strSelect) > 0 Then
            FCount = FCount + 1
            FNames(FCount) = Trim(strSelect)
        End If

    End Sub

    ''' <summary>
    ''' The spreadsheet is replaced with a new document before connecting, so a failed open or query
    ''' leaves an empty sheet rather than the previous report. Row 0 holds headers taken from the
    ''' SQL text, and data starts at row 1 in column A.
    ''' </summary>
    Private Sub ShowReport(strSQL As String, strConn As String)
        ' A bound of 100 gives indexes 0 to 100, the range that GetFields may fill from index 1.
        Dim CoReportFields(100) As String
        Dim FCount As Integer = 0

        SS1.Document.CreateNewDocument()
        Dim wb As IWorkbook = SS1.Document
        Dim ws As Worksheet = wb.Worksheets(0)

        Dim conn As New SqlConnection(strConn)
        Dim cmd As New SqlCommand

        Try
            conn.Open()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Show Report", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        Dim rdr As SqlDataReader
        Try
            cmd.Connection = conn
            cmd.CommandText = strSQL
            rdr = cmd.ExecuteReader
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Show Report (Open Reader)", MessageBoxButtons.OK, MessageBoxIcon.Error)
            conn.Close()
            Return
        End Try

        GetFields(strSQL, CoReportFields, FCount)

        Dim intRow As Integer = 0, intCol As Integer = -1
        Dim intPos As Integer = 0
        Dim FldName As String = ""
        For intCol = 1 To FCount
            ' Only the text after the first "." is used, so "a.Name" becomes "Name" for the header.
            If InStr(CoReportFields(intCol), ".") > 0 Then
                intPos = InStr(CoReportFields(intCol), ".")
                FldName = Mid(CoReportFields(intCol), intPos + 1, Len(CoReportFields(intCol)))
            Else
                FldName = CoReportFields(intCol)
            End If
            ' A blank entry leaves its header cell empty but still takes a column, so the later
            ' headers keep their positions.
            If Trim(FldName) <> "" Then
                ws.Cells(0, intCol - 1).Value = Trim(FldName)
                Dim c As Cell = ws.Cells(0, intCol - 1)
                c.Font.FontStyle = SpreadsheetFontStyle.Bold
                c.Font.UnderlineType = UnderlineType.Single
                c.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Center
            End If
        Next

        If rdr.HasRows Then
            Do While rdr.Read
                intRow = intRow + 1
                ' Values are read by position, as an entry such as "Name AS N" or "*" names no column.
                For intCol = 1 To rdr.FieldCount
                    If Not IsDBNull(rdr(intCol - 1)) Then
                        ' IsDate is also true for text that parses as a date, so such strings are
                        ' rewritten in short-date form too. DBNull values, caught above, leave the
                        ' cell empty.
                        If IsDate(rdr(intCol - 1)) Then
                            ws.Cells(intRow, intCol - 1).Value = FormatDateTime(rdr(intCol - 1), DateFormat.ShortDate)
                        Else
                            ws.Cells(intRow, intCol - 1).Value = rdr(intCol - 1).ToString
                        End If
                    End If
                Next
            Loop
        End If

        ' Only the FCount header columns are fitted. A "*" select list gives FCount 1, so only
        ' column A is fitted even when the reader returns more columns.
        For intCol = 1 To FCount
            ws.Columns(intCol - 1).AutoFit()
        Next

        ' The reader reads through the connection, so it is closed first.
        rdr.Close()
        conn.Close()

    End Sub

    Private Sub rbSaveSetup_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbSaveSetup.ItemClick

        ' Both the connection and the SQL must be non-blank, while the title may be empty.
        If Trim(RptConn) <> "" And Trim(RptSQL) <> "" Then
            ' The format is connection|SQL|title, and BreakupFileString splits a loaded setup at
            ' the first two "|" characters.
            Dim strSetup As String = Trim(RptConn) & "|" & Trim(RptSQL) & "|" & RptTitle
            With SaveDialog
                .AddExtension = True
                .FileName = "Report"
                .Filter = "Report Setup|*.rps"
                .Title = "Save Setup"
            End With
            If SaveDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim SaveFile As String = SaveDialog.FileName
                Try
                    ' Deleting first and then creating gives a file that holds only the new text.
                    If File.Exists(SaveFile) Then File.Delete(SaveFile)
                    Dim fs As FileStream = File.Create(SaveFile)
                    ' Add text to the file.
                    Dim info As Byte() = New UTF8Encoding(True).GetBytes(strSetup)
                    fs.Write(info, 0, info.Length)
                    fs.Close()
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Save Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End Try
            End If
        Else
            MessageBox.Show("Cannot save the report setup because it is not setup correctly.", "Save Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Sub

    Private Sub rbLoadSetup_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbLoadSetup.ItemClick
        OpenSetup()
    End Sub

    Public Sub OpenSetup()

        With OpenDialog
            .FileName = "*.rps"
            .Filter = "Report Setup|*.rps"
            .Title = "Open Setup"
        End With
        If OpenDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.Cursor = Cursors.WaitCursor
            Try
                Dim fs As FileStream = File.Open(OpenDialog.FileName, FileMode.Open, FileAccess.Read)
                ' VB array bounds are upper indexes, so this buffer holds the whole file.
                Dim buffer As Byte() = New Byte(CInt(fs.Length) - 1) {}
                Dim stringData As String = ""
                Dim fileEncoder As New UTF8Encoding(True)
                ' The loop ends once Read returns 0. An empty file gives a zero-length buffer and
                ' an empty string.
                Do While fs.Read(buffer, 0, buffer.Length) > 0
                    stringData = stringData & fileEncoder.GetString(buffer)
                Loop
                fs.Close()
                ' This sets RptConn, RptSQL and RptTitle, and the wizard is then preloaded with
                ' the SQL and connection.
                BreakupFileString(stringData)
                frmRptWizard.LoadSql(RptSQL, RptConn)
                If frmRptWizard.ShowDialog = Windows.Forms.DialogResult.OK Then
                    RptSQL = frmRptWizard.Tag
                    RptConn = frmRptWizard.txtConnection.Text
                    ShowReport(RptSQL, RptConn)
                End If
                frmRptWizard.Dispose()
            Catch ex As Exception
                Me.Cursor = Cursors.Default
                MessageBox.Show(ex.Message, "Open Setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
        End If
        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' The connection and SQL are taken only when a "|" follows them, else they keep their earlier
    ''' value. The title is the rest, up to any further "|".
    ''' </summary>
    Private Sub BreakupFileString(ByVal SavedFile As String)
        ' For "Server=x|SELECT a FROM t|Sales" this gives RptConn "Server=x", RptSQL "SELECT a
        ' FROM t" and RptTitle "Sales". For "c|s" only RptConn is set, RptSQL keeps its value and
        ' the title becomes "s".
        Dim intPos As Integer = InStr(SavedFile, "|")
        If intPos > 0 Then
            RptConn = Mid(SavedFile, 1, intPos - 1)
            SavedFile = Mid(SavedFile, intPos + 1, Len(SavedFile))
        End If
        intPos = InStr(SavedFile, "|")
        If intPos > 0 Then
            RptSQL = Mid(SavedFile, 1, intPos - 1)
            SavedFile = Mid(SavedFile, intPos + 1, Len(SavedFile))
        End If
        ' The appended "|" makes intPos always positive, so the title is always set, to "" when
        ' nothing is left.
        intPos = InStr(SavedFile & "|", "|")
        If intPos > 0 Then
            RptTitle = Mid(SavedFile, 1, intPos - 1)
            SavedFile = Mid(SavedFile, intPos + 1, Len(SavedFile))
        End If
    End Sub

    Private Sub rbSaveReport_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbSaveReport.ItemClick
        SaveFileAS()
    End Sub

    Private Sub rbPageSetup_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbPageSetup.ItemClick
        PrintSetup()
    End Sub

    Public Sub PrintSetup()
        ' The print dialog is handed the SS1 control itself, so its settings act on the shown
        ' workbook. The dialog is disposed after it closes.
        frmPrintSetup.LoadandConnect(SS1)
        frmPrintSetup.ShowDialog()
        frmPrintSetup.Dispose()
    End Sub

    ''' <summary>
    ''' FileType is a 1-based FilterIndex. The default 1 picks the rxml entry, and 4 picks the Web
    ''' Page entry that SaveTheFile checks for.
    ''' </summary>
    Private Sub SaveFileAS(Optional FileType As Short = 1)
        With SaveDialog
            .AddExtension = True
            .Filter = "Native Format (rxml)|*.rxml|XML (xml)|*.xml|Excel (xls)|*.xls|Web Page (html)|*.html"
            .FilterIndex = FileType
        End With
        If SaveDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            SaveTheFile(SaveDialog.FileName)
        End If
    End Sub

    ''' <summary>
    ''' The Web Page filter writes the first worksheet as HTML. Any other choice writes OpenXml.
    ''' FileMode.Create replaces an existing file.
    ''' </summary>
    Private Sub SaveTheFile(ByVal SaveFileName As String)
        Dim wb As IWorkbook = SS1.Document
        Using stream As New FileStream(SaveFileName, FileMode.Create, FileAccess.ReadWrite)
            ' Index 4 is tied to the filter order set in SaveFileAS.
            If SaveDialog.FilterIndex = 4 Then wb.ExportToHtml(stream, 0) Else wb.SaveDocument(stream, DocumentFormat.OpenXml)
        End Using
    End Sub

    Private Sub SaveFile()
        ' The caption holds the path set by OpenFile, and when no file exists there the user is
        ' asked for a name. The format follows SaveDialog.FilterIndex as last left, not the path's
        ' extension.
        Dim SavedFileName As String = sbFileName.Caption
        If Not System.IO.File.Exists(SavedFileName) Then
            SaveFileAS()
        Else
            SaveTheFile(SavedFileName)
        End If
    End Sub

    Private Sub FileOpen()
        Try
            With OpenDialog
                .FileName = ""
                .Filter = "All Files|*.*|DALTATO Reports|*.rxml|Excel File|*.xls|Extensive Markup|*.xml|Older Format|*.ss"
                ' Index 2 preselects the rxml entry.
                .FilterIndex = 2
            End With
            If OpenDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                If OpenDialog.FileName <> "" Then OpenFile(OpenDialog.FileName)
            End If
        Catch ex As Exception
            MessageBox.Show(Err.Description, "Error Opening File", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub OpenFile(ByVal FileName As String)

        If Trim(FileName) = "" Then
            MessageBox.Show("No file was selected to open.", "Open Document", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not IO.File.Exists(FileName) Then
            MessageBox.Show(String.Format("File does not exist: {0}", FileName), "Open File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim wb As IWorkbook = SS1.Document

        Try
            Cursor = Cursors.WaitCursor
            ' Each test is a substring search anywhere in the full path, and every accepted kind
            ' is read as OpenXml. Other names, such as *.xls, reach the throw, whose message the
            ' catch below shows.
            If InStr(FileName, "xlsx") Then
                Using stream As New FileStream(FileName, FileMode.Open)
                    wb.LoadDocument(stream, DocumentFormat.OpenXml)
                End Using
            Else
                If InStr(FileName, ".rxml") Then
                    Using stream As New FileStream(FileName, FileMode.Open)
                        wb.LoadDocument(stream, DocumentFormat.OpenXml)
                    End Using
                Else
                    If InStr(FileName, ".xml") Then
                        Using stream As New FileStream(FileName, FileMode.Open)
                            wb.LoadDocument(stream, DocumentFormat.OpenXml)
                        End Using
                    Else
                        Throw New NotSupportedException("This file format cannot be opened: " & FileName)
                    End If
                End If
            End If
            ' The path is stored only after a successful load, and SaveFile and ExportPDF read it
            ' from here.
            sbFileName.Caption = FileName
            Cursor = Cursors.Default
        Catch ex As Exception
            Cursor = Cursors.Default
            MessageBox.Show(Err.Description, "Error Opening File", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub rbOpenReport_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles rbOpenReport.ItemClick
        FileOpen()
    End Sub

    Public Sub ExportPDF()

        Dim docName As String = ""
        If Trim(sbFileName.Caption) <> "" Then
            docName = sbFileName.Caption
            ' The upper-case search finds the extension in any letter case, so "C:\r\Sales.RXML"
            ' becomes "C:\r\Sales.pdf". Other names are offered as they are.
            Dim intpos As Short = InStr(UCase(docName), ".RXML")
            If intpos > 0 Then
                docName = Mid(docName, 1, intpos - 1) & ".pdf"
            End If
        End If
        With SaveDialog
            .CheckFileExists = False
            .FileName = docName
            .AddExtension = True
            .Filter = "Adobe Portable Document Format (pdf)|*.pdf"
            .FilterIndex = 1
        End With

        If SaveDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            Try
                Dim wb As IWorkbook = SS1.Document
                Using stream As New FileStream(SaveDialog.FileName, FileMode.Create)
                    wb.ExportToPdf(stream)
                End Using
                Try
                    ' Process.Start opens the PDF with its associated program. A failure here is
                    ' reported on its own, after the export has already been written.
                    System.Diagnostics.Process.Start(SaveDialog.FileName)
                Catch ex As Exception
                    MessageBox.Show(ex.Message & vbCrLf & vbCrLf & SaveDialog.FileName, "Launch Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Export PDF", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        End If

    End Sub

End Class
