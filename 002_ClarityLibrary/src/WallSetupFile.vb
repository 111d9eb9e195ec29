''' <summary>
''' Represents a wall setup CSV file whose name encodes customer, site and user. It is either parsed
''' from an existing file's name or built for a new file through a CSVDataStore. ScanData walks the
''' loaded lines: it stores names and product type, hands display IDs to a Wall, and raises
''' Scan_Note or Scan_Other for lines it does not consume. The Matches functions compare stored
''' names with a candidate after its illegal file name characters are replaced with underscores.
''' </summary>
Public Class WallSetupFile
	Inherits CSVFile
	Public Sub New(ByVal info As System.IO.FileInfo)
		MyBase.New(info)

		Dim parts() As String = ClarityLibrary.CSVDataStore.GetFileNameParts(info)
		' The name needs at least four parts, the first equal to BaseName. Parts WallSetup, CustA,
		' Site1, user1 give customer CustA, site Site1 and user user1; any extra parts are
		' ignored.
		If (parts.GetUpperBound(0) >= 3) AndAlso (parts(0) = BaseName) Then
			m_CustomerName = parts(1)
			m_SiteName = parts(2)
			m_UserName = parts(3)
		Else
			Throw New ArgumentException("Given file info is not a WallSetup file")
		End If
	End Sub

	Public Sub New(ByVal ds As CSVDataStore, ByVal sCustomerName As String, ByVal sSiteName As String)
		Me.New(ds, sCustomerName, sSiteName, True)
	End Sub

	Public Sub New(ByVal ds As CSVDataStore, ByVal sCustomerName As String, ByVal sSiteName As String, ByVal bTimestamp As Boolean)
		MyBase.New(64)

		Dim fileBaseName As String = ""
		' And evaluates both sides, and a Nothing argument fails on Length before the
		' ArgumentException is reached.
		If sCustomerName.Length > 0 And sSiteName.Length > 0 Then
			Dim sep As String = "##"
			' For example, customer ABC and site North give WallSetup##ABC##North.
			fileBaseName = BaseName & sep & sCustomerName & sep & sSiteName
		Else
			Throw New ArgumentException("Customer name and site name must be non-empty")
		End If
		If bTimestamp = True Then
			m_FileInfo = ds.GetFileInfo(fileBaseName)
		Else
			m_FileInfo = ds.GetFileInfo_NoDate(fileBaseName)
		End If
		m_CustomerName = sCustomerName
		m_SiteName = sSiteName
		m_UserName = ds.UserName
	End Sub
#Region " Friend MustOverride Methods "
	Public Sub ScanData(ByVal myWall As Wall)
		Dim line As CSVLine
		Dim item As String
		Dim idx, idy As Integer
		Dim sIDs As String = ""
		' Each line's first item selects the action; the branches that read items(1) need a second
		' item on the line.
		For idx = 0 To LineCount - 1
			line = Me(idx)
			item = line.items(0)
			Select Case item
				Case "NOTE:" : RaiseEvent Scan_Note(line)
				Case "Customer Name:" : m_CustomerName = line.items(1)
				Case "Site Name:" : m_SiteName = line.items(1)
				Case "Product Type:" : m_ProductType = line.items(1)
				Case "Display IDs:"
					For idy = 1 To line.items.GetUpperBound(0)
						' sIDs is never reset, so a second Display IDs line passes the first
						' line's IDs again along with its own, each followed by a space.
						sIDs = sIDs & line.items(idy) & " "
					Next
					myWall.SetIDsFromText(sIDs)
				Case "Wall and Connection Type:"
					Select Case line.items(1)
						Case "OpenSerial", "OpenWallNet", "IntegratedIP" ' OK
						Case Else
					End Select
				Case Else : RaiseEvent Scan_Other(line)
			End Select
		Next
	End Sub
#End Region
#Region " ReadOnly Fields "
	Public Const BaseName As String = "WallSetup"
#End Region
#Region " Public Fields "
	Private m_CustomerName As String
	Public ReadOnly Property CustomerName() As String
		Get
			Return m_CustomerName
		End Get
	End Property
	Public Function CustomerNameMatches(ByVal sName As String) As Boolean
		Return (m_CustomerName = ClarityLibrary.Utilities.ReplaceIllegalFilenameChars(sName, "_"c))
	End Function

	Private m_SiteName As String
	Public ReadOnly Property SiteName() As String
		Get
			Return m_SiteName
		End Get
	End Property
	Public Function SiteNameMatches(ByVal sName As String) As Boolean
		Return (m_SiteName = ClarityLibrary.Utilities.ReplaceIllegalFilenameChars(sName, "_"c))
	End Function

	Private m_UserName As String
	Public ReadOnly Property UserName() As String
		Get
			Return m_UserName
		End Get
	End Property

	Private m_ProductType As String
#End Region
#Region " Events "
	Public Event Scan_Note(ByVal csvNoteLine As CSVLine)
	Public Event Scan_Other(ByVal csvNoteLine As CSVLine)
#End Region
End Class
