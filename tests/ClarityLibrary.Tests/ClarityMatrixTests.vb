<Collection("Cubes")>
Public Class ClarityMatrixTests
    Public Sub New(ByVal fixture As Cubes)
    End Sub

    <Fact>
    Public Sub MatrixWallFindsItsUnitsAndRoutes()
        Dim m As New ClarityMatrix
        Assert.True(m.OpenWallNetTCP("127.0.0.2"))
        Assert.IsType(Of MatrixDisplay)(m.Display)
        m.Display.IODelayMs = 100
        Assert.True(m.QueryLayoutSize())
        Assert.Equal(2, m.LayoutWidth)
        Dim seen As New List(Of String)
        Assert.True(m.QueryIDs(Sub(c, r, id, ByRef cancel) seen.Add(id)))
        Assert.Equal({"A1", "A2", "B1", "B2"}, seen)
        Assert.Equal(4, m.ValidIDCount())
        Assert.Equal(PanelType.LX463DS, m.MatrixType)
        ' Setting cancel at A2 stops the scan early, and QueryIDs then reports False.
        Assert.False(m.QueryIDs(Sub(c, r, id, ByRef cancel) cancel = (id = "A2")))
        m.PauseMasterPolling(-1)
        ' A pause of -1 is expected to reach the cube as 65535.
        Assert.Equal("65535", m.Display.GetField("POLL.PAUSE"))
        Assert.True(m.SetQuadRoute("B", 1, 2, 3, 4, 5, 6, 7))
        Dim v(6) As Integer
        Assert.True(m.GetQuadRoute("B", v(0), v(1), v(2), v(3), v(4), v(5), v(6)))
        Assert.Equal({1, 2, 3, 4, 5, 6, 7}, v)
        Assert.False(m.GetQuadRoute("C", v(0), v(1), v(2), v(3), v(4), v(5), v(6)))
        m.BacklightIntensity = 120
        Assert.Equal(120, m.BacklightIntensity)
        ' A bare number is expected to reuse the letter before it, and Q1 to be dropped.
        m.SetIDsFromText("A1 3 Q1")
        Assert.Equal("A1,A3", m.IDList)
        m.DisplayConnectionClose()
    End Sub
End Class
