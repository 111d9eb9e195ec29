''' <summary>
''' Tests SimpleGraph's bookkeeping of series by index and by name, its painting with a logarithmic
''' Y axis, and its shared min/max search. Errors are captured through the ReportError reporter
''' hook.
''' </summary>
Public Class SimpleGraphTests
    <Fact>
    Public Sub SeriesAreKeptNamedAndRemoved()
        Dim g As New SimpleGraph
        Dim data() As PointF = {New PointF(0, 1), New PointF(1, 2)}
        Assert.Equal(0, g.AddSeries(data))
        data(0) = New PointF(9, 9)
        ' Passing False adds the series hidden. Indexes are handed out in order: 0, 1, 2.
        Assert.Equal(1, g.AddSeries(data, False))
        Assert.Equal(2, g.AddSeries(data))
        g.SeriesName(0) = "a" : g.SeriesName(1) = "b" : g.SeriesName(2) = "b"
        g.SeriesLineColor(1) = Color.Red
        Assert.False(g.SeriesVisible(1))
        Dim n As Integer
        ' FindAllSeries returns every matching index and the count through n. With no match it
        ' returns Nothing, and FindSeries returns -1.
        Assert.Equal({1, 2}, g.FindAllSeries("b", n))
        Assert.Equal(2, n)
        Assert.Null(g.FindAllSeries("z", n))
        Assert.Equal(-1, g.FindSeries("z"))
        g.RemoveSeries("a")
        ' Removing index 0 shifts later series down, so series 1's red line is now series 0.
        Assert.Equal(Color.Red, g.SeriesLineColor(0))
        g.RemoveSeries(5)
        g.RemoveSeries(0)
        ' From 3 series, removing "a" and then index 0 leaves 1. Removing index 5 changed nothing.
        Assert.Equal(1, g.SeriesCount)
        g.Clear()
        Assert.Equal(0, g.SeriesCount)
    End Sub

    <Fact>
    Public Sub PaintsAxesAndSeries()
        Dim g As New SimpleGraph With {.Size = New Size(200, 150), .BackColor = Color.White}
        Dim form As New Form
        form.Controls.Add(g)
        form.Show()
        ' A refused series leaves the graph as it was, and the next one is drawn. A flat series
        ' plots without an error.
        Dim errors As New List(Of String)
        ReportError.SetErrorReporter(Sub(n, src, desc) errors.Add(src))
        Assert.Equal(-1, g.AddSeries(Nothing))
        Assert.Equal(0, g.SeriesCount)
        g.RemoveSeries(g.AddSeries({New PointF(0, 5), New PointF(10, 5)}))
        ReportError.SetErrorReporter(Nothing)
        ' Only the Nothing series was reported; the flat series added and removed above raised no
        ' error.
        Assert.Equal({"SimpleGraph.AddSeries"}, errors)
        g.SeriesLineColor(g.AddSeries({New PointF(0, 0), New PointF(10, 100), New PointF(20, 1)})) = Color.Red
        Assert.False(g.ShowPlotLogY)
        g.ShowPlotLogY = True
        ' Once ShowPlotLogY is on, checking the box turns on PlotLogY.
        CType(g.Controls.Find("chkPlotLogY", True).Single(), CheckBox).Checked = True
        Assert.True(g.PlotLogY)
        Using bmp As New Bitmap(200, 150)
            g.DrawToBitmap(bmp, New Rectangle(0, 0, 200, 150))
            Dim colours As New HashSet(Of Integer)
            For x As Integer = 0 To 199
                For y As Integer = 0 To 149
                    colours.Add(bmp.GetPixel(x, y).ToArgb())
                Next
            Next
            ' The rendering must contain the red series and black.
            Assert.Contains(Color.Red.ToArgb(), colours)
            Assert.Contains(Color.Black.ToArgb(), colours)
        End Using
        form.Close()
    End Sub

    <Fact>
    Public Sub LogYSkipsZeroes()
        Dim pMin, pMax As PointF
        Assert.True(SimpleGraph.FindDataMinMax({New PointF(0, 0), New PointF(1, 100), New PointF(2, 10)}, pMin, pMax, True))
        ' With log Y, the point with Y = 0 is dropped. Min and max are taken per axis over (1,
        ' 100) and (2, 10): Y runs from ln 10 ≈ 2.303 to ln 100 ≈ 4.605, and the lowest X is 1.
        Assert.Equal(CSng(Math.Log(10)), pMin.Y, 3)
        Assert.Equal(CSng(Math.Log(100)), pMax.Y, 3)
        Assert.Equal(1.0F, pMin.X)
        ' A Nothing data set returns False.
        Assert.False(SimpleGraph.FindDataMinMax(Nothing, pMin, pMax))
    End Sub
End Class
