Option Explicit On

Imports System.Threading.Thread

Public Class ZenrazoDisplay
	Inherits Display

#Region "Data Members"

	Private m_Wall As Wall
	Public IsExtensityUIH As Boolean

	Public Sub New(ByVal myWall As Wall)
		m_Wall = myWall
	End Sub

	Public Overrides ReadOnly Property IsTypeClarity() As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overrides ReadOnly Property IsTypeZenrazo() As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides ReadOnly Property IsTypeMosaic() As Boolean
		Get
			Return False
		End Get
	End Property

	' Added to avoid so much usage of IIf and Magic Strings.
	Private ReadOnly Property pathCpu1() As String
		Get
			' The trailing slash lets callers append a field name directly, e.g. "/cpu/1/"
			' plus "prj_cca_enable".
			Return CStr(IIf(IsExtensityUIH, "/hardware/i2c_project/", "/cpu/1/"))
		End Get
	End Property

#End Region

#Region "Properties"

	' The underlying TCP connection object used to communicate with the display.
	Private ReadOnly Property tcpConnection() As SimpleTcpConnection
		Get
			' One connection is kept per effective address, cached in tcpConnections under
			' that address as key, and created with ConnectTimeout 300 on first use. An empty
			' address or any error yields Nothing, and callers that use the result then fall
			' into their own error handlers.
			On Error GoTo Err_Handler
			Dim key As String
			key = Me.EffectiveAddress
			If key <> "" Then
				If tcpConnections.Contains(key) Then
					tcpConnection = CType(tcpConnections.Item(key), SimpleTcpConnection)
				Else
					tcpConnection = New SimpleTcpConnection
					tcpConnection.ConnectTimeout = 300
					tcpConnections.Add(tcpConnection, key)
				End If
				Exit Property
			End If

Err_Handler:
			tcpConnection = Nothing
		End Get
	End Property

	Private tcpConnections As New Collection

	Private m_Addr As String
	Public Overrides Property Address() As String
		Get
			Return m_Addr
		End Get
		Set(ByVal sDisplayID As String)
			' An invalid ID is ignored silently and the previous address stays. Once OpenTCP
			' has run, switching to an address whose connection is not open opens it on port
			' 7090 with the stored network address.
			On Error GoTo Err_Handler
			If Me.ValidDisplayID(sDisplayID) Then
				m_Addr = sDisplayID
				If s_bCnxnOpenedByClient AndAlso Not tcpConnection.IsOpen() Then
					Me.OpenTCP(m_NetworkAddress, 7090)
				End If
			End If
Err_Handler:
		End Set
	End Property

#Region "Zenrazo-Specific Property"

	Private m_NetworkAddress As String
	Private ReadOnly Property EffectiveAddress() As String
		Get
			On Error GoTo Err_Handler

			' Both "--" and "**" resolve to the wall's first ID for addressing and connection
			' lookup. The per-display fan-out for "**" happens in WriteLine.
			If m_Addr = "--" Or m_Addr = "**" Then Return m_Wall.FirstID
			' An unset address falls back to DefaultAddress, "1".
			EffectiveAddress = CStr(IIf(m_Addr Is Nothing, DefaultAddress, m_Addr))
			Exit Property

Err_Handler:
			EffectiveAddress = ""
		End Get
	End Property

#End Region

	Private s_CalibrationType As CalibrationType
	Public Overrides Property CalibrationType() As CalibrationType
		Get
			Return s_CalibrationType
		End Get
		Set(ByVal Value As CalibrationType)
			s_CalibrationType = Value
		End Set
	End Property

	Public Overrides ReadOnly Property DefaultAddress() As String
		Get
			Return "1"
		End Get
	End Property

#End Region

	''' <summary>
	''' Accepts "**", "--" and whole numbers 1 to 254. Because sDisplayID is ByRef, a
	''' two-character ID with a leading zero is rewritten for the caller, e.g. "05" becomes "5".
	''' Longer forms such as "005" pass CInt unchanged. Non-numeric text raises an error and
	''' returns False.
	''' </summary>
	Public Overrides Function ValidDisplayID(ByRef sDisplayID As String) As Boolean
		On Error GoTo Err_Handler
		If (sDisplayID = "**" Or sDisplayID = "--") Then
			Return True
		End If
		If Len(sDisplayID) = 2 Then
			If sDisplayID(0) = "0" Then sDisplayID = sDisplayID(1)
		End If
		ValidDisplayID = (CInt(sDisplayID) > 0 And CInt(sDisplayID) < 255)
		Exit Function

Err_Handler:
		Return False
	End Function

	Public Overrides ReadOnly Property LastID() As String
		Get
			On Error GoTo Err_Handler
			LastID = ""
			Exit Property
Err_Handler:
		End Get
	End Property

	''' <summary>
	''' Connections are closed but left in the collection, so tcpConnection later returns the
	''' same closed objects for OpenTCP to reopen. An error on one Close ends the loop, leaving
	''' later connections open.
	''' </summary>
	Private Sub CloseAllConnections()
		' Data Member: tcpConnections, tcpConnection
		' Method: Close ()
		On Error GoTo Err_Handler
		Dim conn As SimpleTcpConnection

		For Each conn In tcpConnections
			conn.Close()
		Next conn

Err_Handler:
	End Sub

#Region "Connection Functions"

	Private s_bCnxnOpenedByClient As Boolean = False

	Public Overrides ReadOnly Property ConnectionIsOpen() As Boolean
		Get
			Return s_bCnxnOpenedByClient
		End Get
	End Property

	Public Overrides ReadOnly Property ConnectionIsOpenViaTCP() As Boolean
		Get
			Return ConnectionIsOpen
		End Get
	End Property

	''' <summary>
	''' Labels fall through, so the flags are cleared even if closing fails. Clearing the Alive
	''' flag makes the next SawAliveMessage query the display again.
	''' </summary>
	Public Overrides Sub ConnectionClose()
		On Error GoTo Err_Handler

		CloseAllConnections()

Err_Handler:
		s_bCnxnOpenedByClient = False
		m_bSawAliveMessage = False
		m_bIsAliveSaysMulticropLED = False
	End Sub

#End Region

#Region "I/O"

	Private m_Log As IOLog
	Public Overrides Property Log() As IOLog
		Get
			Log = m_Log
		End Get
		Set(ByVal value As IOLog)
			m_Log = value
		End Set
	End Property

	Private Const DEFAULT_IO_DELAY_MS As Integer = 100
	Private Const MAX_IO_DELAY_MS As Integer = 5000
	Private s_IODelayMs As Integer = DEFAULT_IO_DELAY_MS

	Public Overrides Property IODelayMs() As Integer
		Get
			Return s_IODelayMs
		End Get
		Set(ByVal value As Integer)
			' Out-of-range values are not clamped; they reset to the default. For example,
			' both 6000 and -1 give 100.
			If value >= 0 AndAlso value <= MAX_IO_DELAY_MS Then
				s_IODelayMs = value
			Else
				s_IODelayMs = DEFAULT_IO_DELAY_MS
			End If
		End Set
	End Property

	Public Overrides Sub Reset()
		WriteLine("Reset[-1,0,0,reboot]") ' Causes system to reboot
	End Sub

	Public Overrides Function GetPropertyString(ByVal sProperty As String) As String

		Return ""
	End Function

	Public Overrides Function SetPropertyString(ByVal sProperty As String, ByVal sValue As String) As String

		Throw New Exception("Zenrazo SetPropertyString not implemented")
	End Function

	Public Overrides Function OnAndWarmedUp(Optional ByVal nMinutesRequiredOn As Integer = 5) As Boolean
		Dim sLampState As String
		Dim sChipState As String
		Dim bIsOn As Boolean
		Dim bIsOK As Boolean
		On Error GoTo Err_Handler

		sLampState = GetField("/output/1/lamp_state")
		sChipState = GetField("/color_sensor/1/balance_status")
		' The empty string GetField returns on failure fails both. Both lamp and balance checks
		' must pass.
		bIsOn = sLampState.Contains("on")
		bIsOK = sChipState.Contains("ok")
		Return bIsOn And bIsOK

Err_Handler:
	End Function

	Public Overrides Function OpenSerialPort(ByVal iPort As Integer, ByVal iBaud As Integer) As Boolean

		Return False
	End Function

#Region "TCP"

	' Meant to be called once only, when you create the wall, then Address's Set calls it when each Address is set.
	' Renamed from oConnect to OpenTCP since its contract matches HDWvb's.
	Public Overrides Function OpenTCP(ByVal sNetworkIP As String, ByVal iPort As Integer) As Boolean
		' A different network address first closes every cached connection, because
		' connections are keyed by display ID only. The display ID is appended as the last
		' dotted component of the host name. The opened-by-client flag is set before Open, so
		' it stays True even if Open fails. An empty sNetworkIP returns False and changes
		' nothing.
		On Error GoTo Err_Handler
		If sNetworkIP <> "" Then
			If m_NetworkAddress <> sNetworkIP Then
				CloseAllConnections()
				m_NetworkAddress = sNetworkIP 'append the network address to the local display address.
			End If
			Dim sFullAddress As String
			sFullAddress = m_NetworkAddress + "." + EffectiveAddress
			s_bCnxnOpenedByClient = True
			Return tcpConnection.Open(sFullAddress, iPort)
		End If

Err_Handler:
	End Function

#End Region

	Public Overrides Function Ping() As Boolean
		' This could be overridden to do something slightly different with Zenrazo, but
		'	at present a good method is to open a client connection to the display.

		On Error GoTo Err_Handler

		' This was derived empirically by observing a commercial Windows-based app
		'	called Extensity UIH that configures Extensity displays as well as
		'	controls all their back-end LEDs.  This app and our apps share the
		'	same IP connection, which shows how it checks connectivity.
		'	It's using what it calls a NULL message that comes with this custom
		'	Zenrazo Protocol.
		'	The format is
		'		Null[fromaddr,toaddr,connid]
		'	e.g.
		'		Null[46,46,0]
		'	You need to only do this once every 60 seconds, since if two apps are controlling
		'	the display, only one of them receives the "ping" response, and that app would
		'	be the one that holds the live connection to the display.
		If Me.ConnectionIsOpen Then

			' The effective address is used as both source and destination. The first Alive or
			' OkNull reply counts as success, and an Alive also updates the multicrop flag. A
			' closed connection returns False.
			WriteLine("Null[" + EffectiveAddress + "," + EffectiveAddress + ",0]")

			Sleep(s_IODelayMs)
			Dim oItems As ArrayList

			oItems = ReadInputItems()

			If Not oItems Is Nothing AndAlso oItems.Count > 0 Then
				Dim item As ZenrazoProtocol.Item
				For Each item In oItems
					If item.Word = "Alive" OrElse item.Word = "OkNull" Then
						If item.Word = "Alive" Then ParseAlive(item)
						Return True
					End If
				Next item
			End If
		End If

Err_Handler:
	End Function

	Public Overrides Sub WriteLine(ByVal sLine As String)
		On Error GoTo Err_Handler
		Dim sID As String
		' A "**" address is a broadcast: Address is set to each wall ID in turn, which can
		' open a connection for that display, and the same line is sent and logged per
		' display. Restore_Address is both the error target and the normal fall-through, so
		' the address always returns to "**". If a send fails partway, the remaining IDs are
		' skipped. Pending input, such as the answer to an earlier write, is dropped before
		' each send, so a read gets the answer to its own query.
		If m_Addr = "**" Then
			On Error GoTo Restore_Address
			For Each sID In m_Wall.IDs
				Address = sID
				tcpConnection.DiscardInput()
				tcpConnection.WriteLine(sLine)
				If Not m_Log Is Nothing Then
					m_Log.RecordOutput("ADDR=" + Address + " MSG=" + sLine)
				End If
			Next
Restore_Address:
			Address = "**"

		Else
			' An error here, e.g. from having no connection, is swallowed, and the line is
			' neither sent nor logged.
			tcpConnection.DiscardInput()
			tcpConnection.WriteLine(sLine)
			If Not m_Log Is Nothing Then
				m_Log.RecordOutput("ADDR=" + Address + " MSG=" + sLine)
			End If
		End If
Err_Handler:
	End Sub

	Public Overrides Function ReadLine() As String
		' I think this is only used by the Clarity displays.  For Zenrazo displays,
		'	we're not using custom IPC on the back end any more, so this shouldn't be
		'	needed.
		' Just in case, I'm providing a minimal implementation
		On Error GoTo Err_Handler
		' At most 50 characters are read per call, so a longer reply needs repeated calls.
		Dim line As String = tcpConnection.ReadStringASCII(50)
		If Not m_Log Is Nothing Then
			m_Log.RecordInput(line)
		End If
		Return line

Err_Handler:
		Return ""
	End Function

	Public Overrides Function ReadReply() As String
		'	Not sure if this should be the same as ReadLine() for SYD, probably not but needed for SimpleTcpConnect.read
		On Error GoTo Err_Handler
		Dim line As String = tcpConnection.ReadStringASCII(50)
		If Not m_Log Is Nothing Then
			m_Log.RecordInput(line)
		End If
		Return line

Err_Handler:
		Return ""
	End Function

	''' <summary>
	''' Polls DataAvailable up to 20 times, sleeping IODelayMs between polls. At the default 100
	''' ms that is 19 sleeps, about 1.9 s, before giving up. Returns an empty list when nothing
	''' arrives and Nothing only when an error is raised.
	''' </summary>
	Private Function ReadInputItems() As ArrayList
		' Returns ArrayList of ZenrazoProtocol.Item for one of two conditions:
		'	- We waited for the first input, but never got any input, OR
		'	- We got input, waited a bit more and got no additional input.
		' If we got input, it loops till it's done collecting all the input.
		' Returns a list of Extensity Protocol items parsed from the characters in the socket buffer.
		' Handles cases where the item "spans" multiple "lines".

		On Error GoTo Err_Handler

		Const nMaxLoops As Integer = 20
		Const nReadSizeBytes As Integer = 50
		Dim nCount As Integer = 0
		' Wait for some data to be available. Weird situations can happen if we just check immediately!
		Dim bNoDataWaitAnd As Boolean
		Dim bDataAvailable As Boolean

		Dim aryMoreInputItems As New ArrayList
		Do
			nCount += 1
			bDataAvailable = tcpConnection.DataAvailable()
			bNoDataWaitAnd = Not bDataAvailable And nCount < nMaxLoops
			If bNoDataWaitAnd Then Sleep(s_IODelayMs)
		Loop While bNoDataWaitAnd

		If bDataAvailable Then
			Dim sMoreInput As String

			Dim sTotalInput As String = ""
			' Keep reading as long as data is available.
			Do
				sMoreInput = tcpConnection.ReadStringASCII(nReadSizeBytes)
				If Not m_Log Is Nothing Then
					m_Log.RecordInput(sMoreInput)
				End If
				If (sMoreInput.Length > 0) Then sTotalInput &= sMoreInput
			Loop While tcpConnection.DataAvailable()

			Dim sTextRemaining As String = sTotalInput
			Dim sNewTextRemaining As String = ""
			Dim item As ZenrazoProtocol.Item
			' Parse all the input and populate the ArrayList.
			Do
				item = ZenrazoProtocol.ParseItem(sTextRemaining, sNewTextRemaining)
				If Not item Is Nothing Then
					aryMoreInputItems.Add(item)
				End If
				' The parse loop stops when ParseItem consumes nothing, so it cannot spin
				' forever. Any leftover text that cannot be parsed is reported once and
				' dropped.
				If sNewTextRemaining.Length < sTextRemaining.Length Then
					sTextRemaining = sNewTextRemaining
				Else
					If sTextRemaining.Length > 0 Then
						ErrorReport.ReportErr(0, "ZenrazoDisplay.ReadInputItems", "Unable to parse protocol item")
						sTextRemaining = ""	' Get out of the loop and don't parse anymore.
					End If
				End If
			Loop While sTextRemaining.Length > 0
		End If
		Return aryMoreInputItems

Err_Handler:
		ErrorReport.ReportErr(Err.Number, "ZenrazoDisplay.ReadInputItems", Err.Description)
		Return Nothing
	End Function

#End Region

#Region "Common Fields"

	''' <summary>
	''' All pending replies are consumed, and the value of the last FieldIs whose data contains
	''' sFieldName is returned. Other items in the batch, such as an unsolicited Alive, are
	''' dropped. The match is by substring. Returns "" on timeout, no match or error.
	''' </summary>
	Public Overrides Function GetField(ByVal sFieldName As String) As String

		On Error GoTo Err_Handler
		' GetField names the effective address in the message. SetField sends -1 for both
		' addresses, so there the display is chosen only by which connection tcpConnection
		' returns.
		WriteLine("GetField[" + EffectiveAddress + "," + EffectiveAddress + ",0,{" + sFieldName + "}]")
		Sleep(s_IODelayMs)
		Dim oItems As ArrayList

		oItems = ReadInputItems()
		If Not oItems Is Nothing AndAlso oItems.Count > 0 Then
			oItems.Reverse()	' the newest answer, to this query, comes first
			Dim item As ZenrazoProtocol.Item
			For Each item In oItems
				If item.Word = "FieldIs" AndAlso item.Data.Contains(sFieldName) Then
					Return ZenrazoList.ParseToAnswer(item.Data)
				End If
			Next item
		End If
		Return ""

Err_Handler:
		ErrorReport.ReportErr(Err.Number, "ZenrazoDisplay.GetField", Err.Description)
		Return ""
	End Function

	Public Overrides Function SetField(ByVal sFieldName As String, ByVal sValue As String) As String
		' Return Value: ""		for no answer or an error.
		'				<anything else>	the data of the FieldIs answer the display returned for the field.
		' NOTE:	sValue may not contain any commas, since Extensity Protocol uses commas as seperators.

		On Error GoTo Err_Handler
		WriteLine("SetField[-1,-1,0,{" + sFieldName + "}," + sValue + "]")
		Sleep(s_IODelayMs)
		Dim oItems As ArrayList

		oItems = ReadInputItems()
		If Not oItems Is Nothing AndAlso oItems.Count > 0 Then
			oItems.Reverse()	' the newest answer, to this query, comes first
			Dim item As ZenrazoProtocol.Item
			For Each item In oItems
				If item.Word = "FieldIs" AndAlso item.Data.Contains(sFieldName) Then
					Return item.Data
				End If
			Next item
		End If
		Return ""

Err_Handler:
		ErrorReport.ReportErr(Err.Number, "ZenrazoDisplay.SetField", Err.Description)
		Return ""

	End Function

	Public Overrides Function IsValidFieldValue(ByVal sFieldValue As String) As Boolean
		' Field values are not validated for the Zenrazo protocol.
		Return False

	End Function

	Private m_bSawAliveMessage As Boolean = False
	Private m_bIsAliveSaysMulticropLED As Boolean = False
	Private Sub ParseAlive(ByVal item As ZenrazoProtocol.Item)
		On Error GoTo Err_Handler

		If item.Word = "Alive" Then
			m_bSawAliveMessage = True
			m_bIsAliveSaysMulticropLED = item.Data.Contains("multicrop_led")
		End If
Err_Handler:
	End Sub

	''' <summary>
	''' Once an Alive has been seen, it is cached until ConnectionClose. Otherwise, reading this
	''' property sends IsAlive and waits for replies, so a plain property read does network I/O
	''' and can take about two seconds.
	''' </summary>
	Public ReadOnly Property SawAliveMessage() As Boolean
		Get
			On Error GoTo Err_Handler
			If m_bSawAliveMessage Then Return True

			If Me.ConnectionIsOpen Then
				WriteLine("IsAlive[" + "-1" + "," + "-1" + ",0]")
				Sleep(s_IODelayMs)
				Dim oItems As ArrayList

				oItems = ReadInputItems()
				If Not oItems Is Nothing AndAlso oItems.Count > 0 Then
					Dim item As ZenrazoProtocol.Item
					For Each item In oItems
						ParseAlive(item)
					Next item
				End If
				Return m_bSawAliveMessage
			End If
Err_Handler:
			Return False
		End Get
	End Property

	''' <summary>
	''' UNKNOWN means no Alive reply was obtained, not that the display lacks the feature.
	''' </summary>
	Public ReadOnly Property IsAliveSaysMulticropLED() As Answer
		Get
			On Error GoTo Err_Handler
			If SawAliveMessage Then
				Return CType(IIf(m_bIsAliveSaysMulticropLED, Answer.YES, Answer.NO), Answer)
			End If
Err_Handler:
			Return Answer.UNKNOWN
		End Get
	End Property

	' Special case: For PRODUCT.TYPE, if found Multicrop LED
	'	Alive message, return 14 (eProjectorKind.CRP12J_119)
	Public Overrides Function GetFieldAsInteger(ByVal sFieldName As String, Optional ByVal iDefaultValue As Integer = -1) As Integer
		' Return Value: iDefaultValue	for no answer or an error.

		On Error GoTo Err_Handler
		' The comparison ignores case, and the device is never queried for this field. Without
		' a multicrop Alive, the result is -1 whatever iDefaultValue is.
		If sFieldName.ToUpper = "PRODUCT.TYPE" Then
			If Me.IsAliveSaysMulticropLED = Answer.YES Then
				Return 14
			End If
			Return -1
		End If

		Dim sRead As String

		sRead = Me.GetField(sFieldName)

		If Not sRead Is Nothing AndAlso sRead.Length > 0 Then
			' A reply that CInt cannot convert lands in the handler and returns iDefaultValue.
			GetFieldAsInteger = CInt(sRead)
			Exit Function
		End If

Err_Handler:
		Return iDefaultValue
	End Function

	'------------------------------------------------------------------------------------
	'
	'	Control and Measurement
	'
	'------------------------------------------------------------------------------------
	Public Overrides Sub SetCCAEnable(ByVal bEnable As Boolean)
		' The CCA field takes "1" or "0", while the CSC enable field takes "yes" or "no".
		WriteLine("SetField[-1,-1,0,{" + pathCpu1 + "prj_cca_enable}," & IIf(bEnable, "1", "0") & "]")
	End Sub

	Public Overrides Function GetCCAEnabled() As Boolean
		' High levels just care if CCA IS enabled or Not,
		' not about the particular values in each CCA cell, so this is
		' simple.
		Return GetField(pathCpu1 + "prj_cca_enable") = "1"
	End Function

	Public Overrides Sub SetCSCEnable(ByVal bEnable As Boolean)
		WriteLine("SetField[-1,-1,0,{/output/1/csc/enable}," & IIf(bEnable, "yes", "no") & "]")
	End Sub

	Public Overrides Function GetCSCEnabled() As Boolean
		' High levels just care if CSC IS enabled or Not,
		' not about the particular values in each CSC cell, so this is
		' simple.
		Return GetField("/output/1/csc/enable").Contains("yes")
	End Function

	Public Overrides Sub CCADownload3021(ByVal Data() As Integer)
		' Converts Data array into a string of delimited bytes.  Extensity
		' specifies uses MSB then LSB '0x##,0x##' byte order for 16bit values.
		' Extensity protocol set-field expects either byte values (8-bit)
		' 	or word values (16-bit), DOES NOT allow writing 32-bit "dual-word" values.
		Dim sByteString As String
		Dim nIndex As Integer
		Dim iWORD As Integer

		sByteString = ""
		' Data needs at least 39 entries. This sub has no error handler, so a shorter array
		' throws to the caller.
		For nIndex = 0 To 38
			' Set offset = 16 bytes for prj cca, = 2 coeff * 2 bytes each
			Dim iOffset As Integer = (16 + (2 * nIndex))
			iWORD = Data(nIndex)
			' Only the low 16 bits are sent, and masking keeps CByte within 0 to 255. A
			' negative value encodes as 16-bit two's complement, e.g. -2 gives "0xFF;0xFE" and
			' &H1234 gives "0x12;0x34".
			Dim nHiByte As Byte = CByte((iWORD And &HFF00) >> 8)	' High order byte.
			Dim nLoByte As Byte = CByte(iWORD And &HFF)         ' Low order byte.
			Dim sLoByte As String = "," + System.String.Format("0x{0:X2}", nLoByte)
			Dim sHiByte As String = "," + System.String.Format("0x{0:X2}", nHiByte)
			' Put the value into the string "backwards" i.e. Hi byte then Low byte.
			sByteString += IIf(nIndex <> 0, ";", "") & System.String.Format("0x{0:X2}", nHiByte)
			sByteString += ";" + System.String.Format("0x{0:X2}", nLoByte)
		Next
		' set field value for cpu1 mailbox locations. should be 39 of these values?
		' 5410 ports should not set field the values for color sensor eeprom!  This can overwrite ICC load!
		WriteLine("SetField[-1,-1,0,{" + pathCpu1 + "prj_board_cca_mailbox},(" + sByteString + ")]")
		' need cca_used to be 2. this tells board to send coeff to color engine. should be set so scaler sends them once directly after reboot just before
		'    setting cca enable to 1.
		WriteLine("SetField[-1,-1,0,{/output/1/cca_used},factory]")

	End Sub

	Public Overrides Sub CCADownload(ByVal Data() As Integer)
		' Converts Data array into a string of delimited bytes.  Extensity
		' specifies uses MSB then LSB '0x##,0x##' byte order for 16bit values.
		' Extensity protocol set-field expects either byte values (8-bit)
		' 	or word values (16-bit), DOES NOT allow writing 32-bit "dual-word" values.
		Dim sByteString As String
		Dim nIndex As Integer
		Dim iWORD As Integer

		sByteString = ""
		' Data needs at least 33 entries. This sub has no error handler, so a shorter array
		' throws to the caller.
		For nIndex = 0 To 32
			' Set offset = 16 bytes for prj cca, = 2 coeff * 2 bytes each
			Dim iOffset As Integer = (16 + (2 * nIndex))
			iWORD = Data(nIndex)
			Dim nHiByte As Byte = CByte((iWORD And &HFF00) >> 8)	' High order byte.
			Dim nLoByte As Byte = CByte(iWORD And &HFF)         ' Low order byte.
			Dim sLoByte As String = "," + System.String.Format("0x{0:X2}", nLoByte)
			Dim sHiByte As String = "," + System.String.Format("0x{0:X2}", nHiByte)
			' Put the value into the string "backwards" i.e. Hi byte then Low byte.
			sByteString += IIf(nIndex <> 0, ";", "") & System.String.Format("0x{0:X2}", nHiByte)
			sByteString += ";" + System.String.Format("0x{0:X2}", nLoByte)
		Next
		' set field value for cpu1 mailbox locations.
		' 5410 ports should not set field the values for color sensor eeprom!  This can overwrite ICC load!
		WriteLine("SetField[-1,-1,0,{" + pathCpu1 + "prj_board_cca_mailbox},(" + sByteString + ")]")
		' need cca_used to be 2. this tells board to send coeff to color engine. should be set so scaler sends them once directly after reboot just before
		'    setting cca enable to 1.
		WriteLine("SetField[-1,-1,0,{/output/1/cca_used},factory]")

	End Sub

	Public Overrides Function GetCCA(ByRef CCA() As Single, Optional ByVal WhichCCA As Integer = 1) As Boolean
		' Actually probably don't need GetCCA functionality.
	End Function

#End Region

#Region "Measurement"

	'--------------------------------------------------------------------------
	'Function Name:		 Pattern
	'Purpose:   		 Change a pattern.
	'Returns:				None
	'----------------------------------------------------------------------------

	Public Overrides Sub Pattern(ByVal pattern As Display.ePatterns)

		' Reset white level to use full range of the pattern color on returning from RGBPattern call.
		WriteLine("SetField[-1,-1,0,{/output/1/white_level},255]")
		Dim ptns As String

		' Secondary colours, gray, black and none go through RGBPattern, which sets pattern
		' and output mode itself, so they exit before the two writes at the end. patRedscale
		' leaves CSC enabled with only the red gain on. Unlisted patterns send "None".
		Select Case pattern
			Case ePatterns.patCyan : RGBPattern(0, 255, 255) : Exit Sub
			Case ePatterns.patYellow : RGBPattern(255, 255, 0) : Exit Sub
			Case ePatterns.patMagenta : RGBPattern(255, 0, 255) : Exit Sub
			Case ePatterns.patGray : RGBPattern(128, 128, 128) : Exit Sub
			Case ePatterns.patBlack : RGBPattern(0, 0, 0) : Exit Sub
			Case ePatterns.patNone : RGBPattern(0, 0, 0) : WriteLine("SetField[-1,-1,0,{/output/1/output_mode},input]") : Exit Sub
			Case ePatterns.patWhite : ptns = "white"
			Case ePatterns.patBlue : ptns = "blue"
			Case ePatterns.patRed : ptns = "red"
			Case ePatterns.patGreen : ptns = "green"
			Case ePatterns.patGrid, ePatterns.patUniformity : ptns = "calibration"
			Case ePatterns.patFocus : ptns = "grid"
			Case ePatterns.patRedscale
				ptns = "progressive_grey"
				WriteLine("SetField[-1,-1,0,{/output/1/csc/red_red},100]")
				WriteLine("SetField[-1,-1,0,{/output/1/csc/green_green},0]")
				WriteLine("SetField[-1,-1,0,{/output/1/csc/blue_blue},0]")
				WriteLine("SetField[-1,-1,0,{/output/1/csc/enable},yes]")
			Case Else : ptns = "None"
		End Select
		WriteLine("SetField[-1,-1,0,{/output/1/pattern}," + ptns + "]")
		WriteLine("SetField[-1,-1,0,{/output/1/output_mode},pattern]")
	End Sub

	''' <summary>
	''' Each component must be 0 to 255 to give two hex digits, e.g. (255, 128, 0) writes
	''' 0xFF8000. The colour override comes last because the white pattern is selected first.
	''' </summary>
	Public Overrides Sub RGBPattern(ByVal iRed As Integer, ByVal iGreen As Integer, ByVal iBlue As Integer)
		' This uses a totally different method in the Zenrazo displays, to minimize
		' backlight banding.  Because of this, the values can be any byte values.
		' !!! BUT DON'T BOTHER passing in anything but EXTREME values, as
		' !!! I've found that the gray scales are broken, in certain ways I can't
		' !!! figure out, using this method.
		' !!! Instead, callers should call this with black or white values,
		' !!! and then follow it with a call to some scale or ramp method.

		Dim sRed As String = String.Format("{0:X2}", iRed)
		Dim sGreen As String = String.Format("{0:X2}", iGreen)
		Dim sBlue As String = String.Format("{0:X2}", iBlue)
		' Start with a basic white pattern.
		WriteLine("SetField[-1,-1,0,{/output/1/pattern},white]")
		WriteLine("SetField[-1,-1,0,{/output/1/output_mode},pattern]")
		' Now override the pattern color with the colors you specified.
		WriteLine("SetField[-1,-1,0,{" + pathCpu1 + "output_pattern_color},0x" + sRed + sGreen + sBlue + "]")
	End Sub

	Public Overrides Sub SetWhitePeakingLevel(ByVal iWP As Integer)
		WriteLine("SetField[-1,-1,0,{/output/1/white_peaking}," + iWP.ToString() + "]")
	End Sub

	Public Overrides Sub SecondaryColorBoost(ByVal bEnable As Boolean)

		WriteLine("TransactionI2C[-1,-1,0,{},0x34,0,0x12," & IIf(bEnable, "1", "0") & "]")

	End Sub

	Public Overrides Sub SetUniformityCorrectionEnable(ByVal bEnable As Boolean)
		' This won't be implemented for a Zenrazo display, so nothing to do
	End Sub

	Public Overrides Function GetUniformityCorrectionEnabled() As Boolean
		' This won't be implemented for a Zenrazo display, so nothing to do
		Return False
	End Function

	Public Overrides Sub SetWhiteBoostEnable(ByVal bEnable As Boolean)
		WriteLine("SetField[-1,-1,0,{/output/1/lamp_boost}," & IIf(bEnable, "1", "0") & "]")
	End Sub

	Public Overrides Function GetWhiteBoostEnabled() As Boolean
		Return (GetField("/output/1/lamp_boost") = "1")
	End Function

	''' <summary>
	''' Address is left at the last display processed. The loop stops at the first display that
	''' still reports CCA or CSC enabled.
	''' </summary>
	Public Overrides Function DisableCCAandCSC(ByVal myWall As Wall) As Boolean
		Dim sID As String
		On Error GoTo Err_Handler

		For Each sID In myWall.IDs
			Address = sID
			Me.SetCCAEnable(False)
			Me.SetCSCEnable(False)
			If Me.GetCCAEnabled() Or Me.GetCSCEnabled() Then
				Return False
			End If
		Next
		Return True

Err_Handler:
		Return False
	End Function

	Public Overrides Function EnableCCA(ByVal myWall As Wall) As Boolean
		Dim sID As String
		On Error GoTo Err_Handler

		' Address is left at the last wall ID. An error after some displays have been changed
		' returns False without undoing them.
		For Each sID In myWall.IDs
			Address = sID
			Me.SetCCAEnable(True)
		Next
		Return True

Err_Handler:
		Return False
	End Function

	Public Overrides Function DisableCSC(ByVal myWall As Wall) As Boolean
		Dim sID As String
		On Error GoTo Err_Handler

		For Each sID In myWall.IDs
			Address = sID
			Me.SetCSCEnable(False)
		Next
		Return True

Err_Handler:
		Return False
	End Function

	Public Overrides Function EnableCSC(ByVal myWall As Wall) As Boolean
		Dim sID As String
		On Error GoTo Err_Handler

		For Each sID In myWall.IDs
			Address = sID
			Me.SetCSCEnable(True)
		Next
		Return True

Err_Handler:
		Return False
	End Function

	Public Overrides Sub EnableCCAandCSC(ByVal myWall As Wall)
		Dim sID As String
		On Error GoTo Err_Handler

		For Each sID In myWall.IDs
			Address = sID
			Me.SetCCAEnable(True)
			Me.SetCSCEnable(True)
		Next

Err_Handler:
	End Sub

	Public Overrides Sub IndexSet(ByVal iIdx As Integer)
		' Converts iIdx into a string of comma delimited bytes.  Extensity
		' specifies uses MSB then LSB '0x##,0x##' byte order for 16bit values.
		' Extensity protocol set-field expects either byte values (8-bit)
		' 	or word values (16-bit), DOES NOT allow writing 32-bit "dual-word" values.

		Dim sByteString As String = ""
		Dim iWORD As Integer = iIdx
		Dim nHiByte As Byte = CByte((iWORD And &HFF00) >> 8)	' High order byte.
		Dim nLoByte As Byte = CByte(iWORD And &HFF)         ' Low order byte.
		Dim sHiByte As String = "," + System.String.Format("0x{0:X2}", nHiByte)
		Dim sLoByte As String = "," + System.String.Format("0x{0:X2}", nLoByte)
		' Put the value into the string "backwards" i.e. Hi byte then Low byte.
		sByteString += sHiByte
		sByteString += sLoByte
		WriteLine("SetField[-1,-1,0,{/output/1/delay_calibration}," + iIdx.ToString() + "]")

	End Sub

	''' <summary>
	''' Every element at index i Mod 3 = 0 is an unsigned gain and the next two are signed
	''' values. For example, 9 values give R at 0..2, G at 3..5 and B at 6..8. Fewer than 3
	''' values returns False and leaves aGainXY untouched.
	''' </summary>
	Public Overrides Function GetColorTarget(ByVal whichColor As eCOLORTARGET, ByRef aGainXY() As Single) As Boolean
		' GainXY arrays are assumed to be 2D (an array of 3 GainXY pairs (for RGB respectively)
		' flattened into a single-dimension array of single-precision values.
		' Zenrazo list element values are comma separated and contain only coefficient values in actual order (the index order of our single-dimension array).
		On Error GoTo Err_Handler

		GetColorTarget = False
		'Syd list has comma delimited values.
		Dim asGains() As UInt16 = ZenrazoList.ParseWORDsUINT16(GetField("/output/1/display/color_target_all"))

		If Not asGains Is Nothing AndAlso asGains.Length >= 3 Then
			Dim aGainsSng() As Single = New Single(asGains.GetUpperBound(0)) {}
			For i As Integer = 0 To asGains.GetUpperBound(0)
				If i Mod 3 = 0 Then
					aGainsSng(i) = MathFunctions.fixed15ToSng(asGains(i))	'HIWORD literal is UNSIGNED
				Else
					aGainsSng(i) = MathFunctions.fixed15signedToSng(CShort(asGains(i)))	'LOWORD datatype is signed
				End If

			Next
			aGainXY = aGainsSng
			Return True
		End If
		Return False

Err_Handler:
		ErrorReport.ReportErr(Err.Number, "GetColorTarget", Err.Description)

	End Function

	Public Overrides Function SetColorTarget(ByVal whichColor As eCOLORTARGET, ByVal aGainXY() As Single) As Boolean
		' Zenrazo api list element values are comma separated and contain only coefficient values in actual order of our single-dimension array.

		' Current Extensity implementation always expects all three color targets to be set as a value
		' in its API list, even if you only specify fields for one or two of the color targets.

		' Added whichColor fn arg and updated fn body for compatibility with parent class.
		On Error GoTo Err_Handler
		SetColorTarget = False
		If Not aGainXY Is Nothing AndAlso aGainXY.Length >= 3 Then

			Dim anTargets(aGainXY.GetUpperBound(0)) As UInt16

			For i As Integer = 0 To aGainXY.GetUpperBound(0)
				anTargets(i) = MathFunctions.sngToFixed15(aGainXY(i))
			Next

			Dim sTranslate As String = ZenrazoList.FormatHexDualByteListFromUInt16s(anTargets)

			' Only the one target named by whichColor is written. A reply of "NAK", "ERR" or
			' nothing means failure.
			Dim sRetVal As String = Me.SetField("/output/1/display/color_target_" + StrConv(ColorTarget2String(whichColor), vbLowerCase), sTranslate)
			If sRetVal IsNot Nothing AndAlso sRetVal.Length > 0 AndAlso sRetVal <> "NAK" And sRetVal <> "ERR" Then
				Return True
			End If
		End If

Err_Handler:
	End Function

	Public Overrides Function GetColorOffset(ByVal whichColor As eCOLORTARGET, ByRef aGainXY() As Single) As Boolean
		' Zenrazo list element values are comma separated and contain only coefficient values in actual order of our single-dimension array.

		' Changed function name from GetColorGain to GetColorOffset.
		' Added whichColor fn arg and updated fn body for compatibility with parent class.
		' Changed fn ret val to type Boolean.

		On Error GoTo Err_Handler
		GetColorOffset = False
		Dim asOffsets() As Int16 = ZenrazoList.ParseWORDsINT16(GetField("/output/1/display/color_target_offset_all"))

		If Not asOffsets Is Nothing AndAlso asOffsets.Length >= 3 Then
			Dim afOffsets() As Single = New Single(asOffsets.GetUpperBound(0)) {}
			For i As Integer = 0 To asOffsets.GetUpperBound(0)
				If (i Mod 3 = 0) Then
					afOffsets(i) = MathFunctions.fixed15ToSng(asOffsets(i))
				Else
					afOffsets(i) = MathFunctions.fixed15signedToSng(asOffsets(i))
				End If
			Next
			aGainXY = afOffsets
			Return True
		End If
		Return False

Err_Handler:
		ErrorReport.ReportErr(Err.Number, "GetColorOffset", Err.Description)
	End Function

	Public Overrides Function SetColorOffset(ByVal whichColor As eCOLORTARGET, ByVal aGainXY() As Single) As Boolean
		' Zenrazo list element values are comma separated and contain only coefficient values in actual order of our single-dimension array.

		' Current Extensity implementation always expects all three color targets to be set as a value
		' in its API list, even if you only specify fields for one or two of the color targets.

		' Added whichColor fn arg and updated fn body for compatibility with parent class.
		' Changed fn ret val to type Boolean.
		On Error GoTo Err_Handler
		SetColorOffset = False
		If Not aGainXY Is Nothing AndAlso aGainXY.Length >= 3 Then

			Dim asOffsets(aGainXY.GetUpperBound(0)) As Int16	'WORD.INT16
			For i As Integer = 0 To asOffsets.GetUpperBound(0)
				' The gain slot uses the gain conversion and the other two slots use the
				' signed conversion, mirroring GetColorOffset.
				If i Mod 3 = 0 Then
					asOffsets(i) = MathFunctions.sngToFixed15gain(aGainXY(i))
				Else
					asOffsets(i) = MathFunctions.sngToFixed15signed(aGainXY(i))
				End If
			Next
			Dim sTranslate As String = ZenrazoList.FormatHexDualByteListFromInt16s(asOffsets)

			Dim sRetVal As String = Me.SetField("/output/1/display/color_target_offset_" + StrConv(ColorTarget2String(whichColor), vbLowerCase), sTranslate)
			If sRetVal IsNot Nothing AndAlso sRetVal.Length > 0 AndAlso sRetVal <> "NAK" And sRetVal <> "ERR" Then
				Return True
			End If
		End If

Err_Handler:
	End Function

#End Region

#Region "Common ICC pattern and CCA pattern functionality"

	''' <summary>
	''' Reads the calibration from the display only to learn its type; the matrices are
	''' discarded.
	''' </summary>
	Public Overrides Function QueryAndSetCalibrationType() As CalibrationType
		' Added for HDWvb wall compatibility
		Dim calData As New CalMatrixSet
		Dim calType As CalibrationType = GetCalData(calData)
		s_CalibrationType = calType
		Return calType
	End Function

	''' <summary>
	''' The number of EEPROM values selects the layout. With 18 values (upper bound 17), the
	''' type is Margay2, RGB comes from 0..8 and CGY from 9..17. With 10 values (upper bound 9),
	''' the type is Rainier, only the first 9 are used and CGY copies RGB. Any other count
	''' leaves the type Unknown and the matrices zeroed.
	''' </summary>
	Public Overrides Function GetCalData(ByRef CalMatrices As CalMatrixSet) As CalibrationType
		' Automatically updates property "CalibrationType"
		' Returns CalibrationType and fills the calibration data for Extensity displays.

		On Error GoTo Err_Handler
		Dim CalMatrixType As CalibrationType = CalibrationType.Unknown
		Dim index As Integer
		Dim rowRGB(8) As Single
		Dim rowCGY(8) As Single

		CalMatrices.SetToZero()	'initializes all data

		Dim readBytes() As Integer = ZenrazoList.ParseByteListToIntArray(GetField(pathCpu1 + "sensor_color_eeprom_read"))
		If readBytes.GetUpperBound(0) > 7 Then
			Dim elements(0) As Single
			If readBytes.GetUpperBound(0) = 17 Then
				elements = Cast.ToSingle(readBytes, 18)
				CalMatrixType = CalibrationType.Margay2
			ElseIf readBytes.GetUpperBound(0) = 9 Then
				elements = Cast.ToSingle(readBytes, 9)
				CalMatrixType = CalibrationType.Rainier
			End If
			If CalMatrixType <> 0 Then
				For index = 0 To 8
					rowRGB(index) = elements(index)
					If CalMatrixType = CalibrationType.Margay2 Then
						rowCGY(index) = elements(index + 9)
					Else
						rowCGY(index) = elements(index)
					End If
				Next
				With CalMatrices
					.MatrixRGB.Copy1D(rowRGB)
					.MatrixCGY.Copy1D(rowCGY)
					.MatrixAVG.Average(.MatrixRGB, .MatrixCGY)
					.Type = CalMatrixType
				End With
			End If
		End If
		' The cached calibration type is overwritten even when the result is Unknown.
		s_CalibrationType = CalMatrixType
		Return CalMatrixType

Err_Handler:
		ErrorReport.ReportErr(Err.Number, "ZenrazoDisplay.GetCalData", Err.Description)
		Return CalibrationType.Unknown
	End Function

#End Region

#Region "Control and Measurement Instruments"

	''' <summary>
	''' Only Rainier data is written, and only over an open connection. The SetField reply is
	''' ignored; success is decided by reading the EEPROM back and comparing every value and the
	''' count.
	''' </summary>
	Public Overrides Function SaveCalData(ByVal CalMatrices As CalMatrixSet) As Boolean
		Dim bytes() As Integer

		On Error GoTo Err_Handler

		If Not ConnectionIsOpen Or Not CalMatrices.Type = CalibrationType.Rainier Then
			Return False
		End If

		Dim vector(0) As Single
		If CalMatrices.GetAsVector(vector) = False Then Return False

		bytes = Cast.ToInt(vector, vector.Length)
		Dim writeListText As String = ZenrazoList.FormatHexByteListFromInts(bytes)

		If writeListText.Length <= 0 Then Return False
		' Set the corrected bytes.
		SetField(pathCpu1 + "sensor_color_eeprom_write", writeListText)
		' Now read them back in for comparison.
		Dim readBack() As Integer = ZenrazoList.ParseByteListToIntArray(GetField(pathCpu1 + "sensor_color_eeprom_read"))

		If readBack Is Nothing OrElse readBack.Length <> bytes.Length Then Return False
		' Now compare the two lists.
		For i As Integer = 0 To bytes.GetUpperBound(0)
			If readBack(i) <> bytes(i) Then Return False
		Next
		Return True

Err_Handler:
		ErrorReport.ReportErr(Err.Number, "ZenrazoDisplay.SaveCalData", Err.Description)
	End Function

	''' <summary>
	''' The return value is the requested state, not a confirmation from the display.
	''' </summary>
	Public Overrides Function CSBMirrorActuate(ByVal actuate As Boolean) As Boolean
		If actuate Then
			SetField("/color_sensor/1/mirror", "on")
			Return True
		Else
			SetField("/color_sensor/1/mirror", "off")
			Return False
		End If
	End Function

	Public Overrides Function CSBMeasureBegin(Optional ByVal colorBits As Integer = 1, Optional ByVal bDontActuate As Boolean = False) As Boolean
		On Error GoTo Err_Handler

		'	Zenrazo display does not seem to provide a way to individually choose
		'	the different "measurement" fields that CSB might provide.  Instead it
		'	chooses the measurement field automatically, based on the lamp state
		'	at the time measurement is begun.
		If Not Me.ConnectionIsOpen Then GoTo Err_Handler

		SetField("/color_sensor/1/measure", "start")

		Return True

Err_Handler:
	End Function

	Public Overrides Function CSBMeasureCancel() As Boolean
		On Error GoTo Err_Handler

		Return True
Err_Handler:
	End Function

	Public Overrides Function CSBMeasureGetResultFreqArray(ByRef FreqCounts() As Integer, Optional ByVal colorBits As Integer = 0) As Boolean
		On Error GoTo Err_Handler
Err_Handler:
	End Function

	Public Overrides Function CSBMeasureGetOneResultFreq(ByRef Freqs As ColorSpace.TypeFrequency) As Boolean
		' Extract color frequencies from display if available.
		On Error GoTo Err_Handler

		If Not Me.ConnectionIsOpen Then
			GoTo Err_Handler
		End If

		' READ SENSOR 

		' poll for race condition, color sensor fpga updating.
		Dim measRead As String
		' Up to 20 reads of the measure state, with a 200 ms pause after each read from the
		' second onward, about 3.8 s plus each GetField's own wait. The result is read even if
		' "none" never appears.
		Dim ii As Integer = 0
		Do
			measRead = GetField("/color_sensor/1/measure")
			If ii > 0 Then Sleep(200)
			ii += 1
		Loop Until measRead.Contains("none") Or ii >= 20

		' read color frequencies as bytes.
		measRead = GetField(pathCpu1 + "sensor_color_read_measure")
		Dim decBytes() As Integer = ZenrazoList.ParseByteListToIntArray(measRead)

		' convert from bytes to decimal integers.
		If decBytes.GetUpperBound(0) = 3 Then
			Freqs.Fx1 = decBytes(0)
			Freqs.Fx2 = decBytes(1)
			Freqs.Fy = decBytes(2)
			Freqs.Fz = decBytes(3)
			Return True
		End If

Err_Handler:
	End Function

	Public Overrides Function CSBMeasureFreq(ByRef Freqs As ColorSpace.TypeFrequency,
											 Optional ByVal bDontActuate As Boolean = False) As Boolean
		On Error GoTo Err_Handler

		If CSBMeasureBegin(1) Then
			Sleep(1000)	'measurement seems a bit unstable in 100 ms.
			Return CSBMeasureGetOneResultFreq(Freqs)
		End If

Err_Handler:
		Return False
	End Function

	Public Overrides Function MeasureCSBColors(ByVal IsRefColorMeas As Boolean,
					 ByVal Colorlist() As ePatterns, ByVal WhichColorIndices() As Integer) As ColorSpace.FullYxySet
		Return MeasureCSBColorSet(Colorlist, WhichColorIndices)
	End Function

	Public Overrides Function GetCSBFirmwareRevision() As Integer
		' Starts as "-1" so that any failure before the assignment falls through and returns
		' -1.
		Dim iRetVal = "-1"	'Initialize string to error code -1.

		On Error GoTo Err_Handler

		iRetVal = GetField(pathCpu1 + "sensor_color_version")

Err_Handler:
		Return CInt(iRetVal)
	End Function

#End Region

#Region "Lists and Commands"

	Public Overrides Function ListGet(ByVal sList As String, Optional ByVal sTarget As String = "") As String
		Return ""
	End Function

	Public Overrides Function ListSet(ByVal sList As String, Optional ByVal sTarget As String = "", Optional ByVal sValue As String = "") As String
		Return ""
	End Function

	Public Overrides Function Send(ByVal sCmd As String) As String
		Return ""
	End Function

	Public Overrides Function RemoteKEYsend(ByVal KEY As String) As String
		Return ""
	End Function

#End Region

#Region "Bulk Access"

	Public Overrides Function BulkGet(ByVal ParamArray fields() As String) As String()
		Return Nothing
	End Function

	Public Overrides Function BulkSet(ByVal ParamArray fieldsAndValues() As String) As Boolean
		Return False
	End Function

	Public Overrides Function BulkConfirm(ByVal ParamArray fieldsAndValues() As String) As Boolean
		Return False
	End Function

#End Region

#Region "I2C Support"

	Public Enum i2cLink
		NONE
		ENGINE_V6
		CSB_V6
		ENGINE_X
		CSB_X
		INVALID
	End Enum

	''' <summary>
	''' s_Link and s_DevAddr are indexed by i2cLink values and must stay in enum order.
	''' ENGINE_V6 maps to "/cpu/1/prj_status_main" with device 0x34, and ENGINE_X to "19" with
	''' device 0x1A.
	''' </summary>
	Shared s_Link() As String = New String() {"", "/cpu/1/prj_status_main", "/cpu/1/sensor_color_status", "19", ""}
	Shared s_DevAddr() As Byte = New Byte() {0, &H34, 0, &H1A, 0}
	''' <summary>
	''' Only device ID dtDLP (&amp;H214) is mapped, with the target chosen by IsExtensityUIH. Every
	''' other ID gives NONE, which is below INVALID, so the guards in i2cRead and i2cWrite let
	''' it through with an empty link and address 0.
	''' </summary>
	Private Function i2cDevIDtoLink(ByVal wDevID As UInt16) As i2cLink
		Select Case wDevID
			Case dtDLP
				If Me.IsExtensityUIH Then
					Return i2cLink.ENGINE_X
				Else
					Return i2cLink.ENGINE_V6
				End If
			Case Else
				Return i2cLink.NONE

		End Select
	End Function

	Public Overrides Function i2cRead(ByVal wDevID As UInt16, ByVal nBytes As Integer) As Byte()
		On Error GoTo Err_Handler
		Dim ThisLink As i2cLink = i2cDevIDtoLink(wDevID)
		' nBytes must be 1 to 256 and the connection open; otherwise the result is Nothing.
		If ThisLink < i2cLink.INVALID And nBytes > 0 And nBytes <= 256 AndAlso Me.ConnectionIsOpen() Then
			' try to read nBytes from i2c device 's_DevAddr(ThisLink)'
			Dim nDevAddr As Byte = s_DevAddr(ThisLink)
			Dim sCmd As String = "TransactionI2C[-1,-1,0,{"
			sCmd &= s_Link(ThisLink) & "}"
			sCmd &= ",0x" & nDevAddr.ToString("X2") & "," & nBytes.ToString() & "]"
			WriteLine(sCmd)
			Sleep(s_IODelayMs)
			Dim oItems As ArrayList

			oItems = ReadInputItems()
			If Not oItems Is Nothing AndAlso oItems.Count > 0 Then
				oItems.Reverse()	' the newest answer, to this query, comes first
				Dim item As ZenrazoProtocol.Item
				For Each item In oItems
					If item.Word = "I2CTransaction" Then
						' Answer format = "I2CTransaction,status,address,byte0,...,byteN-1",
						'	where number of bytes = N
						Dim asBytes() As String
						Dim achSplit() As Char = New Char() {","c}
						asBytes = item.Data.Split(achSplit, StringSplitOptions.None)
						Dim answer(nBytes - 1) As Byte
						' Bytes start at the fourth comma-separated field of the reply and are
						' copied from answer(0) onward.
						For i As Integer = 3 To asBytes.GetUpperBound(0)
							answer(i - 3) = CByte(asBytes(i))
						Next
						Return answer
					End If
				Next item
			End If
		End If
Err_Handler:
		Return Nothing
	End Function

	Public Overrides Function i2cWrite(ByVal wDevID As UInt16, ByVal nBytes As Integer, ByVal abData() As Byte) As Boolean
		On Error GoTo Err_Handler
		Dim ThisLink As i2cLink = i2cDevIDtoLink(wDevID)
		If ThisLink < i2cLink.INVALID And nBytes > 0 And nBytes <= 256 AndAlso Me.ConnectionIsOpen() Then
			' try to write nBytes to i2c device 's_DevAddr(ThisLink)'
			Dim nDevAddr As Byte = s_DevAddr(ThisLink)
			Dim sCmd As String = "TransactionI2C[-1,-1,0,{"
			sCmd &= s_Link(ThisLink) & "}"
			' Each data byte is appended as two hex digits, e.g. nBytes 2 with {1, 255} adds
			' ",0x01,0xFF". abData must hold at least nBytes entries.
			sCmd &= ",0x" & nDevAddr.ToString("X2") & ",0"
			Dim oItems As ArrayList
			For i As Integer = 0 To nBytes - 1
				sCmd &= ",0x" & abData(i).ToString("X2")
			Next
			sCmd &= "]"
			WriteLine(sCmd)
			Sleep(s_IODelayMs)

			oItems = ReadInputItems()
			If Not oItems Is Nothing AndAlso oItems.Count > 0 Then
				oItems.Reverse()	' the newest answer, to this query, comes first
				Dim item As ZenrazoProtocol.Item
				For Each item In oItems
					If item.Word = "I2CTransaction" Then
						' Answer format = "I2CTransaction,status,address",
						Dim asBytes() As String
						Dim achSplit() As Char = New Char() {","c}
						asBytes = item.Data.Split(achSplit, StringSplitOptions.None)
						Dim nDevAddrInAnswer As Byte = CByte(asBytes(2))
						' Success requires the reply to echo the same device address and to
						' have exactly three fields.
						If nDevAddr = nDevAddrInAnswer And asBytes.Length = 3 Then
							Return True
						End If
					End If
				Next item
			End If
		End If
Err_Handler:
		Return False
	End Function

#End Region

#Region "Display Profiles"

	''' <summary>
	''' Uses Contains rather than equality, so the text may hold more than the profile name.
	''' Checks run in this fixed order and the first hit wins.
	''' Unknown text, or Nothing raising an error, gives INVALID_PROFILE.
	''' </summary>
	Public Shared Function GarlarexDisplayProfile(ByVal sProfile As String) As eDISPLAYPROFILE
		On Error GoTo Err_Handler
		If sProfile.Contains("control_room") Then Return eDISPLAYPROFILE.dpCONTROL_ROOM
		If sProfile.Contains("eco") Then Return eDISPLAYPROFILE.dpECO
		If sProfile.Contains("low_ambient") Then Return eDISPLAYPROFILE.dpLOW_AMBIENT
		If sProfile.Contains("on_camera") Then Return eDISPLAYPROFILE.dpON_CAMERA
		If sProfile.Contains("security") Then Return eDISPLAYPROFILE.dpSECURITY
		If sProfile.Contains("simulation") Then Return eDISPLAYPROFILE.dpSIMULATION
		If sProfile.Contains("studio_monitor") Then Return eDISPLAYPROFILE.dpSTUDIO_MONITOR

Err_Handler:
		Return eDISPLAYPROFILE.INVALID_PROFILE
	End Function

	Public Shared Function GarlarexProfileString(ByVal profile As eDISPLAYPROFILE) As String
		On Error GoTo Err_Handler
		Select Case profile
			Case eDISPLAYPROFILE.dpCONTROL_ROOM : Return "control_room"
			Case eDISPLAYPROFILE.dpECO : Return "eco"
			Case eDISPLAYPROFILE.dpLOW_AMBIENT : Return "low_ambient"
			Case eDISPLAYPROFILE.dpON_CAMERA : Return "on_camera"
			Case eDISPLAYPROFILE.dpSECURITY : Return "security"
			Case eDISPLAYPROFILE.dpSIMULATION : Return "simulation"
			Case eDISPLAYPROFILE.dpSTUDIO_MONITOR : Return "studio_monitor"
		End Select

Err_Handler:
		Return ""
	End Function

	Public Overrides Function GetDisplayProfile(ByRef sValue As String) As eDISPLAYPROFILE
		On Error GoTo Err_Handler
		sValue = Me.GetField("/output/1/display/profile")
		Return GarlarexDisplayProfile(sValue)
Err_Handler:
		Return eDISPLAYPROFILE.INVALID_PROFILE
	End Function

	Public Overrides Function SetDisplayProfile(ByVal profile As eDISPLAYPROFILE) As Boolean
		On Error GoTo Err_Handler
		Dim sValue As String = ZenrazoDisplay.GarlarexProfileString(profile)
		' Any non-empty FieldIs reply counts as success. An unknown profile is sent as an
		' empty value.
		Return (Me.SetField("/output/1/display/profile", sValue).Length > 0)

Err_Handler:
		Return False
	End Function

	Public Overrides Function DisplayProfileAction(ByVal action As eDISPLAYPROFILEACTION) As Boolean
		Return False	' Currently not supported
	End Function

#End Region

End Class
