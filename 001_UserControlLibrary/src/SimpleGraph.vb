''' <summary>
''' Draws line graphs of PointF series on a pair of axes with tick marks, with an optional
''' log-scaled Y axis. Each Series keeps a copy of its data and a cached array of pixel points.
''' FullMontyReplot recomputes the pixel corners, rebuilds the data range from every series'
''' extremes, rescales and maps all data to pixels, while resize and padding changes only recompute
''' corners and scale for the existing range. Paint draws the axes and then joins each visible
''' series' cached points, so anything that changes data, range or scale must remap points before
''' repainting. Series indexes shift down when a series is removed.
''' </summary>
Public Class SimpleGraph
    Public Structure Series
        Public name As String
        Public data As PointF()
        Public dataMin As PointF
        Public dataMax As PointF
        Public points As Point()
        Public lineColor As Color
        Public visible As Boolean
    End Structure

    ''' <summary>
    ''' Zero and negative Y values are skipped in log mode. Empty data leaves min at Single.MaxValue
    ''' and max at Single.MinValue and still returns True. Nothing as data returns False.
    ''' </summary>
    Public Shared Function FindDataMinMax(ByVal data As PointF(), ByRef ptMin As PointF, ByRef ptMax As PointF, _
                                          Optional ByVal bPlotLogY As Boolean = False) As Boolean

        On Error GoTo SafeExit

        'init min and max to worst case
        ptMax.X = Single.MinValue
        ptMax.Y = Single.MinValue
        ptMin.X = Single.MaxValue
        ptMin.Y = Single.MaxValue
        Dim y As Single
        For iIndex As Integer = 0 To data.GetUpperBound(0)
            ' X extremes come only from the points kept, so in log mode a point with Y <= 0 cannot
            ' widen the X range either.
            If Not bPlotLogY OrElse data(iIndex).Y > 0.0 Then
                ' In log mode the Y extremes are in natural-log units, the same units
                ' PlotDataPoint maps; for example, Y values 1 and 100 give 0 and about 4.6.
                y = CType(IIf(bPlotLogY, SafeLog(data(iIndex).Y), data(iIndex).Y), Single)
                If data(iIndex).X > ptMax.X Then ptMax.X = data(iIndex).X
                If data(iIndex).X < ptMin.X Then ptMin.X = data(iIndex).X
                If y > ptMax.Y Then ptMax.Y = y
                If y < ptMin.Y Then ptMin.Y = y
            End If
        Next
        Return True

SafeExit:
        Return False
    End Function

    Public ReadOnly Property PlotLogY() As Boolean
        Get
            ' Log mode needs the box to be both visible and checked, so hiding a checked box plots
            ' linearly.
            Return chkPlotLogY.Visible AndAlso chkPlotLogY.Checked
        End Get
    End Property

    Public Property ShowPlotLogY() As Boolean
        Get
            Return chkPlotLogY.Visible
        End Get
        Set(ByVal value As Boolean)
            chkPlotLogY.Visible = value
            ' A checked box turns log mode on or off with it, so the data is replotted.
            If chkPlotLogY.Checked Then FullMontyReplot()
        End Set
    End Property

    Public ReadOnly Property SeriesCount() As Integer
        Get
            On Error GoTo SafeExit

            ' Before the first AddSeries the array is Nothing, so Length raises and the count
            ' falls through to 0.
            Return s_series.Length
SafeExit:
            Return 0
        End Get
    End Property
    Default Public Property SeriesLineColor(ByVal i As Integer) As Color
        Get
            On Error GoTo SafeExit

            ' An index out of range raises, and the getter falls through and returns an empty
            ' Color.
            Return s_series(i).lineColor
SafeExit:
        End Get
        Set(ByVal value As Color)
            On Error GoTo SafeExit

            ' A bad index is ignored; a repaint is enough because a color change leaves the cached
            ' points as they are.
            s_series(i).lineColor = value
            Refresh()
SafeExit:
        End Set
    End Property

    Public Property SeriesName(ByVal i As Integer) As String
        Get
            On Error GoTo SafeExit

            ' A bad index returns Nothing; the setter does not repaint because names are never
            ' drawn.
            Return s_series(i).name
SafeExit:
        End Get
        Set(ByVal value As String)
            On Error GoTo SafeExit

            s_series(i).name = value
SafeExit:
        End Set
    End Property

    Public Property SeriesVisible(ByVal i As Integer) As Boolean
        Get
            On Error GoTo SafeExit

            ' A bad index returns False.
            Return s_series(i).visible
SafeExit:
        End Get
        Set(ByVal value As Boolean)
            On Error GoTo SafeExit

            ' Hidden series keep their points, so Refresh alone shows or hides them.
            s_series(i).visible = value
            Refresh()
SafeExit:
        End Set
    End Property

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitRange()
    End Sub

    Public Function AddSeries(ByVal data As PointF(), Optional ByVal bVisible As Boolean = True) As Integer

        On Error GoTo SafeExit

        ' The new index equals the old count and is returned; a later removal shifts higher
        ' indexes down by one.
        Dim iSeries As Integer = SeriesCount
        ' Read before the array grows, so refused data leaves the graph as it was.
        Dim iLast As Integer = data.GetUpperBound(0)
        ReDim Preserve s_series(iSeries)
        With s_series(iSeries)
            ReDim .data(0 To iLast)
            ReDim .points(.data.GetUpperBound(0))
            ' The caller's array is copied, so later changes to it do not reach the graph; an
            ' empty array gives empty data and points.
            Array.Copy(data, .data, data.Length)
            .lineColor = Color.Black
            .visible = bVisible
        End With
        ' Rebuilds range and scale from all series, not only the new one.
        FullMontyReplot()
        Return iSeries

SafeExit:
        ReportError.ReportErr(Err.Number, "SimpleGraph.AddSeries", Err.Description)
        Return -1
    End Function

    Public Sub Clear()
        On Error GoTo SafeExit

        ' An empty array rather than Nothing, so SeriesCount reads 0; the scale stays until the
        ' next full replot and Refresh draws only the axes.
        ReDim s_series(-1)
        InitRange()
        Refresh()
        Return
SafeExit:
        ReportError.ReportErr(Err.Number, "SimpleGraph.Clear", Err.Description)
    End Sub

    Public Function FindAllSeries(ByVal matchName As String, ByRef N As Integer) As Integer()
        On Error GoTo SafeExit

        Dim iSeries As Integer
        Dim n0 As Integer = SeriesCount
        Dim nFound As Integer = 0
        Dim iOut() As Integer = Nothing
        ' Counts first and then fills, so the result has exactly one slot per match; with no match
        ' it stays Nothing and N is 0.
        For iSeries = 0 To n0 - 1
            ' A series whose name was never set matches an empty matchName, since VB string
            ' equality treats Nothing as empty.
            If matchName = s_series(iSeries).name Then nFound = nFound + 1
        Next

        If nFound > 0 Then
            ReDim iOut(nFound - 1)
            Dim i As Integer = 0
            For iSeries = 0 To n0 - 1
                If matchName = s_series(iSeries).name Then
                    iOut(i) = iSeries
                    i = i + 1
                End If
            Next
        End If

        N = nFound
        Return iOut
SafeExit:
        N = 0
        Return Nothing
    End Function

    Public Function FindSeries(ByVal matchName As String) As Integer
        On Error GoTo SafeExit

        ' Returns the lowest-indexed match, or -1, which the by-name RemoveSeries then treats as
        ' out of range.
        For iSeries As Integer = 0 To SeriesCount - 1
            If matchName = s_series(iSeries).name Then
                Return iSeries
            End If
        Next

SafeExit:
        Return -1
    End Function

    Public Overloads Function RemoveSeries(ByVal iSeries As Integer) As Boolean
        On Error GoTo SafeExit

        Dim N As Integer = SeriesCount
        ' Out-of-range indexes, including -1, change nothing; removing 1 of 4 moves series 2 and 3
        ' to 1 and 2, and removing the only series leaves an empty array.
        If iSeries >= 0 And iSeries < N Then
            For i As Integer = iSeries To N - 2
                s_series(i) = s_series(i + 1)
            Next
            ReDim Preserve s_series(N - 2)      'delete last one

            ' Range and scale are unchanged, so the remaining cached points stay valid and only a
            ' repaint is needed.
            Refresh()
        End If

        Return False 'NOT RECALC; BY ASSUMPTION THIS COULD ONLY REDUCE DATA MAX/MIN
SafeExit:
        ReportError.ReportErr(Err.Number, "SimpleGraph.RemoveSeries", Err.Description)
        Return False 'NOT RECALC; BY ASSUMPTION THIS COULD ONLY REDUCE DATA MAX/MIN
    End Function

    Public Overloads Function RemoveSeries(ByVal seriesName As String) As Boolean
        Return RemoveSeries(FindSeries(seriesName))
    End Function


#Region "Private Implementation"

    Private s_ptOrigin As Point             'in pixels
    Private s_ptYmax As Point               'in pixels
    Private s_ptXmax As Point               'in pixels
    ''' <summary>
    ''' In log mode these hold the log of Y, matching the converted points.
    ''' </summary>
    Private s_rangeMin As PointF            'in user units
    Private s_rangeMax As PointF            'in user units
    ''' <summary>
    ''' User units per pixel; the Y scale is negative because the Y-max corner sits above the origin
    ''' in screen coordinates.
    ''' </summary>
    Private s_Xscale As Single              'ranges map from pixels to user data
    Private s_Yscale As Single              '
    ''' <summary>
    ''' An even count doubles the length of the middle tick in Paint; an odd count doubles none.
    ''' </summary>
    Private s_nTicks As Integer = 10        'across each axis (if user data evenly divisible by this?)
    Private s_nTickSize As Integer = 2      'in pixels
    ''' <summary>
    ''' Absolute pixel gap between ticks; for example, a 200-pixel X axis with 10 ticks gives 20.
    ''' </summary>
    Private s_fPixPerTickX As Single      'for tick marks
    Private s_fPixPerTickY As Single      '

    ''' <summary>
    ''' Nothing until the first AddSeries; Clear sets it to an empty array.
    ''' </summary>
    Private s_series() As Series

    'try to determine the min and max data points
    Private Function InflateRange(ByVal checkMin As PointF, ByVal checkMax As PointF) As Boolean
        On Error GoTo SafeExit

        ' The range only widens, and True tells FullMontyReplot to rescale; empty data carries min
        ' Single.MaxValue and max Single.MinValue, so it never moves a bound.
        Dim bRescale As Boolean = False
        If checkMax.X > s_rangeMax.X Then s_rangeMax.X = checkMax.X : bRescale = True
        If checkMin.X < s_rangeMin.X Then s_rangeMin.X = checkMin.X : bRescale = True
        If checkMax.Y > s_rangeMax.Y Then s_rangeMax.Y = checkMax.Y : bRescale = True
        If checkMin.Y < s_rangeMin.Y Then s_rangeMin.Y = checkMin.Y : bRescale = True
        Return bRescale
SafeExit:
        ReportError.ReportErr(Err.Number, "SimpleGraph.InflateRange", Err.Description)
        Return bRescale
    End Function

    ''' <summary>
    ''' The bounds start inverted, so the first non-empty series replaces all four of them through
    ''' InflateRange.
    ''' </summary>
    Private Sub InitRange()
        'init rangeMin and rangeMax to worst case
        s_rangeMax.X = Single.MinValue
        s_rangeMax.Y = Single.MinValue
        s_rangeMin.X = Single.MaxValue
        s_rangeMin.Y = Single.MaxValue
    End Sub

    Private Sub PlotDataSeries(ByVal iSeries As Integer)
        On Error GoTo SafeExit

        With s_series(iSeries)
            For iPoint As Integer = 0 To .data.GetUpperBound(0)
                ' Fills the cached array that PaintSeries draws; points has the same bounds as
                ' data because AddSeries sizes both together.
                .points(iPoint) = PlotDataPoint(.data(iPoint))
            Next
        End With
        Return
SafeExit:
        ReportError.ReportErr(Err.Number, "SimpleGraph.PlotDataSeries", Err.Description)
    End Sub

    Private Function PlotDataPoint(ByVal ptF As PointF) As Point
        On Error GoTo SafeExit

        ' Y is converted to the same log units as the range before mapping.
        If PlotLogY Then ptF.Y = SafeLog(ptF.Y)
        ' Each offset is the data distance divided by units per pixel, plus 0.5; with X range
        ' 0..100 over 200 pixels (scale 0.5), X 30.3 gives 61.1, so offset 61, and with Y range
        ' 0..99 and origin Y 198 (scale -0.5), Y 40.3 gives -80.1, so pixel Y 118.
        Dim XplotOffset As Integer = CType((ptF.X - s_rangeMin.X) / s_Xscale + 0.5, Integer)
        Dim YplotOffset As Integer = CType((ptF.Y - s_rangeMin.Y) / s_Yscale + 0.5, Integer)

        Dim ptFinal As New Point
        ptFinal.X = s_ptOrigin.X + XplotOffset
        ptFinal.Y = s_ptOrigin.Y + YplotOffset

        Return ptFinal
SafeExit:
        ReportError.ReportErr(Err.Number, "SimpleGraph.PlotDataPoint", Err.Description)
        ' On error the caller gets a Point at 0,0.
        Return Nothing
    End Function

    Private Sub RecalcExtents()
        On Error GoTo SafeExit

        ' Corners come from size and padding, with a 2-pixel margin on the bottom and right; the
        ' Y-max corner is above the origin, so its Y is smaller.
        s_ptOrigin.X = Padding.Left
        s_ptOrigin.Y = Height - Padding.Bottom - 2
        s_ptYmax.X = s_ptOrigin.X
        s_ptYmax.Y = Padding.Top
        s_ptXmax.X = Width - Padding.Right - 2
        s_ptXmax.Y = s_ptOrigin.Y
        ' Abs keeps the tick spacing positive even though the Y span is negative.
        s_fPixPerTickX = Math.Abs(CType(s_ptXmax.X - s_ptOrigin.X, Single) / CType(s_nTicks, Single))
        s_fPixPerTickY = Math.Abs(CType(s_ptYmax.Y - s_ptOrigin.Y, Single) / CType(s_nTicks, Single))
SafeExit:
    End Sub

    Private Sub RecalcScale()
        On Error GoTo SafeExit

        ' Must follow RecalcExtents, since it divides the range by the current pixel span.
        s_Xscale = (s_rangeMax.X - s_rangeMin.X) / CType(s_ptXmax.X - s_ptOrigin.X, Single)
        s_Yscale = (s_rangeMax.Y - s_rangeMin.Y) / CType(s_ptYmax.Y - s_ptOrigin.Y, Single)
        ' A flat range, such as a single point, would give a zero scale; any other scale plots it
        ' on the axis.
        If s_Xscale = 0 Then s_Xscale = 1
        If s_Yscale = 0 Then s_Yscale = -1
        Return
SafeExit:
        ReportError.ReportErr(Err.Number, "SimpleGraph.RecalcScale", Err.Description)
    End Sub

    Private Sub ReplotData()
        On Error GoTo SafeExit

        ' Remaps with the current range and scale without rebuilding the range.
        For iSeries As Integer = 0 To SeriesCount - 1
            PlotDataSeries(iSeries)
        Next
        Return
SafeExit:
        ReportError.ReportErr(Err.Number, "SimpleGraph.ReplotData", Err.Description)
    End Sub

    Private Sub SimpleGraph_PaddingChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PaddingChanged
        ' The axes move, so the scale and the points follow, as on a resize.
        SimpleGraph_Resize(sender, e)
    End Sub

    Private Sub SimpleGraph_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        On Error GoTo SafeExit

        e.Graphics.DrawLine(Pens.Black, s_ptOrigin, s_ptYmax)
        e.Graphics.DrawLine(Pens.Black, s_ptOrigin, s_ptXmax)
        Dim ptTick As New PointF
        Dim ioff As Integer
        ' With 10 ticks this is 5, so the fifth tick from the origin on each axis is twice as
        ' long; 0 matches no tick because the count starts at 1.
        Dim huge As Integer = CType(IIf(s_nTicks Mod 2 = 0, s_nTicks \ 2, 0), Integer)
        ' No ticks are drawn when the axis has zero length.
        If s_fPixPerTickY > 0 AndAlso s_ptOrigin.Y > 0 Then
            'draw tick marks on Y axis
            ptTick.X = s_ptOrigin.X
            ptTick.Y = s_ptOrigin.Y - s_fPixPerTickY
            ioff = 1
            ' Interior Y ticks point right from the axis; the tick at the axis end is drawn after
            ' the loop, at the exact corner.
            While ptTick.Y > s_ptYmax.Y
                Dim iOffset As Integer = CType(IIf(ioff = huge, s_nTickSize * 2, s_nTickSize), Integer)
                e.Graphics.DrawLine(Pens.Black, ptTick.X, ptTick.Y, ptTick.X + iOffset, ptTick.Y)
                ptTick.Y = ptTick.Y - s_fPixPerTickY
                ioff = ioff + 1
            End While
            e.Graphics.DrawLine(Pens.Black, s_ptYmax.X, s_ptYmax.Y, s_ptYmax.X + s_nTickSize, s_ptYmax.Y)
        End If

        If s_fPixPerTickX > 0 AndAlso s_ptOrigin.X >= 0 Then
            'draw tick marks on X axis
            ptTick.Y = s_ptOrigin.Y
            ptTick.X = s_ptOrigin.X + s_fPixPerTickX
            ioff = 1
            ' X ticks point up, toward smaller Y.
            While ptTick.X < s_ptXmax.X
                Dim iOffset As Integer = CType(IIf(ioff = huge, s_nTickSize * 2, s_nTickSize), Integer)
                e.Graphics.DrawLine(Pens.Black, ptTick.X, ptTick.Y, ptTick.X, ptTick.Y - iOffset)
                ptTick.X = ptTick.X + s_fPixPerTickX
                ioff = ioff + 1
            End While
            e.Graphics.DrawLine(Pens.Black, s_ptXmax.X, s_ptXmax.Y, s_ptXmax.X, s_ptXmax.Y - s_nTickSize)
        End If

        ' Series are drawn after the axes, so they lie on top of them.
        PaintSeries(e)
SafeExit:
    End Sub

    Private Sub PaintSeries(ByVal e As System.Windows.Forms.PaintEventArgs)
        On Error GoTo SafeExit

        For iSeries As Integer = 0 To SeriesCount - 1
            If s_series(iSeries).visible = True Then
                With s_series(iSeries)
                    Dim N As Integer = .data.Length
                    Dim pen As New Pen(.lineColor)
                    ' Segments join consecutive cached points, so a series with fewer than two
                    ' points draws nothing.
                    For i As Integer = 0 To N - 2
                        ' In log mode a segment is skipped when its starting point has Y <= 0, the
                        ' same points FindDataMinMax ignores.
                        If Not PlotLogY OrElse .data(i).Y > 0 Then e.Graphics.DrawLine(pen, .points(i).X, .points(i).Y, .points(i + 1).X, .points(i + 1).Y)
                    Next
                    ' One pen per series, disposed once that series is drawn.
                    pen.Dispose()
                End With
            End If
        Next
SafeExit:
    End Sub

    Private Sub SimpleGraph_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        On Error GoTo SafeExit

        ' Extents, then scale, then points, because each step reads the one before it; unlike
        ' FullMontyReplot, the range is kept.
        RecalcExtents()
        RecalcScale()
        ReplotData()
        Refresh()

SafeExit:
    End Sub

    Private Sub FullMontyReplot()
        On Error GoTo SafeExit

        ' Extents come first because RecalcScale inside the loop divides by the pixel span;
        ' InitRange then drops the old range, so data no longer present stops widening it.
        RecalcExtents()
        InitRange()
        For iSeries As Integer = 0 To SeriesCount - 1
            With s_series(iSeries)
                ' The ByRef arguments store each series' extremes in its dataMin and dataMax; the
                ' Throw lands on SafeExit, which skips the remaining series, the replot and the
                ' repaint.
                If Not FindDataMinMax(.data, .dataMin, .dataMax, PlotLogY) Then Throw New ArgumentException("Unable to determine min and max data points")
                If InflateRange(.dataMin, .dataMax) Then RecalcScale()
            End With
        Next
        ReplotData()
        Refresh()
SafeExit:
    End Sub

    Private Sub chkPlotLogY_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPlotLogY.CheckedChanged
        ' Switching modes changes the Y units, so the range must be rebuilt and not only rescaled.
        FullMontyReplot()
    End Sub

    Private Shared Function SafeLog(ByVal y As Single) As Single
        ' Zero and negative y, which have no log, are mapped to 0 instead of minus infinity or NaN.
        If y <= 0 Then Return 0
        Return CSng(Math.Log(y))
    End Function
#End Region
End Class
