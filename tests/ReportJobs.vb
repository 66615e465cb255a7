Imports System.Data.SqlClient
Imports Xunit

Public Class ReportJobs
    ''' <summary>
    ''' Being shared, the server starts once for every test in this class, and all of them use this
    ''' connection string and database.
    ''' </summary>
    Private Shared ReadOnly Connection As String = StartServer()

    ''' <summary>The SQL Server stand-in on a free loopback port, over a new SQLite file with a Sales table.</summary>
    Private Shared Function StartServer() As String
        ' Port 0 lets the system choose a free port; the probe is stopped so the server thread can
        ' bind the same port.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim db = TestUser.TempFile("sales.db")
        Dim server As New Threading.Thread(Sub() SqlServer.TdsServer.Serve(port, db)) With {.IsBackground = True}
        server.Start()
        ' The one-second pause gives the server thread time to start listening before the first
        ' connection is opened.
        Threading.Thread.Sleep(1000)
        Dim text = "Server=127.0.0.1," & port & ";User Id=sa;Password=stub;Pooling=false"
        Using conn As New SqlConnection(text)
            conn.Open()
            For Each statement In {"CREATE TABLE Sales (Name TEXT, Amount INTEGER, Sold TEXT)",
                             "INSERT INTO Sales VALUES ('Apples', 120, '2024-03-05'), ('Pears', NULL, NULL)"}
                Call New SqlCommand(statement, conn).ExecuteNonQuery()
            Next
        End Using
        Return text
    End Function

    ''' <summary>
    ''' The returned action answers the report wizard: it loads the query and shared connection,
    ''' then presses OK.
    ''' </summary>
    Private Shared Function Wizard(query As String) As Action(Of Form)
        Return Sub(f)
                   CType(f, Reports.frmRptWizard).LoadSql(query, Connection)
                   CType(f, Reports.frmRptWizard).btnOK.PerformClick()
               End Sub
    End Function

    <Fact>
    Public Sub NewReportFillsTheSheetWithHeadersAndRows()
        Dim ui As New TestUser
        ui.Click(ui.Control.rbNewReport, onForm:=Wizard("SELECT Name, Amount, Sold FROM Sales"))
        Assert.Equal({"Name", "Amount", "Sold"}, {ui.Text(0, 0), ui.Text(0, 1), ui.Text(0, 2)})
        ' Sold is stored as text, yet the sheet is expected to show it as a short date in the
        ' current culture.
        Assert.Equal({"Apples", "120", FormatDateTime(#3/5/2024#, DateFormat.ShortDate)}, {ui.Text(1, 0), ui.Text(1, 1), ui.Text(1, 2)})
        ' Null values must come out as empty strings, not as text such as "NULL".
        Assert.Equal({"Pears", "", ""}, {ui.Text(2, 0), ui.Text(2, 1), ui.Text(2, 2)})
        Dim header = ui.Control.SS1.Document.Worksheets(0).Cells(0, 0)
        Assert.Equal(DevExpress.Spreadsheet.SpreadsheetFontStyle.Bold, header.Font.FontStyle)

        ' Table-qualified names must still give plain headers, and the empty cell at row 1, column
        ' 2 shows the earlier third column was cleared.
        ui.Click(ui.Control.rbNewReport, onForm:=Wizard("SELECT Sales.Name, Sales.Amount FROM Sales"))
        Assert.Equal({"Name", "Amount", "Apples", "120", ""}, {ui.Text(0, 0), ui.Text(0, 1), ui.Text(1, 0), ui.Text(1, 1), ui.Text(1, 2)})
        ' Only the data row is checked here, so the alias's effect on the header is left open.
        ui.Click(ui.Control.rbNewReport, onForm:=Wizard("select Name AS Fruit, Amount from Sales"))
        Assert.Equal({"Apples", "120"}, {ui.Text(1, 0), ui.Text(1, 1)})
        Assert.Empty(ui.Messages)
    End Sub

    <Fact>
    Public Sub NewReportOnAFailingStatementShowsTheReaderError()
        Dim ui As New TestUser
        ui.Click(ui.Control.rbNewReport, onForm:=Wizard("SELECT Name FROM Nowhere"))
        ' The text after the caption is the server's error message, which is not fixed, so only
        ' its start is compared.
        Assert.StartsWith("Show Report (Open Reader): ", Assert.Single(ui.Messages))
    End Sub

    <Fact>
    Public Sub SaveSetupWritesWhatLoadSetupRunsAgain()
        Dim path = TestUser.TempFile("report.rps")
        Dim ui As New TestUser
        ' With no connection the setup is incomplete, so Save Setup must refuse with a message and
        ' ask for no file.
        Reports.RptConn = ""
        ui.Click(ui.Control.rbSaveSetup)
        Assert.Equal({"Save Setup: Cannot save the report setup because it is not setup correctly."}, ui.Messages)

        ui.Click(ui.Control.rbNewReport, onForm:=Wizard("SELECT Name FROM Sales"))
        ui.Click(ui.Control.rbSaveSetup, {path})
        ' Both values are cleared so that what is checked later can only have come from loading
        ' the file.
        Reports.RptConn = "" : Reports.RptSQL = ""
        Dim shown As String = Nothing
        Dim reader As New TestUser
        reader.Click(reader.Control.rbLoadSetup, {path}, Sub(f)
                                                              shown = CType(f, Reports.frmRptWizard).txtSQL.Text
                                                              CType(f, Reports.frmRptWizard).btnOK.PerformClick()
                                                          End Sub)
        ' The loaded setup must show the saved query in the wizard and restore both shared values.
        Assert.Equal({"SELECT Name FROM Sales", "SELECT Name FROM Sales", Connection}, {shown, Reports.RptSQL, Reports.RptConn})
        ' Pears in the second data row shows the loaded query ran again on the database.
        Assert.Equal("Pears", reader.Text(2, 0))
    End Sub

End Class
