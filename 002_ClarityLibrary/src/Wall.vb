' Models a display wall as a list of cube IDs, an optional column-by-row grid of those IDs, and a
' single Display object that carries every command. The ID list is filled by AddID, SetIDsFromText
' or SetIDsFromGeometry. Entries are checked with ValidWallID or with the current display's
' ValidDisplayID. Per-cube operations loop over the list and set Display.Address to each ID before
' each call, so the address is shared state and stays at the last ID touched; "**" is used for
' wall-wide commands. One of the Open methods must run first: it closes any earlier connection,
' creates the matching display type, sets its IO delay and opens it. The confirm, pattern and send
' methods check DisplayConnectionIsOpen before they act.
Imports System.Threading


Public Class Wall
    ' $Revision:   3.38.1.4  $
    ' ===========================================================================================================================
    '       I D entries are strings    e.g. "BL71"
    '       Adresses are subStrings of IDs     e.g. "71"
    ' ===========================================================================================================================
    Protected m_IDs() As String = {} ' A wall has a list of addresses (which is specifically formatted)
    ''' <summary>
    ''' Replaced by the SetDisplayType and Make methods, set to Nothing by DisplayConnectionClose,
    ''' and swapped for an LEDdisplay3021 wrapper by CheckForLEDproductType.
    ''' </summary>
    Protected m_Display As Display ' It also has a display
    ''' <summary>
    ''' Cached results of the product-type checks; once True, the checks return at once without
    ''' querying the cubes, until DisplayConnectionClose clears both flags.
    ''' </summary>
    Protected m_bConfirmedLEDwall As Boolean = False
    Protected m_bConfirmedMargay2wall As Boolean = False

    ' $Revision:   3.38  $
    ' --------------------------------------------------------------------------------------------------------------------------
    ' Cube wall coordinate system origin at upper left.
    Protected Const ROW_DIMENSION As Integer = 1
    Protected Const COL_DIMENSION As Integer = 0
    ''' <summary>
    ''' Indexed (column, row); it stays Nothing until SetCxR runs, and empty cells hold Nothing.
    ''' </summary>
    Protected m_aGeom(,) As String
    ''' <summary>
    ''' Filled by ConfirmField and GlobalSetAndConfirm with the IDs whose field did not match on the
    ''' last pass; it is empty when all matched.
    ''' </summary>
    Public UnconfirmedIDs() As String

    ''' <summary>
    ''' Rows is the size of the second dimension and Cols the size of the first, matching the
    ''' (column, row) indexing; e.g. SetCxR(4, 3) gives Cols = 4 and Rows = 3.
    ''' </summary>
    Public ReadOnly Property Rows() As Integer
        Get
            ' ---------------------------------------------------------------------------------------------------------------------------
            On Error GoTo Get_CloseErr

            If (Not m_aGeom Is Nothing) Then
                Rows = m_aGeom.GetUpperBound(ROW_DIMENSION) + 1
            Else
                Rows = 0
            End If
            Exit Property
            ' ---------------------------------------------------------------------------------------------------------------------------
Get_CloseErr:
            Rows = 0
        End Get
    End Property

    ' $Revision:   2.36  $
    ' ---------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Cols() As Integer
        Get
            ' ---------------------------------------------------------------------------------------------------------------------------
            On Error GoTo Get_CloseErr

            If (Not m_aGeom Is Nothing) Then
                Cols = m_aGeom.GetUpperBound(COL_DIMENSION) + 1
            Else
                Cols = 0
            End If
            Exit Property
            ' ---------------------------------------------------------------------------------------------------------------------------
Get_CloseErr:
            Cols = 0
        End Get
    End Property

    ' $Revision:   2.48.1.5  $
    ' ---------------------------------------------------------------------------------------------------------------------------
    Public Overridable Sub SetCxR(ByVal nCols As Integer, ByVal nRows As Integer)
        On Error GoTo SetCxR_Err
        ' Upper bounds are count minus one, so a count of zero gives an empty dimension; a
        ' negative count raises, the handler skips the assignment, and the old grid is kept.
        Dim s(nCols - 1, nRows - 1) As String

        ' This replaces the whole grid, so every ID placed earlier with SetID is discarded.
        m_aGeom = s

        GoTo SetCxR_NoErr
SetCxR_Err:
SetCxR_NoErr:
    End Sub

    ' $Revision:   2.5.1.0  $
    ' -------------------------------------------------------------------------------------------------------------
    'Setter for one element in the Geometry array
    Public Sub SetID(ByVal c As Integer, ByVal r As Integer, ByVal sID As String)
        ' Any error, such as an index outside the grid, a grid not yet created or no display, is
        ' ignored and leaves the cell unchanged.
        On Error GoTo SetID_Err

        ' A valid ID is first cleared from the cell where it already appears, so an ID sits in at
        ' most one cell. An invalid ID blanks the target cell instead of being stored.
        If (m_Display.ValidDisplayID(sID)) Then
            DeleteGeomID(sID) 'If already there,(we have a double entry) deleting one of the doubles 
            m_aGeom(c, r) = sID 'makes the Geometry look right because it deletes the double 
        Else
            m_aGeom(c, r) = Nothing  'Not checking to see if it is already there
        End If

        GoTo SetID_NoErr
SetID_Err:
SetID_NoErr:

    End Sub

    ' $Revision:   2.5.1.0  $
    ' ------------------------------------------------------------------------------------------------------------
    Private Sub DeleteGeomID(ByVal sID As String)
        ' Searches row by row and clears only the first cell equal to sID; SetID keeps each ID in
        ' one cell, so one match is enough.
        On Error GoTo DeleteGeomID_Err
        Dim r, c As Integer

        For r = 0 To Rows() - 1
            For c = 0 To Cols() - 1
                If (m_aGeom(c, r) = sID) Then
                    m_aGeom(c, r) = Nothing
                    Exit Sub
                End If
            Next
        Next

        GoTo DeleteGeomID_NoErr
DeleteGeomID_Err:
DeleteGeomID_NoErr:
    End Sub

    ' $Revision:   2.17.1.1  $
    ' -----------------------------------------------------------------------------------------------------------
    Public Property DisplayAddress() As String
        Get
            ' With no display, reading gives an empty string and writing is silently ignored.
            If (m_Display Is Nothing) Then
                DisplayAddress = ""
            Else
                DisplayAddress = m_Display.Address
            End If

        End Get
        Set(ByVal Value As String)
            If (Not m_Display Is Nothing) Then
                m_Display.Address = Value
            End If
        End Set
    End Property

    ' $Revision:   2.17  $
    ' ==========================================================================================================================
    Public ReadOnly Property Display() As Display
        Get
            ' ---------------------------------------------------------------------------------------------------------------------------
            Display = m_Display
        End Get
    End Property

    ' $Revision:   2.17  $
    ' ==========================================================================================================================
    Public ReadOnly Property ZenrazoDisplay() As ZenrazoDisplay
        Get
            ' ---------------------------------------------------------------------------------------------------------------------------
            On Error GoTo Get_CloseErr

            ' Typed view of the display: the display itself when it is of that type, otherwise
            ' Nothing.
            If TypeOf m_Display Is ZenrazoDisplay Then
                ZenrazoDisplay = m_Display
            Else
                ZenrazoDisplay = Nothing
            End If
            Exit Property
            ' ---------------------------------------------------------------------------------------------------------------------------
Get_CloseErr:
            ZenrazoDisplay = Nothing
        End Get
    End Property

    ' $Revision:   2.17  $
    ' ==========================================================================================================================
    Public ReadOnly Property ClarityDisplay() As ClarityDisplay
        Get
            ' ---------------------------------------------------------------------------------------------------------------------------
            On Error GoTo Get_CloseErr

            If TypeOf m_Display Is ClarityDisplay Then
                ClarityDisplay = m_Display
            Else
                ClarityDisplay = Nothing
            End If
            Exit Property
            ' ---------------------------------------------------------------------------------------------------------------------------
Get_CloseErr:
            ClarityDisplay = Nothing
        End Get
    End Property

    ' $Revision:   4.0.1.0  $
    ' ==========================================================================================================================
    Public Overridable ReadOnly Property Display3021() As LEDdisplay3021
        Get
            ' ---------------------------------------------------------------------------------------------------------------------------
            On Error GoTo Get_CloseErr
            Dim d3021 As LEDdisplay3021

            d3021 = TryCast(m_Display, LEDdisplay3021)
            ' CheckForLEDproductType installs the LEDdisplay3021 wrapper. For any other display
            ' type this cast raises, and the handler returns Nothing.
            Display3021 = CType(m_Display, LEDdisplay3021)
            Exit Property
            ' ---------------------------------------------------------------------------------------------------------------------------
Get_CloseErr:
            Display3021 = Nothing
        End Get
    End Property

    ' $Revision:   2.0  $
    ' --------------------------------------------------------------------------------------------------------------------------
    Public Property IDs() As String()
        Get
            Dim sList() As String

            ' Both accessors copy the array, so callers can't change the wall's list by editing
            ' the array they were given or passed in.
            sList = DirectCast(m_IDs.Clone(), String())

            IDs = sList
        End Get
        Set(ByVal Value As String())
            ' Assigning Nothing raises here, since there is no error handler in this setter.
            m_IDs = DirectCast(Value.Clone(), String())
        End Set
    End Property

    ' $Revision:   2.4  $
    ' ---------------------------------------------------------------------------------------------------------
    Public ReadOnly Property FirstID() As String
        Get
            On Error GoTo FirstID_Err

            ' Gives an empty string for an empty list; LastID below follows the same rule.
            If (m_IDs.Length > 0) Then
                FirstID = m_IDs(0)
            Else
                FirstID = ""
            End If

            Exit Property
FirstID_Err:
            FirstID = ""
        End Get
    End Property

    ' $Revision:   3.38  $
    ' ---------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property LastID() As String
        Get
            On Error GoTo LastID_Err

            If (m_IDs.Length > 0) Then
                LastID = m_IDs(m_IDs.Length - 1)
            Else
                LastID = ""
            End If

            Exit Property
LastID_Err:
            LastID = ""
        End Get
    End Property

    ' $Revision:   3.38  $
    ' ---------------------------------------------------------------------------------------------------------------
    ' Concatenate all the column IDs to generate a wall ID list.
    Public ReadOnly Property IDList(Optional ByVal sSeparator As String = ",") As String
        Get
            Dim nID As Integer
            Dim sList As String

            On Error GoTo IDList_Err

            ' Joins the IDs in list order; e.g. three IDs A, B and C with the default separator
            ' give "A,B,C", and an empty list gives "".
            If (m_IDs.Length > 0) Then
                sList = m_IDs(0)
                For nID = 1 To (m_IDs.Length - 1)
                    sList = sList & sSeparator & m_IDs(nID)
                Next
                IDList = sList
            Else
                IDList = ""
            End If

            Exit Property
IDList_Err:
            IDList = ""
        End Get
    End Property

    ' $Revision:   2.4  $
    ' ---------------------------------------------------------------------------------------------------------
    Public ReadOnly Property IDCount() As Integer
        Get
            On Error GoTo IDCount_Err

            IDCount = m_IDs.Length

            Exit Property
IDCount_Err:
            IDCount = 0
        End Get
    End Property

    ' $Revision:   2.0  $
    ' ------------------------------------------------------------------------------------------------------------
    Public Sub ClearIDs()
        On Error GoTo ClearIDs_Err

        ' An upper bound of -1 makes a zero-length array rather than Nothing, so Length, For Each
        ' and IDCount still work afterwards.
        ReDim m_IDs(-1)

        Exit Sub
ClearIDs_Err:

    End Sub

    ' $Revision:   3.38  $
    ' ---------------------------------------------------------------------------------------------------------------
    Public Sub AddID(ByVal sID As String)
        On Error GoTo AddID_Err

        ' Invalid IDs are dropped without notice, and duplicates are not checked, so the same ID
        ' can be added twice.
        If (ValidWallID(sID)) Then
            ' Grows the array by one: with 2 IDs this redims to upper bound 2 (length 3), and
            ' IDCount, now 3, puts the new ID at index 2.
            ReDim Preserve m_IDs(IDCount)
            m_IDs(IDCount - 1) = sID
        End If

        Exit Sub
AddID_Err:
    End Sub

    ' $Revision:   3.38  $
    ' -------------------------------------------------------------------------------------------------------------------
    Public Function ContainsID(ByVal sID As String) As Boolean
        On Error GoTo ContainsID_Err
        Dim sInpID As String
        Dim sWallID As String

        ' The match is case-insensitive, but an ID that fails ValidWallID is never reported as
        ' contained, even if it is in the list. The function returns False by default on no match
        ' or on error.
        If (ValidWallID(sID)) Then
            sInpID = sID.ToUpper
            For Each sWallID In m_IDs
                If (sInpID = sWallID.ToUpper) Then
                    ContainsID = True
                    Exit Function
                End If
            Next
        End If

        Exit Function
ContainsID_Err:
    End Function

    ' $Revision:   3.38  $
    ' -------------------------------------------------------------------------------------------------------------------
    Public Sub SetIDsFromText(ByVal sIDText As String)
        On Error GoTo SetIDsFromText_Err
        Dim sList() As String
        Dim nValid As Integer
        Dim nID As Integer

        ' Commas, spaces, carriage returns and line feeds all separate IDs, and runs of them
        ' produce no empty entries; e.g. "A, B" followed by a line break and "C" yields three
        ' entries.
        sList = sIDText.Split(New Char() {","c, " "c, Chr(13), Chr(10)}, StringSplitOptions.RemoveEmptyEntries)

        If (m_Display Is Nothing) Then
            ' This should make sure that if a Display has not yet been declared, everything passes, even ""
            nValid = sList.Length
        Else
            nValid = 0
            ' Entries rejected by the display's ValidDisplayID are blanked and not removed, so the
            ' copy loop below can skip them while keeping the order of the valid ones.
            For nID = 0 To UBound(sList)
                If (m_Display.ValidDisplayID(sList(nID))) Then
                    nValid += 1
                Else
                    sList(nID) = ""
                End If
            Next
        End If

        If (nValid > 0) Then
            ' The list is replaced and not appended to; nValid is reused as the write index while
            ' the non-empty entries are compacted.
            ReDim m_IDs(nValid - 1)
            nValid = 0
            For nID = 0 To UBound(sList)
                If (sList(nID).Length > 0) Then
                    m_IDs(nValid) = sList(nID)
                    nValid += 1
                End If
            Next
        Else
            ' Input with no valid IDs empties the list instead of leaving the old IDs in place.
            ClearIDs()
        End If

        Exit Sub
SetIDsFromText_Err:
        ErrorReport.ReportErr(Err.Number, "SetIDsFromText", Err.Description)
    End Sub

    ' $Revision:   3.38.1.0  $
    ' -------------------------------------------------------------------------------------------------------------------
    Public Sub SetIDsFromGeometry()
        On Error GoTo SetIDsFromGeometry_Err
        Dim nID As Integer
        Dim r, c As Integer

        ' Sized for the worst case where every cell holds a valid ID, then trimmed after the scan;
        ' an empty or missing grid gives an upper bound of -1, which is an empty array.
        ReDim m_IDs(Rows() * Cols() - 1)
        nID = 0
        For r = 0 To Rows() - 1
            For c = 0 To Cols() - 1
                ' Blank cells (Nothing) and invalid IDs are skipped; only ValidWallID is used
                ' here, not the display's check.
                If (ValidWallID(m_aGeom(c, r))) Then
                    m_IDs(nID) = m_aGeom(c, r)
                    nID = nID + 1
                End If
            Next
        Next
        ' Trims to the number actually found; with none found this is upper bound -1, an empty
        ' array.
        ReDim Preserve m_IDs(nID - 1)

        ' Sorting discards the grid's row and column order, so the list order no longer follows
        ' the wall layout.
        Array.Sort(m_IDs)

        Exit Sub
SetIDsFromGeometry_Err:
        ' Any failure during the rebuild leaves an empty ID list rather than a partly filled one.
        ClearIDs()
    End Sub

    ' $Revision:   3.38.1.5  $
    ' -------------------------------------------------------------------------------------------------------------
    Public Sub SortIDs()
        On Error GoTo SortIDsErr

        ' Sorts the list in place; any error is ignored.
        Array.Sort(m_IDs)

SortIDsErr:

    End Sub

    ' $Revision:   2.17  $
    ' --------------------------------------------------------------------------------------------------------------
    Public Sub DisplayConnectionClose()
        On Error GoTo CloseErr

        ' If ConnectionClose raises, execution jumps to the handler and m_Display is not set to
        ' Nothing, but the flags below are still reset on both paths.
        If (Not (m_Display Is Nothing)) Then
            m_Display.ConnectionClose()
            m_Display = Nothing
        End If
CloseErr:
        m_bConfirmedLEDwall = False ' This is reset any time the connection is closed because we don't know what display we are now connected to 
        m_bConfirmedMargay2wall = False
    End Sub

    ' $Revision:   3.38.1.0  $
    ' --------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property IsLEDwall() As Boolean
        Get
            ' --------------------------------------------------------------------------------------------------------
            IsLEDwall = m_bConfirmedLEDwall
        End Get
    End Property

    ' $Revision:   4.0.1.2  $
    ' --------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property IsMargay2wall() As Boolean
        Get
            ' --------------------------------------------------------------------------------------------------------
            IsMargay2wall = m_bConfirmedMargay2wall
        End Get
    End Property

    ' Revision:   2.15  
    ' --------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property DisplayConnectionIsOpen() As Boolean
        Get
            ' --------------------------------------------------------------------------------------------------------
            If (m_Display Is Nothing) Then
                DisplayConnectionIsOpen = False
            Else
                DisplayConnectionIsOpen = m_Display.ConnectionIsOpen()
            End If
        End Get
    End Property

    ' $Revision:   4.1  $
    ' --------------------------------------------------------------------------------------------------------------------------
    ' sNoResponseIDs receives a comma separated list of the IDs that did not respond
    ' when only some of the IDs responded
    ' Return value:
    '               0  if the connection is not open
    '               1  if all IDs gave a positive response
    '               2  if there was a mixture of positive and negative responses
    '               3  if none of the IDs gave a positive response
    Public Function ConfirmDisplayConnections(ByRef sNoResponseIDs As String, Optional ByRef sLastYesResponseID As String = "") As ConnectionState
        On Error GoTo ConfirmWallConnections_Err
        Dim sNoReply As String
        Dim nNoReply As Integer
        Dim nState As ConnectionState
        Dim sYesReply As String
        Dim sID As String

        sYesReply = ""
        ' With no open connection nothing is pinged, both ByRef outputs keep their values, and the
        ' result is kUndefinedState.
        If (DisplayConnectionIsOpen) Then
            sNoReply = ""
            nNoReply = 0
            sYesReply = ""
            ' Pings each ID in turn; the display address is left at the last ID in the list.
            For Each sID In m_IDs
                Me.Display.Address = sID
                If (Me.Display.Ping) Then
                    sYesReply = sID
                Else
                    If (nNoReply = 0) Then
                        sNoReply = sID
                    Else
                        sNoReply = sNoReply & "," & sID
                    End If
                    nNoReply = nNoReply + 1
                End If
            Next
            ' Holds the last ID that answered, or an empty string when none did.
            sLastYesResponseID = sYesReply

            ' An empty ID list has no failures and so reports kAllConfirmed.
            If (nNoReply = 0) Then
                nState = ConnectionState.kAllConfirmed
            Else
                ' sNoResponseIDs is only written in the mixed case; for kAllConfirmed and
                ' kNoneConfirmed it keeps whatever the caller passed in.
                If (nNoReply >= m_IDs.Length) Then
                    nState = ConnectionState.kNoneConfirmed
                Else
                    nState = ConnectionState.kSomeConfirmed
                    ' e.g. IDs A, B and C where B and C fail to answer gives kSomeConfirmed, "B,C"
                    ' here and "A" as the last yes-response.
                    sNoResponseIDs = sNoReply
                End If
            End If
        Else
            ' On an error the function reaches its end without a Return and yields the enum
            ' default 0, which is also kUndefinedState.
            nState = ConnectionState.kUndefinedState
        End If

        Return nState
ConfirmWallConnections_Err:
    End Function

    ' $Revision:   2.17  $
    ' -------------------------------------------------------------------------------------------------------
    ' this basically converts a generic Display into a MosaicDisplay and discards the generic one
    ' it "upcasts" a class into its parent class which they are already in. It Erases any specifics
    ' about how an actual <x> display connection is implemented. There are no regular Displays anymore.
    Public Sub SetDisplayTypeMosaic()
        On Error GoTo SetNewType_Err

        ' A ClarityDisplay is kept because it already derives from MosaicDisplay. Any other
        ' existing display, or an error in the check, leads to a new MosaicDisplay.
        If (m_Display Is Nothing) Then
            MakeMosaicDisplay()
        Else
            If (TypeOf m_Display Is ClarityDisplay) Then
                ' This object already is a MosaicDisplay type since ClarityDisplay inherits from it.
            Else
                MakeMosaicDisplay()
            End If
        End If
        Exit Sub

SetNewType_Err:
        MakeMosaicDisplay()
    End Sub

    ' Revision Exp 2.3  
    Public Sub SetDisplayTypeClarity()
        On Error GoTo SetNewType_Err

        If (m_Display Is Nothing) Then
            MakeClarityDisplay()
        Else
            If (TypeOf m_Display Is ClarityDisplay) Then
                ' This object already is a ClarityDisplay type 
            Else
                MakeClarityDisplay()
            End If
        End If
        Exit Sub

SetNewType_Err:
        MakeClarityDisplay()
    End Sub

    ' Revision Exp 2.3  
    Public Sub SetDisplayTypeZenrazo(Optional ByVal bIsExtensityUIH As Boolean = False)
        On Error GoTo SetNewType_Err

        If (m_Display Is Nothing) Then
            ' bIsExtensityUIH only reaches a newly created display; an existing ZenrazoDisplay is
            ' kept with whatever flag it already has.
            MakeZenrazoDisplay(bIsExtensityUIH)
        Else
            If (TypeOf m_Display Is ZenrazoDisplay) Then
                ' This object already is a ZenrazoDisplay type
            Else
                MakeZenrazoDisplay(bIsExtensityUIH)
            End If
        End If
        Exit Sub

SetNewType_Err:
        MakeZenrazoDisplay(bIsExtensityUIH)
    End Sub

    ' Revision Exp 2.3  
    Protected Overridable Sub MakeMosaicDisplay()
        Dim NewDisplay As MosaicDisplay

        NewDisplay = New MosaicDisplay
        m_Display = NewDisplay
    End Sub

    ' Revision Exp 2.3  
    Protected Overridable Sub MakeClarityDisplay()
        Dim NewDisplay As ClarityDisplay

        NewDisplay = New ClarityDisplay
        m_Display = NewDisplay
    End Sub

    ' Revision Exp 2.3  
    Protected Overridable Sub MakeZenrazoDisplay(ByVal bIsExtensityUIH As Boolean)
        Dim NewDisplay As ZenrazoDisplay

        NewDisplay = New ZenrazoDisplay(Me)
        m_Display = NewDisplay
        ' The flag is set after the new display is assigned. The ZenrazoDisplay also receives this
        ' wall in its constructor.
        NewDisplay.IsExtensityUIH = bIsExtensityUIH
    End Sub


    ' Revision:   2.15  
    ' ------------------------------------------------------------------------
    Public Function OpenSerialPort(ByVal iPort As Integer, ByVal iBaud As Integer, Optional ByVal bMosaic As Boolean = False) As Boolean
        On Error GoTo OpenSerialDisplayConnection_Err

        ' Closing first also sets m_Display to Nothing, so the SetDisplayType call below always
        ' creates a fresh display object. It also clears the cached product-type flags.
        DisplayConnectionClose()

        If (bMosaic) Then
            SetDisplayTypeMosaic()
        Else
            SetDisplayTypeClarity()
        End If
        ' The IO delay is set before opening. Any error makes the function return False, the
        ' Boolean default.
        m_Display.IODelayMs = 300

        Return (m_Display.OpenSerialPort(iPort, iBaud))
OpenSerialDisplayConnection_Err:
    End Function

    ' Revision:   C2.0  
    ' ------------------------------------------------------------------------
    Public Function OpenIntegratedTCP(Optional ByVal sNetworkIP As String = "", Optional ByVal bIsExtensityUIH As Boolean = False) As Boolean
        On Error GoTo OpenSerialDisplayConnection_Err

        DisplayConnectionClose()

        ' Creates a new ZenrazoDisplay that is given this wall and the UIH flag.
        SetDisplayTypeZenrazo(bIsExtensityUIH)

        m_Display.IODelayMs = 200

        ' An empty sNetworkIP falls back to the built-in address; the port is fixed.
        Return (m_Display.OpenTCP(CType(IIf(sNetworkIP <> "", sNetworkIP, "10.137.0"), String),
                                  7090))
OpenSerialDisplayConnection_Err:
    End Function

    ' Revision:   ExpC2.0  
    ' ------------------------------------------------------------------------
    Public Function OpenWallNetTCP(ByVal sIPAddr As String) As Boolean
        On Error GoTo OpenSerialDisplayConnection_Err

        DisplayConnectionClose()

        ' Both WallNet methods use a ClarityDisplay with a 500 ms IO delay and the same fixed
        ' port, and differ only in using TCP or UDP.
        SetDisplayTypeClarity()

        m_Display.IODelayMs = 500
        Return (m_Display.OpenTCP(sIPAddr, 57))
OpenSerialDisplayConnection_Err:
    End Function

    ' Revision: ExpC2.0  
    ' ------------------------------------------------------------------------
    Public Function OpenWallNetUDP(ByVal sIPAddr As String) As Boolean
        On Error GoTo OpenSerialDisplayConnection_Err

        DisplayConnectionClose()

        SetDisplayTypeClarity()

        m_Display.IODelayMs = 500
        Return (m_Display.OpenUDP(sIPAddr, 57))
OpenSerialDisplayConnection_Err:
    End Function

    ' Revision:   AllActive4.14  
    ' -----------------------------------------------------------------------------------------------------------------------------
    Public Function CheckForLEDproductType() As Boolean
        On Error GoTo CheckForLEDproductType_Err
        Dim sID As String
        Dim pt As ePRODUCTTYPE
        Dim d3021 As LEDdisplay3021

        ' A True result is cached, so later calls skip the product query until
        ' DisplayConnectionClose resets the flag.
        If (Me.IsLEDwall) Then
            CheckForLEDproductType = True
        Else
            If (Me.DisplayConnectionIsOpen) Then
                ' Queries the cubes in list order and stops at the first one that reports either
                ' LED product type; the address is left at that ID.
                For Each sID In m_IDs
                    Me.m_Display.Address = sID
                    pt = m_Display.GetProductType
                    If ((pt = ePRODUCTTYPE.pdEVEREST) Or (pt = ePRODUCTTYPE.pdLED3)) Then
                        m_bConfirmedLEDwall = True
                        ' The existing display is handed to the new LEDdisplay3021, which then
                        ' replaces it as m_Display; Display3021 returns a value only after this
                        ' step.
                        d3021 = New LEDdisplay3021(Me)
                        d3021.TakeOverDisplay(m_Display)
                        m_Display = d3021
                        CheckForLEDproductType = True
                        Exit Function
                    End If
                Next
            End If
            ' Reached when the connection is closed or no cube matched. The final assignment below
            ' returns this flag on every path except the early Exit Function.
            m_bConfirmedLEDwall = False
        End If
        GoTo CheckForLEDproductType_NoErr
CheckForLEDproductType_Err:
        m_bConfirmedLEDwall = False
CheckForLEDproductType_NoErr:
        CheckForLEDproductType = m_bConfirmedLEDwall
    End Function

    ' Revision:   4.0.1.2  
    ' -----------------------------------------------------------------------------------------------------------------------------
    Public Function CheckForMargay2productType() As Boolean
        On Error GoTo CheckForMargay2productType_Err
        Dim sID As String
        Dim pt As ePRODUCTTYPE

        ' Works like CheckForLEDproductType: it caches a True result and stops at the first
        ' matching cube, but it keeps the existing display object.
        If (Me.IsMargay2wall) Then
            CheckForMargay2productType = True
        Else
            If (Me.DisplayConnectionIsOpen) Then
                For Each sID In m_IDs
                    Me.m_Display.Address = sID
                    pt = m_Display.GetProductType
                    If ((pt = ePRODUCTTYPE.pdMARG_V6R_6SEG) Or (pt = ePRODUCTTYPE.pdMARG_V6R_5SEG)) Then
                        m_bConfirmedMargay2wall = True
                        CheckForMargay2productType = True
                        Exit Function
                    End If
                Next
            End If
            m_bConfirmedMargay2wall = False
        End If
        GoTo CheckForMargay2productType_NoErr
CheckForMargay2productType_Err:
        m_bConfirmedMargay2wall = False
CheckForMargay2productType_NoErr:
        CheckForMargay2productType = m_bConfirmedMargay2wall
    End Function


    ' Revision:   AllActive4.14  
    ' -----------------------------------------------------------------------------------------------------------------------------
    Public Function AllOnAndWarmedUp(Optional ByVal nMinutesRequiredOn As Integer = 5) As Boolean
        Dim sID As String

        On Error GoTo CheckForLEDproductType_Err

        ' Stops at the first cube that is not on and warmed up for the given minutes. An empty
        ' list returns True, and any error, such as no display, returns False.
        For Each sID In m_IDs
            Me.m_Display.Address = sID
            If (Not m_Display.OnAndWarmedUp(nMinutesRequiredOn)) Then
                AllOnAndWarmedUp = False
                Exit Function
            End If
        Next
        AllOnAndWarmedUp = True
        Exit Function

CheckForLEDproductType_Err:
        AllOnAndWarmedUp = False
    End Function


    ' Revision:   3.4.1.0  
    ' -----------------------------------------------------------------------------------------
    Public Function ConfirmField(ByVal sFieldName As String, ByVal sFieldValue As String) As Boolean
        On Error GoTo ConfirmField_Err
        Dim sListCopy() As String
        Dim nID As Integer
        Dim sID As String

        ' With no open connection, execution falls through to the handler, returns False and
        ' leaves UnconfirmedIDs unchanged.
        If (DisplayConnectionIsOpen) Then
            sListCopy = DirectCast(m_IDs.Clone(), String())
            nID = 0
            ' Sized for every ID failing and trimmed below; the list is read from a copy.
            ReDim UnconfirmedIDs(sListCopy.Length - 1)
            For Each sID In sListCopy
                m_Display.Address = sID
                ' The comparison is an exact, case-sensitive string match on the value read back
                ' from each cube.
                If (m_Display.GetField(sFieldName) <> sFieldValue) Then
                    UnconfirmedIDs(nID) = sID
                    nID += 1
                End If
            Next
            ' e.g. three IDs with one mismatch leaves UnconfirmedIDs holding that one ID and
            ' returns False; no mismatches gives upper bound -1, an empty array, and True.
            ReDim Preserve UnconfirmedIDs(nID - 1)
            sListCopy = DirectCast((UnconfirmedIDs.Clone), String())
            Return (nID = 0)
        End If
ConfirmField_Err:
        Return (False)

    End Function

    ' Revision:   3.37R  
    ' ------------------------------------------------------------------------
    ' array of IDs duplicates the m_IDs for a called object, but if SetField 
    ' triggers an OnChange event on the display, it can change m_IDs in this
    ' object, so I put the IDs in a new local object. This would make no difference
    ' for this called object, but if this is a Color Temp workflow case, and the 
    ' called wall object must persist until confirmation completes, the set command to
    ' high temp will always trigger the OnChange event.
    Public Function GlobalSetAndConfirm(ByVal sFieldName As String, ByVal sFieldValue As String, Optional ByVal nRetries As Integer = 3) As Boolean
        Dim sListCopy() As String
        Dim nID As Integer
        Dim sID As String

        On Error GoTo ConfirmGlobalSet_Err


        If (DisplayConnectionIsOpen) Then
            ' One broadcast write to every cube first, then each ID is read back and rewritten one
            ' at a time if needed.
            m_Display.Address = "**"
            m_Display.SetField(sFieldName, sFieldValue)

            ' Caps the passes: the loop runs at most nRetries + 1 times, e.g. the default 3 allows
            ' 4 passes and a large value allows 11.
            If (nRetries > 10) Then nRetries = 10
            ' The IDs are copied before the loop so that a change to m_IDs during SetField does
            ' not alter the set being confirmed.
            sListCopy = DirectCast(m_IDs.Clone(), String())
            ' Each pass checks only the IDs that failed the previous pass and rewrites the field
            ' on each one that still differs.
            Do
                nID = 0
                ReDim UnconfirmedIDs(sListCopy.Length - 1)
                For Each sID In sListCopy
                    m_Display.Address = sID
                    If (m_Display.GetField(sFieldName) <> sFieldValue) Then
                        UnconfirmedIDs(nID) = sID
                        nID += 1
                        m_Display.SetField(sFieldName, sFieldValue)
                    End If
                Next

                ReDim Preserve UnconfirmedIDs(nID - 1)
                sListCopy = DirectCast((UnconfirmedIDs.Clone), String())
                ' The loop ends once a pass finds no mismatch or the retries run out.
                nRetries -= 1
            Loop While (nID > 0 And nRetries >= 0)

            ' The result reflects only the last pass. IDs rewritten on that pass are not read back
            ' again, so any mismatch on the final pass returns False and those IDs stay in
            ' UnconfirmedIDs.
            Return (nID = 0)
        End If
ConfirmGlobalSet_Err:
        Return (False)
    End Function

    ' Revision:   2.3  
    ' ------------------------------------------------------------------------
    ' 4/22/2010 removed call to unsolicited response - this is controlled
    ' only by the protocol level. 
    Public Sub Pattern(ByVal sDisplayAddr As String, ByVal pattern As Display.ePatterns)
        ' This overload addresses one cube first; the overload below sends to whatever address the
        ' display currently holds. Both do nothing when the connection is closed.
        If (DisplayConnectionIsOpen) Then
            m_Display.Address = sDisplayAddr
            m_Display.Pattern(pattern)
        End If

    End Sub
    Public Sub Pattern(ByVal pattern As Display.ePatterns)
        If (DisplayConnectionIsOpen) Then
            m_Display.Pattern(pattern)
        End If

    End Sub

    ' Revision:   2.3  
    ' --------------------------------------------------------------------------------------------
    Public Sub SendTo(ByVal sDisplayAddr As String, ByVal sCmd As String, Optional ByVal nSleepMs As Integer = 200)

        ' Sets the display address to sDisplayAddr and sends the raw command, only when the
        ' connection is open.
        If (DisplayConnectionIsOpen) Then
            m_Display.Address = sDisplayAddr
            m_Display.Send(sCmd)
        End If

    End Sub

    ' $Revision:   3.38.1.3  $
    ' -------------------------------------------------------------------------------------------------------------------
    ' If this wall is used like an array, the column must be added to the ID
    Public Overridable Function ValidWallID(ByVal sID As String) As Boolean
        Dim sOriginal As String

        sOriginal = sID
        ' An ID is valid only if the cube-address check passes and sID still equals the value
        ' saved before that call.
        If (ClarityASCII.ValidCubeAddress(sID)) Then
            ValidWallID = (sID = sOriginal)
        Else
            ValidWallID = False
        End If
    End Function

    ' Revision:   2.37  
    ' -----------------------------------------------------------------------------------
    Public Function MeasureWallWRGBRefColors(ByRef IsRefColorMeas As Boolean, ByRef Colorlist() As Display.ePatterns, ByRef WhichColorIndices() As Integer) As WallMeasurement
        Dim sID As String
        Dim Yxy As New ColorSpace.FullYxySet
        Dim wallmeasure As New WallMeasurement

        ' Correction features are turned off wall-wide with pauses between commands. They are not
        ' turned back on here, so the caller must restore them.
        m_Display.Address = "**"
        m_Display.SetUniformityCorrectionEnable(False)
        m_Display.SetCCAEnable(False)
        Thread.Sleep(200)
        m_Display.SetCSCEnable(False)
        Thread.Sleep(200)

        ' Measures each cube in list order and files the Yxy results under its ID. There is no
        ' error handler or connection check, so failures reach the caller.
        For Each sID In m_IDs
            m_Display.Address = sID
            Yxy.Clear()
            Yxy = m_Display.MeasureCSBColors(IsRefColorMeas, Colorlist, WhichColorIndices)
            wallmeasure.Add(sID, Yxy)
        Next

        Return (wallmeasure)
    End Function

    ''' <summary>
    ''' Values match the return codes described above ConfirmDisplayConnections.
    ''' </summary>
    Public Enum ConnectionState
        kUndefinedState = 0
        kAllConfirmed = 1
        kSomeConfirmed = 2
        kNoneConfirmed = 3
    End Enum

    Public Function DisableCSC() As Boolean
        ' These methods pass the wall itself to the display, which needs the wall to do its work.
        Return Me.Display.DisableCSC(Me)
    End Function

    Public Function EnableCSC() As Boolean
        Return Me.Display.EnableCSC(Me)
    End Function

    ' Revision: ExpLT  
    Public Function DisableCCAandCSC() As Boolean
        Return Me.Display.DisableCCAandCSC(Me)
    End Function

    ' Revision: ExpLT  
    Public Function EnableCCA() As Boolean
        Return Me.Display.EnableCCA(Me)
    End Function

    ' Revision: ExpLT  
    Public Sub EnableCCAandCSC()
        Me.Display.EnableCCAandCSC(Me)
    End Sub

    ' Revision: 4.0.1.0  
    Public Overridable Property BacklightIntensity() As Integer
        Get
            ' --------------------------------------------------------------------------------------------------------
            On Error GoTo BacklightIntensity_CloseErr
            ' Reads the field at the display's current address; a missing display or a non-integer
            ' reply gives -1.
            BacklightIntensity = CType(Me.Display.GetField("BACKLIGHT.INTENSITY"), Integer)
            GoTo BacklightIntensity_NoErr
BacklightIntensity_CloseErr:
            BacklightIntensity = -1 ' unknown value 
BacklightIntensity_NoErr:
        End Get


        Set(ByVal value As Integer)
            ' --------------------------------------------------------------------------------------------------------
            On Error GoTo LocalSetBacklightIntensity_CloseErr
            ' Writes to the current display address; any error is ignored.
            Me.Display.SetField("BACKLIGHT.INTENSITY", value.ToString)
LocalSetBacklightIntensity_CloseErr:

        End Set
    End Property

End Class
