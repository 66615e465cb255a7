' Stand-in for DevExpress.XtraCharts (not served by any registry; Mono's DataVisualization charts throw):
' a control that paints its series as plain bars.
Namespace DevExpress.XtraCharts

    Public Enum ViewType
        Bar
    End Enum

    Public Class SeriesPoint
        Public ReadOnly Argument As String, Value As Double
        Public Sub New(argument As String, value As Double)
            Me.Argument = argument : Me.Value = value
        End Sub
    End Class

    Public Class Series
        Public ReadOnly Name As String, View As ViewType
        Public ReadOnly Points As New List(Of SeriesPoint)
        Public Sub New(name As String, view As ViewType)
            Me.Name = name : Me.View = view
        End Sub
    End Class

    ''' <summary>Each point's value as a bar over its argument, one colour a series, the series' names above.</summary>
    Public Class ChartControl
        Inherits Control
        ''' <summary>
        ''' These three are stored but never read, and painting always takes the fixed colours
        ''' below. DevExpress applies the named appearance and palette.
        ''' </summary>
        Public Property AppearanceName As String
        Public Property PaletteName As String
        Public Property PaletteBaseColorNumber As Integer
        Public ReadOnly Series As New List(Of Series)
        Private Shared ReadOnly colours As Color() = {Color.SeaGreen, Color.SteelBlue, Color.DarkOrange, Color.Firebrick, Color.Goldenrod}

        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.White
            ResizeRedraw = True
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            Dim arguments = Series.SelectMany(Function(s) s.Points).Select(Function(p) p.Argument).Distinct().ToList()
            Dim top = Math.Max(1, Series.SelectMany(Function(s) s.Points).Select(Function(p) p.Value).DefaultIfEmpty(0).Max())
            Dim plot As New Rectangle(40, 30, Width - 60, Height - 70)
            g.DrawLine(Pens.Black, plot.Left, plot.Bottom, plot.Right, plot.Bottom)
            For i = 0 To Series.Count - 1
                Using brush As New SolidBrush(colours(i Mod colours.Length))
                    g.FillRectangle(brush, 40 + i * 120, 8, 12, 12)
                    g.DrawString(Series(i).Name, Font, Brushes.Black, 55 + i * 120, 7)
                    For Each p In Series(i).Points
                        Dim slot = plot.Width / Math.Max(1, arguments.Count)
                        Dim bar = slot * 0.8 / Series.Count
                        ' A negative value gets a zero-height bar here, while DevExpress draws it
                        ' below the axis.
                        Dim h = CSng(plot.Height * Math.Max(0, p.Value) / top)
                        Dim x = CSng(plot.Left + arguments.IndexOf(p.Argument) * slot + slot * 0.1 + i * bar)
                        g.FillRectangle(brush, x, plot.Bottom - h, CSng(bar), h)
                    Next
                End Using
            Next
            For a = 0 To arguments.Count - 1
                g.DrawString(arguments(a), Font, Brushes.Black, CSng(plot.Left + (a + 0.1) * plot.Width / arguments.Count), plot.Bottom + 5)
            Next
        End Sub
    End Class

End Namespace
