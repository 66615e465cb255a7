Imports Xunit

Public Class SpreadsheetJobs

    <Fact>
    Public Sub ZoomInFromTheStartGives110AndZoomOutStopsAt50()
        Dim ui As New Ui
        ui.Click(ui.Control.rbZoomIn)
        Assert.Equal(110, ui.Control.SS1.Document.Worksheets(0).ActiveView.Zoom)
        For i = 1 To 8
            ui.Click(ui.Control.rbZoomOut)
        Next
        Assert.Equal(50, ui.Control.SS1.Document.Worksheets(0).ActiveView.Zoom)
    End Sub

End Class
