' Stand-in for Microsoft.VisualBasic.PowerPacks (ShapeContainer, Shape, RectangleShape), which is
' not to be had here. Only the members the wall control uses. The container covers its parent and
' is see-through: it paints the controls beneath it, then its shapes, and hands mouse events to
' the topmost shape under the pointer (a release to the shape that was pressed), in the
' container's (= the parent's) coordinates.
Namespace Microsoft.VisualBasic.PowerPacks

    Public Class ShapeContainer
        Inherits UserControl

        Public ReadOnly Shapes As New ShapeCollection(Me)
        Private m_lastSize As Size
        Private m_pressed As Shape

        Public Sub New()
            Dock = DockStyle.Fill
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        End Sub

        Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
            MyBase.OnParentChanged(e)
            If Parent IsNot Nothing Then AddHandler Parent.ControlAdded, AddressOf Sibling_Added
        End Sub

        Private Sub Sibling_Added(ByVal sender As Object, ByVal e As ControlEventArgs)
            Watch(e.Control)
        End Sub

        ' Whatever beneath repaints shows through, so repaint with it.
        Private Sub Watch(ByVal ctl As Control)
            If ctl Is Me Then Exit Sub
            AddHandler ctl.Invalidated, AddressOf Sibling_Invalidated
            For Each child As Control In ctl.Controls
                Watch(child)
            Next
        End Sub

        Private Sub Sibling_Invalidated(ByVal sender As Object, ByVal e As InvalidateEventArgs)
            Invalidate()
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            Dim dw As Integer = Width - m_lastSize.Width
            Dim dh As Integer = Height - m_lastSize.Height
            m_lastSize = Size
            For Each s As Shape In Shapes
                s.FollowAnchor(dw, dh)
            Next
            MyBase.OnResize(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            If Parent Is Nothing Then
                MyBase.OnPaintBackground(e)
                Exit Sub
            End If
            e.Graphics.Clear(Parent.BackColor)
            ' Bottom-most first, each at its place relative to this container.
            For i As Integer = Parent.Controls.Count - 1 To Parent.Controls.GetChildIndex(Me) + 1 Step -1
                Dim ctl As Control = Parent.Controls(i)
                DrawControl(e.Graphics, ctl, New Point(ctl.Left - Left, ctl.Top - Top))
            Next
        End Sub

        ' A control and then its children, each bottom-most first.
        Private Shared Sub DrawControl(ByVal g As Graphics, ByVal ctl As Control, ByVal at As Point)
            If Not ctl.Visible OrElse ctl.Width <= 0 OrElse ctl.Height <= 0 Then Exit Sub
            Using bmp As New Bitmap(ctl.Width, ctl.Height)
                ctl.DrawToBitmap(bmp, New Rectangle(Point.Empty, ctl.Size))
                g.DrawImage(bmp, at)
            End Using
            For i As Integer = ctl.Controls.Count - 1 To 0 Step -1
                Dim child As Control = ctl.Controls(i)
                DrawControl(g, child, New Point(at.X + child.Left, at.Y + child.Top))
            Next
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            For Each s As Shape In Shapes
                s.Draw(e.Graphics)
            Next
        End Sub

        Private Function ShapeAt(ByVal p As Point) As Shape
            For i As Integer = Shapes.Count - 1 To 0 Step -1
                If Shapes(i).Bounds.Contains(p) Then Return Shapes(i)
            Next
            Return Nothing
        End Function

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            m_pressed = ShapeAt(e.Location)
            If m_pressed IsNot Nothing Then m_pressed.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim s As Shape = ShapeAt(e.Location)
            If s IsNot Nothing Then s.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            ' Like a control, the shape that was pressed gets the release, wherever it is.
            Dim s As Shape = If(m_pressed, ShapeAt(e.Location))
            m_pressed = Nothing
            If s IsNot Nothing Then s.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Dim s As Shape = ShapeAt(e.Location)
            If s IsNot Nothing Then s.OnMouseClick(e)
        End Sub
    End Class

    Public Class ShapeCollection
        Inherits List(Of Shape)

        Private ReadOnly m_owner As ShapeContainer

        Friend Sub New(ByVal owner As ShapeContainer)
            m_owner = owner
        End Sub

        Public Overloads Sub AddRange(ByVal shapes() As Shape)
            For Each s As Shape In shapes
                s.Parent = m_owner
            Next
            MyBase.AddRange(shapes)
            m_owner.Invalidate()
        End Sub
    End Class

    Public MustInherit Class Shape
        Public Event MouseClick As MouseEventHandler
        Public Event MouseDown As MouseEventHandler
        Public Event MouseMove As MouseEventHandler
        Public Event MouseUp As MouseEventHandler

        Public Property Parent As ShapeContainer
        Public Property Name As String
        Public Property Anchor As AnchorStyles = AnchorStyles.Top Or AnchorStyles.Left
        Public Property BorderColor As Color = Color.Black
        Public Property BorderStyle As DashStyle = DashStyle.Solid
        Public Property BackColor As Color = Color.Transparent
        Public Property Location As Point
        Public Property Size As Size

        Public ReadOnly Property Bounds As Rectangle
            Get
                Return New Rectangle(Location, Size)
            End Get
        End Property

        ''' <summary>
        ''' Puts the shape above the other shapes, and its container above the parent's controls.
        ''' </summary>
        Public Sub BringToFront()
            If Parent Is Nothing Then Exit Sub
            Parent.Shapes.Remove(Me)
            Parent.Shapes.Add(Me)
            Parent.BringToFront()
            Parent.Invalidate()
        End Sub

        Friend Sub FollowAnchor(ByVal dw As Integer, ByVal dh As Integer)
            Dim l As Point = Location
            Dim s As Size = Size
            If (Anchor And AnchorStyles.Right) <> 0 Then
                If (Anchor And AnchorStyles.Left) <> 0 Then s.Width += dw Else l.X += dw
            End If
            If (Anchor And AnchorStyles.Bottom) <> 0 Then
                If (Anchor And AnchorStyles.Top) <> 0 Then s.Height += dh Else l.Y += dh
            End If
            Location = l
            Size = New Size(Math.Max(0, s.Width), Math.Max(0, s.Height))
        End Sub

        Friend MustOverride Sub Draw(ByVal g As Graphics)

        Friend Sub OnMouseClick(ByVal e As MouseEventArgs)
            RaiseEvent MouseClick(Me, e)
        End Sub
        Friend Sub OnMouseDown(ByVal e As MouseEventArgs)
            RaiseEvent MouseDown(Me, e)
        End Sub
        Friend Sub OnMouseMove(ByVal e As MouseEventArgs)
            RaiseEvent MouseMove(Me, e)
        End Sub
        Friend Sub OnMouseUp(ByVal e As MouseEventArgs)
            RaiseEvent MouseUp(Me, e)
        End Sub
    End Class

    Public Class RectangleShape
        Inherits Shape

        Friend Overrides Sub Draw(ByVal g As Graphics)
            Dim r As New Rectangle(Location, New Size(Size.Width - 1, Size.Height - 1))
            ' This stub fills any BackColor that has some opacity. The library's RectangleShape
            ' fills its BackColor only when BackStyle is Opaque, and BackStyle, which this stub
            ' lacks, is Transparent by default.
            If BackColor.A > 0 Then
                Using b As New SolidBrush(BackColor)
                    g.FillRectangle(b, r)
                End Using
            End If
            Using p As New Pen(BorderColor)
                ' Custom needs a dash pattern of its own; without one the line is drawn solid.
                If BorderStyle <> DashStyle.Custom Then p.DashStyle = BorderStyle
                g.DrawRectangle(p, r)
            End Using
        End Sub
    End Class
End Namespace
