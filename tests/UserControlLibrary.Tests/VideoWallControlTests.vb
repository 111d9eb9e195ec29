Imports System.Reflection
Imports Microsoft.VisualBasic.PowerPacks

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class VideoWallControlTests
    ''' <summary>
    ''' Sizes the form 20 pixels larger than the wall so the wall fits whole, then shows it and
    ''' pumps messages so the wall is created and laid out before any assertion runs.
    ''' </summary>
    Private Shared Function ShowWall(Optional ByVal w As Integer = 400, Optional ByVal h As Integer = 300) As VideoWallControl
        Dim form As New Form With {.ClientSize = New Size(w + 20, h + 20)}
        Dim wall As New VideoWallControl With {.Bounds = New Rectangle(0, 0, w, h)}
        form.Controls.Add(wall)
        form.Show()
        Application.DoEvents()
        Return wall
    End Function

    ''' <summary>
    ''' Aims 5 pixels inside the unit's top-left corner so the point lands in that unit and not on
    ''' its edge.
    ''' </summary>
    Private Shared Sub Mouse(ByVal wall As VideoWallControl, ByVal what As String, ByVal unit As VideoUnitControl)
        Mouse(wall, what, unit.Bounds.Location + New Size(5, 5))
    End Sub

    Private Shared Sub Mouse(ByVal wall As VideoWallControl, ByVal what As String, ByVal p As Point)
        Dim container As ShapeContainer = wall.Controls.OfType(Of ShapeContainer)().Single()
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0)
        ' The On* mouse methods are protected, so reflection raises them on the overlay container
        ' as if the user did it. The point is in container coordinates, which match the wall's
        ' because the container covers the client area.
        GetType(Control).GetMethod(what, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(container, {e})
    End Sub

    <Fact>
    Public Sub GridSizeAndLayout()
        Dim wall As VideoWallControl = ShowWall()
        ' A new wall starts as a 2 by 2 grid.
        Assert.Equal(4, wall.Count)
        wall.SetCxR(0, 3)
        wall.SetCxR(20, 13)
        ' Neither the zero column count nor the oversized 20 by 13 grid takes effect, so the
        ' default two columns remain.
        Assert.Equal(2, wall.Cols)
        wall.SetCxR(4, 3)
        ' A 4 by 3 grid on a 400 by 300 wall gives 100 by 100 units, so unit (1,1) starts at
        ' 100,100.
        Assert.Equal(New Rectangle(100, 100, 100, 100), wall.UnitAt(1, 1).Bounds)
        wall.TargetAR = 1.33F
        ' 100 / 1.33 is about 75.2, and the expected height is 76.
        Assert.Equal(New Size(100, 76), wall.UnitAt(3, 2).Size)
        wall.TargetAR = 3
        ' With a ratio of 3 the unit stays 100 by 100 rather than 100 by 33.
        Assert.Equal(New Size(100, 100), wall.UnitAt(3, 2).Size)
        ' Column 4 is past the last column, index 3, so there is no unit there.
        Assert.Null(wall.UnitAt(4, 0))
        ' The overlay's container covers the wall and stays above the units.
        Dim container As ShapeContainer = wall.Controls.OfType(Of ShapeContainer)().Single()
        ' Child index 0 is the front of the z-order.
        Assert.Equal(0, wall.Controls.GetChildIndex(container))
        Assert.Equal(wall.ClientRectangle, container.Bounds)
    End Sub

    <Fact>
    Public Sub IDsCopyAndClear()
        Dim wall As VideoWallControl = ShowWall()
        wall.SetCxR(3, 1)
        wall.SetID(0, 0, "A1", False)
        wall.SetID(1, 0, "A2", False)
        wall.SetID(2, 0, "B1", False)
        Dim other As VideoWallControl = ShowWall()
        other.Copy(wall)
        Assert.Equal({"A1", "A2", "B1"}, Enumerable.Range(0, 3).Select(Function(c) other.UnitAt(c, 0).ID))
        ' A1 and A2 are cleared, while B1 is kept.
        other.ClearIDs("A")
        Assert.Equal({"", "", "B1"}, Enumerable.Range(0, 3).Select(Function(c) other.UnitAt(c, 0).ID))
        wall.ShowWallPosition()
        ' Wall positions are shown one-based as column,row, so unit (1,0) reads 2,1.
        Assert.Equal("2,1", wall.UnitAt(1, 0).Text)
        wall.ShowID()
        Assert.Equal("A2", wall.UnitAt(1, 0).Text)
        Dim cleared As Boolean
        AddHandler wall.Cleared, Sub() cleared = True
        ' Clear raises Cleared and resets the grid to four units with empty text.
        wall.Clear()
        Assert.True(cleared)
        Assert.Equal(4, wall.Count)
        Assert.Equal("", wall.UnitAt(0, 0).Text)
    End Sub

    <Fact>
    Public Sub SelectionWalk()
        Dim wall As VideoWallControl = ShowWall()
        wall.SetCxR(3, 4)
        ' The corners may come in either order. Columns 1 to 2 times rows 0 to 3 gives 8 units.
        Assert.Equal(8, wall.SelectRange(wall.UnitAt(1, 3), wall.UnitAt(2, 0)))
        Assert.Equal(8, wall.SelectedCount)
        Assert.Same(wall.UnitAt(1, 0), wall.NextSelected(Nothing))
        ' The walk is row by row: after (2,0) it skips the unselected (0,1) and reaches (1,1).
        Assert.Same(wall.UnitAt(1, 1), wall.NextSelected(wall.UnitAt(2, 0)))
        ' NextUnit wraps from the end of row 0 to the start of row 1.
        Assert.Same(wall.UnitAt(0, 1), wall.NextUnit(wall.UnitAt(2, 0)))
        Assert.Null(wall.NextUnit(wall.UnitAt(2, 3)))
        ' With no start unit, only the end unit is selected.
        Assert.Equal(1, wall.SelectRange(Nothing, wall.UnitAt(0, 0)))
        wall.ClearSelection()
        Assert.Equal(0, wall.SelectedCount)
    End Sub

    <Fact>
    Public Sub MouseOverTheOverlayReachesTheUnit()
        Dim wall As VideoWallControl = ShowWall()
        wall.SetCxR(2, 2)
        Dim log As New List(Of String)
        AddHandler wall.UnitMouseClick, Sub(u, e) log.Add("click " & u.Col & u.Row)
        AddHandler wall.UnitMouseDown, Sub(u) log.Add("down " & u.Col & u.Row)
        AddHandler wall.UnitMouseDownMove, Sub(u) log.Add("move " & u.Col & u.Row)
        AddHandler wall.UnitMouseDownUp, Sub(u) log.Add("up " & u.Col & u.Row)
        Mouse(wall, "OnMouseDown", wall.UnitAt(0, 0))
        ' A move that stays on the pressed unit is not logged. Only entering another unit, here
        ' (1,1), is.
        Mouse(wall, "OnMouseMove", wall.UnitAt(0, 0))
        Mouse(wall, "OnMouseMove", wall.UnitAt(1, 1))
        Mouse(wall, "OnMouseUp", wall.UnitAt(1, 1))
        ' After the release, moving over (0,1) logs nothing.
        Mouse(wall, "OnMouseMove", wall.UnitAt(0, 1))
        Mouse(wall, "OnMouseClick", wall.UnitAt(1, 0))
        ' A drag released in the strip below the units ends too.
        wall.TargetAR = 2
        Mouse(wall, "OnMouseDown", wall.UnitAt(0, 0))
        Mouse(wall, "OnMouseUp", New Point(wall.Width - 5, wall.Height - 5))
        Mouse(wall, "OnMouseMove", wall.UnitAt(1, 1))
        ' And one released beside the wall, outside the container.
        Mouse(wall, "OnMouseDown", wall.UnitAt(0, 0))
        Mouse(wall, "OnMouseUp", New Point(wall.Width + 50, 5))
        Mouse(wall, "OnMouseMove", wall.UnitAt(1, 1))
        ' Neither of the last two releases hits a unit, so each logs no up, and neither following
        ' move is logged.
        Assert.Equal({"down 00", "move 11", "up 11", "click 10", "down 00", "down 00"}, log)
    End Sub

    <Fact>
    Public Sub OverrideWallSetupCopiesValidIDs()
        Dim wall As VideoWallControl = ShowWall()
        wall.SetID(0, 0, "A1", False)
        wall.SetID(1, 0, "Q9", False)
        wall.SetID(0, 1, "B2", False)
        Dim matrix As New ClarityLibrary.ClarityMatrix
        Assert.True(wall.OverrideWallSetup(matrix))
        Assert.Equal(2, matrix.Cols)
        ' Q9 is left out of IDList, while A1 and B2 are kept in order.
        Assert.Equal("A1,B2", matrix.IDList)
    End Sub

    <Fact>
    Public Sub UnitShowsSelectionAndScalesItsLabel()
        ' The constructor takes column 1 and row 2, which the wall-position text later shows as
        ' 2,3.
        Dim unit As New VideoUnitControl(1, 2) With {.Size = New Size(200, 100), .ID = "C3"}
        unit.Selected = True
        Assert.Equal(unit.SelectedBorderColor, unit.BackColor)
        unit.SelectedBorderColor = Color.Red
        ' Changing the color while the unit is selected recolors it at once.
        Assert.Equal(Color.Red, unit.BackColor)
        unit.Selected = False
        Assert.Equal(Color.LightGray, unit.BackColor)
        Assert.Equal("C3", unit.Text)
        unit.SetTextToWallPosition()
        Assert.Equal("2,3", unit.Text)
        Dim label As Control = unit.Controls.Find("lblID", False).Single()
        Assert.Equal(42, CInt(label.Font.Size))
        unit.Size = New Size(60, 200)
        ' The label shrinks with the narrower width even though the unit grew taller.
        Assert.Equal(22, CInt(label.Font.Size))
    End Sub
End Class
