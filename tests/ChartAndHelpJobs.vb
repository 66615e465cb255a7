Imports Xunit

Public Class ChartAndHelpJobs

    ''' <summary>
    ''' The header row holds text, Amount and Cost hold numbers, and the three fruit rows sit in
    ''' rows 1 to 3.
    ''' </summary>
    Private Shared Function Sales() As TestUser
        Dim ui As New TestUser
        ui.Fill("Name|Amount|Cost", "Apples|120|80", "Pears|90|70", "Plums|60|50")
        Return ui
    End Function

    Private Shared Sub SelectCells(ui As TestUser, top As Integer, left As Integer, bottom As Integer, right As Integer)
        ui.Control.SS1.ClearSelection()
        For row = top To bottom
            For column = left To right
                ui.Control.SS1(column, row).Selected = True
            Next
        Next
    End Sub

    <Fact>
    Public Sub CreateChartMakesABarSeriesForEachNumericColumn()
        Dim ui = Sales()
        ' Rows 0 to 3 and columns 0 to 2 take in the header and all three fruits, so Name gives
        ' the point arguments and the two numeric columns give the series.
        SelectCells(ui, 0, 0, 3, 2)
        Dim shown As New List(Of DevExpress.XtraCharts.Series)
        ui.Click(ui.Control.rbCreateChart, onForm:=Sub(f)
                                                       ' The series are copied out before Close, because
                                                       ' the chart form is closed inside this handler.
                                                       shown.AddRange(CType(f, Reports.frmChart).Chart1.Series)
                                                       f.Close()
                                                   End Sub)
        Assert.Equal(2, shown.Count)
        For Each s In shown
            Assert.Equal({"Apples", "Pears", "Plums"}, s.Points.Select(Function(p) p.Argument))
        Next
        ' Series follow the column order, so the first is Amount and the second Cost.
        Assert.Equal({120.0, 90, 60}, shown(0).Points.Select(Function(p) p.Value))
        Assert.Equal({80.0, 70, 50}, shown(1).Points.Select(Function(p) p.Value))
    End Sub

    ''' <summary>
    ''' The three selections are a single number, the header row alone with no numbers, and the
    ''' numeric block without its Name column or header.
    ''' </summary>
    <Theory>
    <InlineData(1, 1, 1, 1, "No information selected to base chart on")>
    <InlineData(0, 0, 0, 2, "No numeric information selected to base chart on")>
    <InlineData(1, 1, 3, 2, "The information you selected will not correctly buid a chart. Action Aborted")>
    Public Sub CreateChartRefusesASelectionItCannotChart(top As Integer, left As Integer, bottom As Integer, right As Integer, message As String)
        Dim ui = Sales()
        SelectCells(ui, top, left, bottom, right)
        ' Should any chart form open, this handler fails the test.
        ui.Click(ui.Control.rbCreateChart, onForm:=Sub(f) Assert.Fail("no chart"))
        Assert.Equal({"Create Chart: " & message}, ui.Messages)
    End Sub

    <Fact>
    Public Sub HelpOpensTheShippedHelpFile()
        ' A fake xdg-open, put first on PATH, writes the argument it gets into a file, so the test
        ' learns what Help opens without a viewer.
        Dim script = TestUser.TempFile("xdg-open"), opened = TestUser.TempFile("opened.txt")
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ""$1"" > '" & opened & "'" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", IO.Path.GetDirectoryName(script) & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim ui As New TestUser
        ui.Click(ui.Control.rbHelp)
        ' The script may write its file after the click returns, so this waits up to 50 times 100
        ' ms, about five seconds.
        For i = 1 To 50
            If IO.File.Exists(opened) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Dim path = IO.File.ReadAllText(opened).Trim()
        Assert.EndsWith("/HelpFiles/Reports and Graphics.pdf", path)
        ' The recorded path must name a real file starting with the PDF header.
        Assert.StartsWith("%PDF", IO.File.ReadAllText(path))
    End Sub

End Class
