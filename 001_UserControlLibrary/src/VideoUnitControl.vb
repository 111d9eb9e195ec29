Public Class VideoUnitControl

    Dim m_SelectedBorderColor As Color = Color.AliceBlue
    Dim m_SelectedLabelColor As Color = Color.Cornsilk
    Dim m_Selected As Boolean
    Dim m_Col As Integer
    Dim m_Row As Integer
    Dim m_ID As String = ""
    Dim m_ShowID As Boolean

    ' Add a blank constructor to allow the .NET IDE to accurately render the control in the forms designer.
    Private Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        m_Col = -1
        m_Row = -1

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    Sub New(ByVal c As Integer, ByVal r As Integer)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        m_Col = c
        m_Row = r

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Property ID As String
        Get
            Return m_ID
        End Get
        Set(value As String)
            m_ID = value
            ' Setting ID always switches the label to the ID, even while the wall position is
            ' showing.
            SetTextToID()
        End Set
    End Property


    Public ReadOnly Property Col() As Integer
        Get
            Return m_Col
        End Get

    End Property


    Public ReadOnly Property Row() As Integer
        Get
            Return m_Row
        End Get

    End Property


    ''' <summary>
    ''' This is one-based for display, so the designer constructor's -1 gives 0.
    ''' </summary>
    Public ReadOnly Property WallCol() As Integer
        Get
            Return m_Col + 1
        End Get

    End Property


    Public ReadOnly Property WallRow() As Integer
        Get
            Return m_Row + 1
        End Get

    End Property


    Public Overrides Property Text() As String
        Get
            Return lblID.Text
        End Get
        Set(ByVal value As String)
            lblID.Text = value
        End Set
    End Property


    Public Property SelectedBorderColor() As Color
        Get
            Return m_SelectedBorderColor
        End Get

        Set(ByVal c As System.Drawing.Color)
            m_SelectedBorderColor = c
            ' While the tile is not selected, the colour is only stored and takes effect on the
            ' next selection.
            If m_Selected Then BackColor = m_SelectedBorderColor
        End Set

    End Property


    Public Property SelectedLabelColor() As Color
        Get
            Return m_SelectedLabelColor
        End Get

        Set(ByVal c As System.Drawing.Color)
            m_SelectedLabelColor = c
            If m_Selected Then lblID.BackColor = m_SelectedLabelColor
        End Set

    End Property


    ' The Selected property gets or sets the selection state of the VideoUnitControl
    ' When the VideoUnitControl is selected, its border changes color to the SelectedBorderColor
    ' When not selected, it is GRAY
    Public Property Selected() As Boolean
        Get
            Return m_Selected
        End Get

        Set(ByVal s As Boolean)

            m_Selected = s

            ' Set the border type and color accordingly
            BackColor = IIf(m_Selected = True, m_SelectedBorderColor, Color.LightGray)
            lblID.BackColor = IIf(m_Selected = True, m_SelectedLabelColor, Color.White)

        End Set

    End Property

    Sub SetTextToID()
        lblID.Text = ID
        m_ShowID = True
    End Sub

    Sub SetTextToWallPosition()
        lblID.Text = WallCol.ToString() + "," + WallRow.ToString()
        m_ShowID = False
    End Sub

    Private Sub VideoUnitControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        On Error GoTo Recover

        Dim xOffset As Integer
        Dim yOffset As Integer
        Dim smallerDimension As Integer
        Dim largerDimension As Integer

        ' Wide tiles size the square label from the height and tall ones from the width, leaving 8
        ' pixels on each side of the shorter axis. A height of zero raises no exception here,
        ' because Double division yields infinity or NaN.
        If Width / Height >= 1 Then
            largerDimension = Height - 16
            smallerDimension = largerDimension
        Else
            smallerDimension = Width - 16
            largerDimension = smallerDimension
        End If

        ' For the default 207 by 98 tile the side is 82, the offsets are 62 (62.5 rounds to even)
        ' and 8, and the font is 41 pixels.
        xOffset = (Width - smallerDimension) / 2
        yOffset = (Height - largerDimension) / 2
        lblID.SetBounds(xOffset, yOffset, smallerDimension, largerDimension)

        ' A side of zero or less makes the Font constructor throw, so the old font stays and
        ' Recover ends the handler. A replaced font is disposed.
        Dim oldFont As Font = lblID.Font
        lblID.Font = New Font(oldFont.FontFamily, smallerDimension / 2, FontStyle.Bold, GraphicsUnit.Pixel)
        oldFont.Dispose()

Recover:
    End Sub

End Class
