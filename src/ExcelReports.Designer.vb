Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraSpreadsheet

Partial Public Class ExcelReports

    Friend WithEvents rbNewReport, rbOpenReport, rbSaveReport, rbSaveSetup, rbLoadSetup, rbPageSetup As BarButtonItem
    Friend WithEvents sbFileName As BarStaticItem

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        SS1 = New SpreadsheetControl With {.Dock = DockStyle.Fill}
        OpenDialog = New OpenFileDialog
        SaveDialog = New SaveFileDialog
        rbNewReport = New BarButtonItem With {.Caption = "New Report"}
        rbOpenReport = New BarButtonItem With {.Caption = "Open Report"}
        rbSaveReport = New BarButtonItem With {.Caption = "Save Report"}
        rbSaveAs = New UI.SpreadsheetCommandBarButtonItem With {.Caption = "Save As", .Control = SS1}
        rbSaveSetup = New BarButtonItem With {.Caption = "Save Setup"}
        rbLoadSetup = New BarButtonItem With {.Caption = "Load Setup"}
        rbPageSetup = New BarButtonItem With {.Caption = "Page Setup"}
        rbExportExcel = New BarButtonItem With {.Caption = "Excel"}
        rbExportHTML = New BarButtonItem With {.Caption = "HTML"}
        rbExportPDF = New BarButtonItem With {.Caption = "PDF"}
        rbZoomIn = New BarButtonItem With {.Caption = "Zoom In"}
        rbZoomOut = New BarButtonItem With {.Caption = "Zoom Out"}
        rbCreateChart = New BarButtonItem With {.Caption = "Create Chart"}
        rbHelp = New BarButtonItem With {.Caption = "Help"}
        rbBrowseHelp = New BarButtonItem With {.Caption = "Browse Help"}
        rmHelp = New BarSubItem With {.Caption = "Help"}
        rmHelp.AddItem(rbHelp)
        rmHelp.AddItem(rbBrowseHelp)
        sbFileName = New BarStaticItem

        Dim rgReport As New RibbonPageGroup With {.Text = "Report"}
        rgReport.ItemLinks.AddRange({rbNewReport, rbOpenReport, rbSaveReport, rbSaveAs, rbSaveSetup, rbLoadSetup, rbPageSetup})
        Dim rgExport As New RibbonPageGroup With {.Text = "Export"}
        rgExport.ItemLinks.AddRange({rbExportExcel, rbExportHTML, rbExportPDF})
        rgZoom = New RibbonPageGroup With {.Text = "Zoom"}
        rgZoom.ItemLinks.AddRange({rbZoomIn, rbZoomOut})
        rgChart = New RibbonPageGroup With {.Text = "Chart"}
        rgChart.ItemLinks.Add(rbCreateChart)
        Dim rgHelp As New RibbonPageGroup With {.Text = "Help"}
        rgHelp.ItemLinks.Add(rmHelp)
        Dim rpHome As New RibbonPage With {.Text = "Home"}
        rpHome.Groups.AddRange({rgReport, rgExport, rgZoom, rgChart, rgHelp})
        Dim ribbon As New RibbonControl With {.Dock = DockStyle.Top}
        ribbon.Pages.Add(rpHome)
        Dim statusBar As New RibbonStatusBar With {.Dock = DockStyle.Bottom}
        statusBar.AddItem(sbFileName)

        Controls.Add(SS1)
        Controls.Add(ribbon)
        Controls.Add(statusBar)
        Size = New Size(900, 600)
    End Sub

End Class
