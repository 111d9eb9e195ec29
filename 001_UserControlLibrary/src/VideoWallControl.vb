''' <summary>
''' Lays out a grid of VideoUnitControl cells, at most 256 of them, inside the control and keeps
''' them in a two-dimensional array indexed column first, then row. ReDimControlsArray builds or
''' resizes the grid, reusing cells that still fit and disposing the rest. LayoutControls
''' repositions the existing cells when the control resizes or TargetAR changes, and both size cells
''' through CalculateControlSize. The selection, ID and navigation helpers read and set state on the
''' cells, with NextSelected and NextUnit walking the grid row by row. Mouse input lands on the
''' overlay control kept in front of the cells, and its handlers hit-test the cells and re-raise the
''' input as unit events, sharing a drag state across down, move and up.
''' </summary>
Public Class VideoWallControl

    ''' <summary>
    ''' Each unit event is raised only by the overlay mouse handlers below, after a hit test finds
    ''' the cell under the pointer.
    ''' </summary>
    Public Event UnitMouseClick(ByVal unit As VideoUnitControl, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event UnitMouseDown(ByVal unit As VideoUnitControl)
    Public Event UnitMouseDownMove(ByVal unit As VideoUnitControl)
    Public Event UnitMouseDownUp(ByVal unit As VideoUnitControl)
    Public Event Cleared()

    ''' <summary>
    ''' Dimension 0 is the column and dimension 1 the row, so every access reads m_aUnits(c, r). It
    ''' stays Nothing until the first successful ReDimControlsArray.
    ''' </summary>
    Private m_aUnits(,) As VideoUnitControl
    Private Const ROW_DIMENSION As Integer = 1
    Private Const COL_DIMENSION As Integer = 0

    Private m_targetAR As Single

    ''' <summary>
    ''' Aspect-ratio locking applies only for targets from 0.5 to 2.5 inclusive. Any other value,
    ''' including the default 0, lets cells stretch to fill the control.
    ''' </summary>
    Public ReadOnly Property ConstrainAR() As Boolean
        Get
            Return (m_targetAR >= 0.5) And (m_targetAR <= 2.5)
        End Get
    End Property

    ''' <summary>
    ''' Setting the value re-lays out the existing cells at once, with no rebuild of the grid.
    ''' </summary>
    Public Property TargetAR() As Single
        Get
            Return Me.m_targetAR
        End Get
        Set(ByVal value As Single)
            m_targetAR = value
            LayoutControls()
        End Set
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return Me.Rows * Me.Cols
        End Get
    End Property

    ''' <summary>
    ''' Any failure reading the bounds jumps to UseDefault, so an absent grid reports 0 rows.
    ''' </summary>
    Public ReadOnly Property Rows() As Integer
        Get
            On Error GoTo UseDefault
            If Me.m_aUnits IsNot Nothing Then
                Return Me.m_aUnits.GetUpperBound(VideoWallControl.ROW_DIMENSION) + 1
            End If
UseDefault:
            Return 0
        End Get
    End Property

    Public ReadOnly Property Cols() As Integer
        Get
            On Error GoTo UseDefault
            If Me.m_aUnits IsNot Nothing Then
                Return Me.m_aUnits.GetUpperBound(VideoWallControl.COL_DIMENSION) + 1
            End If
UseDefault:
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Returns -1 rather than 0 when the count fails, for example when no grid exists yet and the
    ''' For Each over Nothing raises an error.
    ''' </summary>
    Public ReadOnly Property SelectedCount() As Integer
        Get
            On Error GoTo UseDefault

            Dim nSelectedCount As Integer = 0

            Dim unit As VideoUnitControl
            For Each unit In Me.m_aUnits
                If unit.Selected Then
                    nSelectedCount += 1
                End If
            Next

            Return nSelectedCount
UseDefault:
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Resizing to 2x2 keeps the surviving top-left cells along with their old IDs, so the IDs are
    ''' cleared and redisplayed afterwards.
    ''' </summary>
    Public Sub Clear()
        Me.SetCxR(2, 2)

        Me.ClearIDs()
        Me.ShowID()

        RaiseEvent Cleared()
    End Sub

    ''' <summary>
    ''' With an argument, only IDs beginning with that prefix are blanked, which lets one call clear
    ''' a whole group or a single unit. With no argument, every ID is blanked.
    ''' </summary>
    Public Sub ClearIDs(Optional ByVal sGroupOrUnitID As String = "")
        Dim unit As VideoUnitControl
        For Each unit In Me.m_aUnits
            If sGroupOrUnitID <> "" Then
                If unit.ID.StartsWith(sGroupOrUnitID) Then
                    unit.ID = ""
                End If
            Else
                unit.ID = ""
            End If
        Next
    End Sub

    Public Sub ClearSelection()
        Dim ctl As Control
        For Each ctl In Me.Controls
            If TypeOf ctl Is VideoUnitControl Then
                CType(ctl, VideoUnitControl).Selected = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the grid size and IDs are copied, and Selected state is left untouched. The loop bounds
    ''' come from this wall after SetCxR, so a size rejected by ReDimControlsArray leaves the old
    ''' size in force.
    ''' </summary>
    Public Sub Copy(ByVal fromWall As VideoWallControl)
        Me.SetCxR(fromWall.Cols, fromWall.Rows)

        Dim r As Integer
        Dim c As Integer
        For r = 0 To Me.Rows - 1
            For c = 0 To Me.Cols - 1
                Me.m_aUnits(c, r).ID = fromWall.UnitAt(c, r).ID
            Next
        Next
    End Sub

    ''' <summary>
    ''' Scans row-major from the cell after fromUnit, or from (0,0) when fromUnit is Nothing. For
    ''' example, with 3 columns and fromUnit at (2,0), the scan wraps to (0,1).
    ''' </summary>
    Public Function NextSelected(ByVal fromUnit As VideoUnitControl) As VideoUnitControl
        Dim nNextRow As Integer
        Dim nNextCol As Integer

        If fromUnit Is Nothing Then
            nNextRow = 0
            nNextCol = 0
        Else
            nNextRow = fromUnit.Row

            nNextCol = fromUnit.Col + 1
            If nNextCol >= Me.Cols Then
                nNextRow += 1

                nNextCol = 0
            End If
        End If

        Dim r As Integer
        Dim c As Integer
        For r = nNextRow To Me.Rows - 1
            For c = nNextCol To Me.Cols - 1
                If Me.m_aUnits(c, r).Selected Then
                    Return Me.m_aUnits(c, r)
                End If
            Next c

            ' The start column applies only to the first scanned row, and later rows begin at
            ' column 0.
            nNextCol = 0
        Next r

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the row-major successor of fromUnit. Stepping past the last cell indexes outside the
    ''' array and falls to UseDefault. For example, on a 2x2 wall from (1,1) the target (0,2) does
    ''' not exist, so the result is Nothing.
    ''' </summary>
    Public Function NextUnit(ByVal fromUnit As VideoUnitControl) As VideoUnitControl
        Dim nNextRow As Integer
        Dim nNextCol As Integer

        On Error GoTo UseDefault
        If fromUnit Is Nothing Then
            nNextRow = 0
            nNextCol = 0
        Else
            nNextRow = fromUnit.Row

            nNextCol = fromUnit.Col + 1
            If nNextCol >= Me.Cols Then
                nNextRow += 1

                nNextCol = 0
            End If
        End If

        Return Me.m_aUnits(nNextCol, nNextRow)
UseDefault:
        Return Nothing
    End Function

    ''' <summary>
    ''' Pushes this wall's size onto the matrix, clears its IDs, then copies only the IDs the matrix
    ''' accepts before calling SetIDsFromGeometry. Any error along the way returns False.
    ''' </summary>
    Public Function OverrideWallSetup(ByVal clarMatrix As ClarityLibrary.ClarityMatrix) As Boolean
        On Error GoTo UseDefault
        clarMatrix.SetCxR(Me.Cols, Me.Rows)
        clarMatrix.ClearIDs()

        Dim r As Integer
        Dim c As Integer
        Dim sID As String
        For r = 0 To Me.Rows - 1
            For c = 0 To Me.Cols - 1
                sID = Me.UnitAt(c, r).ID
                If ClarityLibrary.ClarityMatrix.ValidMatrixID(sID) Then
                    clarMatrix.SetID(c, r, sID)
                End If
            Next
        Next

        clarMatrix.SetIDsFromGeometry()

        Return True
UseDefault:
        Return False
    End Function

    ''' <summary>
    ''' Selects the rectangle spanned by the two units in any direction and deselects everything
    ''' else. If either unit is Nothing, only the other is selected.
    ''' </summary>
    Public Function SelectRange(ByVal fromUnit As VideoUnitControl, ByVal toUnit As VideoUnitControl) As Integer
        If ((fromUnit Is Nothing) Or (toUnit Is Nothing)) Then
            Me.ClearSelection()

            If fromUnit IsNot Nothing Then
                fromUnit.Selected = True
                Return 1
            ElseIf toUnit IsNot Nothing Then
                toUnit.Selected = True
                Return 1
            Else
                Return 0
            End If
        ElseIf fromUnit Is toUnit Then
            Me.ClearSelection()

            fromUnit.Selected = True
            Return 1
        End If

        ' Corners are normalised. For example, from (1,0) to (0,2) gives rows 0 to 2 and columns 0
        ' to 1, which selects 6 cells and returns 6.
        Dim nMinRow As Integer
        Dim nMinCol As Integer
        Dim nMaxRow As Integer
        Dim nMaxCol As Integer
        If fromUnit.Row < toUnit.Row Then
            nMinRow = fromUnit.Row
            nMaxRow = toUnit.Row
        Else
            nMinRow = toUnit.Row
            nMaxRow = fromUnit.Row
        End If
        If fromUnit.Col < toUnit.Col Then
            nMinCol = fromUnit.Col
            nMaxCol = toUnit.Col
        Else
            nMinCol = toUnit.Col
            nMaxCol = fromUnit.Col
        End If

        Dim nSelectedCount As Integer = 0

        Dim r As Integer
        Dim c As Integer
        Dim bSelected As Boolean
        For r = 0 To Me.Rows - 1
            For c = 0 To Me.Cols - 1
                bSelected = (r >= nMinRow) And (r <= nMaxRow) And (c >= nMinCol) And (c <= nMaxCol)
                Me.m_aUnits(c, r).Selected = bSelected

                If bSelected Then
                    nSelectedCount += 1
                End If
            Next
        Next

        Return nSelectedCount
    End Function

    ''' <summary>
    ''' Sizes whose cell count is 0 or below, or above 256, are ignored without error.
    ''' </summary>
    Public Sub SetCxR(ByVal c As Integer, ByVal r As Integer)
        Me.ReDimControlsArray(c, r)
    End Sub

    Public Sub SetID(ByVal c As Integer, ByVal r As Integer, ByVal sID As String, ByRef bCancel As Boolean)
        Me.UnitAt(c, r).ID = sID
    End Sub

    Public Sub ShowID()
        Dim ctl As Control
        For Each ctl In Me.Controls
            If TypeOf ctl Is VideoUnitControl Then
                CType(ctl, VideoUnitControl).SetTextToID()
            End If
        Next
    End Sub

    Public Sub ShowWallPosition()
        Dim ctl As Control
        For Each ctl In Me.Controls
            If TypeOf ctl Is VideoUnitControl Then
                CType(ctl, VideoUnitControl).SetTextToWallPosition()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Coordinates outside the grid, or an absent grid, yield Nothing instead of an exception.
    ''' </summary>
    Public Function UnitAt(ByVal c As Integer, ByVal r As Integer) As VideoUnitControl
        On Error GoTo UseDefault
        Return Me.m_aUnits(c, r)
UseDefault:
        Return Nothing
    End Function

    Private Sub ReDimControlsArray(ByVal newCols As Integer, ByVal newRows As Integer)
        '*** assume control hasn't been rotated ***
        Dim nCount As Integer = newCols * newRows
        If nCount <= 0 Then
            Exit Sub
        ElseIf nCount > 256 Then
            Exit Sub
        End If

        ' Until the assignment at the end of this method, Cols and Rows still describe the old
        ' array, and the reuse and removal tests below depend on that.
        Dim newUnits(newCols - 1, newRows - 1) As VideoUnitControl


        Dim nWidth As Integer
        Dim nHeight As Integer
        Me.CalculateControlSize(newCols, newRows, nWidth, nHeight)

        Dim unit As VideoUnitControl
        Dim nLeft As Integer
        Dim nTop As Integer
        Dim c As Integer
        Dim r As Integer
        For r = 0 To newRows - 1
            For c = 0 To newCols - 1
                '*** find/create new unit ***
                If c < Me.Cols And r < Me.Rows Then
                    unit = Me.m_aUnits(c, r)
                Else
                    unit = New VideoUnitControl(c, r)
                    Me.Controls.Add(unit)
                End If

                unit.TabStop = False
                unit.SetBounds(nLeft, nTop, nWidth, nHeight)

                newUnits(c, r) = unit
                nLeft += nWidth
            Next

            nTop += nHeight
            nLeft = 0
        Next


        '*** remove unwanted old units ***
        If (Me.Cols > newCols) Or (Me.Rows > newRows) Then
            For r = 0 To Me.Rows - 1
                For c = 0 To Me.Cols - 1
                    If (c >= newCols) Or (r >= newRows) Then
                        Me.Controls.Remove(Me.m_aUnits(c, r))
                        Me.m_aUnits(c, r).Dispose()
                    End If
                Next
            Next
        End If

        Me.m_aUnits = newUnits

        ' Newly added cells would otherwise sit above the overlay and take the mouse events the
        ' overlay handlers depend on.
        Me.overlay.BringToFront()
    End Sub

    ''' <summary>
    ''' Repositions the existing cells without creating or removing any, and Nothing entries are
    ''' skipped.
    ''' </summary>
    Private Sub LayoutControls()
        Dim nWidth As Integer
        Dim nHeight As Integer
        Me.CalculateControlSize(Me.Cols, Me.Rows, nWidth, nHeight)

        Dim lTop As Integer = 0
        Dim lLeft As Integer
        Dim r As Integer
        Dim c As Integer
        For r = 0 To Me.Rows - 1
            For c = 0 To Me.Cols - 1
                If Me.m_aUnits(c, r) IsNot Nothing Then
                    With Me.m_aUnits(c, r)
                        .Left = lLeft
                        .Top = lTop
                        .Height = nHeight
                        .Width = nWidth
                    End With
                End If

                lLeft += nWidth
            Next
            lTop += nHeight
            lLeft = 0
        Next
    End Sub

    ''' <summary>
    ''' With locking on, cells of ratio TargetAR fill whichever axis binds first. Example: a 400x400
    ''' control with 2 columns and 1 row at TargetAR 1.5 gives a grid ratio of 3, which is at least
    ''' 1, so width is 200 and height is 200/1.5+0.5, rounded to 134. Otherwise each axis is split
    ''' by integer division, and the remainder pixels are left at the right and bottom.
    ''' </summary>
    Private Sub CalculateControlSize(ByVal nCols As Integer, ByVal nRows As Integer, ByRef widthPels As Integer, ByRef heightPels As Integer)
        '*** assume no rotation ***
        If (nCols > 0) And (nRows > 0) Then
            If Me.ConstrainAR Then
                Dim ctlAR As Single
                ctlAR = CSng(Me.Width) / CSng(Me.Height)
                If (CSng(nCols) / CSng(nRows)) * Me.TargetAR >= ctlAR Then
                    widthPels = Me.Width \ nCols
                    heightPels = widthPels / Me.TargetAR + 0.5
                Else
                    heightPels = Me.Height \ nRows
                    widthPels = heightPels * Me.TargetAR + 0.5
                End If
            Else
                widthPels = Me.Width \ nCols
                heightPels = Me.Height \ nRows
            End If
        End If
    End Sub

    Private Sub VideoWallControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Every wall starts as a 2x2 grid.
        Me.ReDimControlsArray(2, 2)
    End Sub

    Private Sub VideoWallControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Skips the layout until a grid exists.
        If Me.Cols > 0 And Me.Rows > 0 Then
            Me.LayoutControls()
        End If
    End Sub


    ''' <summary>
    ''' The overlay covers the cells, so the click point is tested against each cell's Bounds and
    ''' only the first matching cell is reported.
    ''' </summary>
    Private Sub overlay_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles overlay.MouseClick
        Dim ctl As Control
        For Each ctl In Me.Controls
            If TypeOf ctl Is VideoUnitControl Then
                Dim unit As VideoUnitControl = CType(ctl, VideoUnitControl)
                If unit.Bounds.Contains(e.Location) Then
                    RaiseEvent UnitMouseClick(unit, e)
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Drag state shared by the overlay down, move and up handlers. It is set only when a press
    ''' lands on a cell.
    ''' </summary>
    Private s_bMouseDown As Boolean
    Private s_LastMouseDownUnit As VideoUnitControl
    Private Sub overlay_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles overlay.MouseDown
        Dim ctl As Control
        For Each ctl In Me.Controls
            If TypeOf ctl Is VideoUnitControl Then
                Dim unit As VideoUnitControl = CType(ctl, VideoUnitControl)
                If unit.Bounds.Contains(e.Location) Then
                    Me.s_bMouseDown = True
                    Me.s_LastMouseDownUnit = unit

                    RaiseEvent UnitMouseDown(unit)
                    Exit Sub
                End If
            End If
        Next
    End Sub

    Private Sub overlay_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles overlay.MouseMove
        If Me.s_bMouseDown Then
            Dim ctl As Control
            For Each ctl In Me.Controls
                If TypeOf ctl Is VideoUnitControl Then
                    Dim unit As VideoUnitControl = CType(ctl, VideoUnitControl)
                    If unit.Bounds.Contains(e.Location) Then
                        ' The event fires once per cell entered. Moving within the same cell, or
                        ' over a point that hits no cell, raises nothing and keeps the last cell.
                        If unit IsNot Me.s_LastMouseDownUnit Then
                            Me.s_LastMouseDownUnit = unit

                            RaiseEvent UnitMouseDownMove(unit)
                            Exit Sub
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub overlay_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles overlay.MouseUp
        ' A release is reported only when the press began on a cell.
        If Me.s_bMouseDown Then
            Dim ctl As Control
            ' Every release ends the drag; UnitMouseDownUp is raised only for a unit.
            Me.s_bMouseDown = False
            Me.s_LastMouseDownUnit = Nothing

            For Each ctl In Me.Controls
                If TypeOf ctl Is VideoUnitControl Then
                    Dim unit As VideoUnitControl = CType(ctl, VideoUnitControl)
                    If unit.Bounds.Contains(e.Location) Then
                        RaiseEvent UnitMouseDownUp(unit)
                        Exit Sub
                    End If
                End If
            Next
        End If
    End Sub
End Class
