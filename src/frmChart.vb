''' <summary>Shows the chart that Create Chart builds.</summary>
Public Class frmChart
    Inherits Form

    Friend WithEvents Chart1 As New DevExpress.XtraCharts.ChartControl With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Report Chart"
        Size = New Size(640, 420)
        Controls.Add(Chart1)
    End Sub

End Class
