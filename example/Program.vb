''' <summary>Hosts the ExcelReports control in a window.</summary>
Module Program

    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Dim window As New Form With {.Text = "Reports", .Size = New Size(1000, 700)}
        window.Controls.Add(New Reports.ExcelReports With {.Dock = DockStyle.Fill})
        Application.Run(window)
    End Sub

End Module
