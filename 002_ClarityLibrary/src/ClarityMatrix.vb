' Drives a matrix panel group through a MatrixDisplay and stores what it learns in the inherited
' Wall grid. Every display-wide query or setting first addresses the display as A1, then reads or
' writes named text fields. QueryLayoutSize must succeed before QueryIDs, because QueryIDs sizes
' the grid from the cached width and height and then asks for the unit at each cell. Route
' switches are set and read per quad through an index built from the quad's position and a route
' offset. The panel type is looked up on first use and cached.
Option Strict On
Option Explicit On
Option Infer On
Public Class ClarityMatrix : Inherits Wall
    Public Const A1 As String = "A1"
    ''' <summary>
    ''' Sentinel for an unknown layout side; 255 is above MAX_DIM, so a layout holding it never
    ''' passes IsLayoutValid.
    ''' </summary>
    Public Const INVALID As Int32 = 255
    Public Const MAX_DIM As Int32 = 64

    Public Shared Function ValidMatrixID(ByVal sID As String) As Boolean
        Return MatrixDisplay.ValidMatrixID(sID)
    End Function

    ''' <summary>
    ''' A failed read returns -1. A failed write is dropped without telling the caller.
    ''' </summary>
    Public Overrides Property BacklightIntensity() As Int32
        Get
            On Error GoTo FailedRead
            Me.DisplayAddress = A1 'display centric, no need for MatrixID param
            Return CInt(Display.GetField("BACKLIGHT.INTENSITY"))
FailedRead:
            Return -1
        End Get
        Set(ByVal value As Int32)
            On Error GoTo Leave
            Me.DisplayAddress = A1 'display centric, no need for MatrixID param
            Display.SetField("BACKLIGHT.INTENSITY", value.ToString())
Leave:
        End Set
    End Property

    ''' <summary>
    ''' Cached query results. Unknown and INVALID mean "not queried yet" or "last query failed".
    ''' </summary>
    Private s_MatrixType As PanelType = PanelType.Unknown
    Private s_LayoutHeight As Int32 = INVALID
    Private s_LayoutWidth As Int32 = INVALID

    Public Sub New()
        m_Display = New MatrixDisplay()
    End Sub

    ' Every Open* makes its display through here, so the matrix wall keeps a MatrixDisplay.
    Protected Overrides Sub MakeClarityDisplay()
        m_Display = New MatrixDisplay()
    End Sub

    Public ReadOnly Property LayoutHeight() As Int32
        Get
            Return s_LayoutHeight
        End Get
    End Property

    Public ReadOnly Property LayoutWidth() As Int32
        Get
            Return s_LayoutWidth
        End Get
    End Property

    Public ReadOnly Property IsLayoutValid() As Boolean
        Get
            ' Each side must be 1..64 and the cell count at most 64. So 8x8 passes, but 10x10
            ' fails on its 100 cells even though each side is in range.
            Return s_LayoutWidth > 0 And s_LayoutWidth <= MAX_DIM And _
                s_LayoutHeight > 0 And s_LayoutHeight <= MAX_DIM _
                AndAlso s_LayoutWidth * s_LayoutHeight <= MAX_DIM
        End Get
    End Property

    Public ReadOnly Property MatrixType() As PanelType
        Get
            ' The type is queried only while it is Unknown, so a failed query is retried on every
            ' read. Success needs an open connection and a recognised reply from some ID in m_IDs.
            If s_MatrixType = PanelType.Unknown Then Me.QueryAndRememberMatrixType()
            Return s_MatrixType
        End Get
    End Property
    Public Sub PauseMasterPolling(ByVal nPauseSeconds As Int32)
        On Error GoTo Leave
        Me.DisplayAddress = A1 'display centric, no need for MatrixID param
        ' A negative request is sent as 65535, the largest 16-bit value.
        If nPauseSeconds < 0 Then nPauseSeconds = 65535
        Display.SetField("POLL.PAUSE", nPauseSeconds.ToString())
Leave:
    End Sub

    Public Function QueryLayoutSize() As Boolean
        On Error GoTo bad
        Me.DisplayAddress = A1 'display centric, no need for MatrixID param
        ' Width is in the high byte and height in the low byte. For example v = 516 (0x0204) gives
        ' height 4 and width 2.
        Dim v As Int32 = CInt(Display.GetField("MATRIX.LAYOUT.SIZE"))
        s_LayoutHeight = v Mod 256
        s_LayoutWidth = v \ 256

        ' An out-of-range size falls through to bad, so both sides are reset to INVALID rather
        ' than kept.
        If IsLayoutValid() Then Return True

bad:
        s_LayoutHeight = INVALID
        s_LayoutWidth = INVALID
        Return False
    End Function

    Public Delegate Sub delegateSetID(ByVal c As Int32, ByVal r As Int32, _
            ByVal sID As String, ByRef bCancel As Boolean)

    ''' <summary>
    ''' The callback sees each valid ID before it is stored and may cancel. Cancelling returns False
    ''' with the IDs found so far already set. The result is True only if at least one cell held a
    ''' valid ID; an invalid layout or any error gives False.
    ''' </summary>
    Public Function QueryIDs(ByVal fSetID As delegateSetID) As Boolean
        On Error GoTo done
        If Me.IsLayoutValid() Then
            Dim nFound As Int32 = 0, bCancel As Boolean = False

            'intialize to NO panels
            Me.ClearIDs()

            'init size
            Me.SetCxR(s_LayoutWidth, s_LayoutHeight)


            'Query panels and memorize 
            Me.DisplayAddress = A1 'display centric, no need for MatrixID param
            Dim r, c As Int32
            For r = 0 To s_LayoutHeight - 1
                For c = 0 To s_LayoutWidth - 1
                    ' Column goes in the high byte and row in the low byte, the same packing as
                    ' MATRIX.LAYOUT.SIZE. For example, column 1, row 2 asks for unit 258.
                    Dim index As Int32 = c * 256 + r
                    Dim sID As String = Display.GetField("MATRIX.LAYOUT.UNIT.AT(" & index.ToString & ")")
                    If MatrixDisplay.ValidMatrixID(sID) Then
                        If fSetID IsNot Nothing Then
                            fSetID(c, r, sID, bCancel)
                            If bCancel Then Return False
                        End If
                        Me.SetID(c, r, sID)
                        nFound += 1
                    End If
                Next
            Next

            If nFound > 0 Then
                Me.SetIDsFromGeometry() 'assume 0,0 UL, 1,0 UR, 0,1 BL, etc.
                Return True
            End If
        End If
done:
        Return False
    End Function

    Public Overrides Function ValidWallID(ByVal sID As String) As Boolean
        Return MatrixDisplay.ValidMatrixID(sID)
    End Function

    ''' <summary>
    ''' Counts base-list entries that pass ValidMatrixID. An error gives 0 rather than a partial
    ''' count.
    ''' </summary>
    Public Function ValidIDCount() As Int32
        On Error GoTo done
        Dim nFound As Int32 = 0

        For Each s As String In MyBase.m_IDs
            If MatrixDisplay.ValidMatrixID(s) Then
                nFound += 1
            End If
        Next

        Return nFound
done:
        Return 0
    End Function
#Region "Matrix Quad targeted routes"

    ''' <summary>
    ''' Values are offsets added to a quad's base index: ExtLoop 0, Switch1 to Switch4 1 to 4,
    ''' LoopSelect 5, IntLoop 6.
    ''' </summary>
    Public Enum kTargRoute
        ExtLoop
        Switch1
        Switch2
        Switch3
        Switch4
        LoopSelect
        IntLoop
    End Enum

    ''' <summary>
    ''' Sends seven separate assignments. For the quad at position 1 in ValidQuadIDRange, Switch2
    ''' goes to switch 1*1024+2 = 1026. It returns False when the connection is closed or the ID is
    ''' not a quad. An error partway through also returns False, leaving the earlier switches
    ''' already written.
    ''' </summary>
    Public Function SetQuadRoute(ByVal sQuadID As String, ByVal nExtLoop As Int32, _
                ByVal nIntLoop As Int32, ByVal nSelLoop As Int32, ByVal nSwitch1 As Int32, _
                ByVal nSwitch2 As Int32, ByVal nSwitch3 As Int32, ByVal nSwitch4 As Int32) As Boolean
        On Error GoTo done

        If Me.DisplayConnectionIsOpen() Then
            Me.DisplayAddress = A1
            Const kQuadInc As Int32 = 4 * 256
            ' IndexOf alone would also match "BC" or an empty ID, so the ID must be one quad letter.
            Dim s As String, nQuadIndex As Int32 = MatrixDisplay.ValidQuadIDRange.IndexOf(sQuadID)
            If nQuadIndex >= 0 AndAlso MatrixDisplay.ValidQuadID(sQuadID) Then
                Dim nIndex As Int32 = nQuadIndex * kQuadInc
                Dim ix As Int32

                ix = nIndex + kTargRoute.ExtLoop
                s = "MATRIX.ROUTE.SWITCH(" & ix.ToString & ")=" & nExtLoop.ToString()
                Display.Send(s)
                ix = nIndex + kTargRoute.IntLoop
                s = "MATRIX.ROUTE.SWITCH(" & ix.ToString & ")=" & nIntLoop.ToString()
                Display.Send(s)
                ix = nIndex + kTargRoute.LoopSelect
                s = "MATRIX.ROUTE.SWITCH(" & ix.ToString & ")=" & nSelLoop.ToString()
                Display.Send(s)
                ix = nIndex + kTargRoute.Switch1
                s = "MATRIX.ROUTE.SWITCH(" & ix.ToString & ")=" & nSwitch1.ToString()
                Display.Send(s)
                ix = nIndex + kTargRoute.Switch2
                s = "MATRIX.ROUTE.SWITCH(" & ix.ToString & ")=" & nSwitch2.ToString()
                Display.Send(s)
                ix = nIndex + kTargRoute.Switch3
                s = "MATRIX.ROUTE.SWITCH(" & ix.ToString & ")=" & nSwitch3.ToString()
                Display.Send(s)
                ix = nIndex + kTargRoute.Switch4
                s = "MATRIX.ROUTE.SWITCH(" & ix.ToString & ")=" & nSwitch4.ToString()
                Display.Send(s)

                Return True
            End If
        End If
done:
        Return False
    End Function

    Public Function GetQuadRoute(ByVal sQuadID As String, ByRef nExtLoop As Int32, _
                ByRef nIntLoop As Int32, ByRef nSelLoop As Int32, ByRef nSwitch1 As Int32, _
                ByRef nSwitch2 As Int32, ByRef nSwitch3 As Int32, ByRef nSwitch4 As Int32) As Boolean
        ' Uses the same index scheme as SetQuadRoute, but reads. A non-numeric reply makes CInt
        ' throw, which returns False with the earlier ByRef outputs already overwritten.
        On Error GoTo done

        If Me.DisplayConnectionIsOpen() Then
            Me.DisplayAddress = A1
            Const kQuadInc As Int32 = 4 * 256
            Dim s As String, nQuadIndex As Int32 = MatrixDisplay.ValidQuadIDRange.IndexOf(sQuadID)
            If nQuadIndex >= 0 AndAlso MatrixDisplay.ValidQuadID(sQuadID) Then
                Dim nIndex As Int32 = nQuadIndex * kQuadInc
                Dim ix As Int32

                ix = nIndex + kTargRoute.ExtLoop
                s = Display.GetField("MATRIX.ROUTE.SWITCH(" & ix.ToString & ")")
                nExtLoop = CInt(s)
                ix = nIndex + kTargRoute.IntLoop
                s = Display.GetField("MATRIX.ROUTE.SWITCH(" & ix.ToString & ")")
                nIntLoop = CInt(s)
                ix = nIndex + kTargRoute.LoopSelect
                s = Display.GetField("MATRIX.ROUTE.SWITCH(" & ix.ToString & ")")
                nSelLoop = CInt(s)
                ix = nIndex + kTargRoute.Switch1
                s = Display.GetField("MATRIX.ROUTE.SWITCH(" & ix.ToString & ")")
                nSwitch1 = CInt(s)
                ix = nIndex + kTargRoute.Switch2
                s = Display.GetField("MATRIX.ROUTE.SWITCH(" & ix.ToString & ")")
                nSwitch2 = CInt(s)
                ix = nIndex + kTargRoute.Switch3
                s = Display.GetField("MATRIX.ROUTE.SWITCH(" & ix.ToString & ")")
                nSwitch3 = CInt(s)
                ix = nIndex + kTargRoute.Switch4
                s = Display.GetField("MATRIX.ROUTE.SWITCH(" & ix.ToString & ")")
                nSwitch4 = CInt(s)

                Return True
            End If
        End If
done:
        Return False
    End Function

#End Region

    'Querying memorizes the COLUMNS and ROWS of this panel group
    Public Overrides Sub SetCxR(ByVal nCols As Int32, ByVal nRows As Int32)
        On Error GoTo Leave
        'Set base class first so cols/rows is valid before assignment to layout width/height
        MyBase.SetCxR(nCols, nRows)
        ' The layout fields copy back whatever the base stored. An error in the base call leaves
        ' the previous layout in place.
        Me.s_LayoutWidth = MyBase.Cols
        Me.s_LayoutHeight = MyBase.Rows
Leave:
    End Sub

    Private Function QueryAndRememberMatrixType() As Boolean
        On Error GoTo bad

        If Me.DisplayConnectionIsOpen() Then
            Dim s As String, t As PanelType
            For Each s In m_IDs
                ' Readdresses the display to each panel in turn, so the display is left addressed
                ' at the last panel tried.
                m_Display.Address = s
                t = CType(CInt(m_Display.GetField("1416")), PanelType)

                ' The first panel whose reply lies strictly between Unknown and Invalid sets the
                ' type. Later panels are not asked.
                If t > PanelType.Unknown And t < PanelType.Invalid Then
                    s_MatrixType = t
                    Return True
                End If
            Next
        End If
bad:
        s_MatrixType = PanelType.Unknown
        Return False
    End Function

End Class
