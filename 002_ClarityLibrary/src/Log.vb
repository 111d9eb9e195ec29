Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' CSV-backed log. Assigning FileInformation loads that file and merges it with the records already
''' held.
''' </summary>
Public Class Log
	Inherits CSVFile

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal nBatchSize As Integer)
		' Construct quasi-circular file that specifies # of recent entries to keep:
		MyBase.New(nBatchSize)
	End Sub

	Public Sub New(ByVal info As FileInfo)
		Me.FileInformation = info
	End Sub

	''' <summary>
	''' Setting the file reads it at once. The file's records come first, then the in-memory records
	''' are appended after them.
	''' </summary>
	Public Overrides Property FileInformation() As System.IO.FileInfo
		Set(ByVal Value As FileInfo)
			m_FileInfo = Value
			MergeFileRecords()
		End Set

		Get
			Return m_FileInfo
		End Get
	End Property


	''' <summary>
	''' Writes three kinds of startup record: the product name and version, each loaded assembly
	''' whose name contains "Library", and the locale. An error stops the remaining records
	''' silently.
	''' </summary>
	Public Sub LogApplicationInfo()
		On Error GoTo ErrorHandler

		' Write a record that specifies the name and version of this program (e.g. "F0GUI, 1.7.3")
		Add({"Program Startup:", My.Application.Info.ProductName, My.Application.Info.Version.ToString})

		Dim assemblyInfo As System.Reflection.AssemblyName

		For Each loadedAssembly As System.Reflection.Assembly In My.Application.Info.LoadedAssemblies
			assemblyInfo = loadedAssembly.GetName()
			If (assemblyInfo.Name.Contains("Library")) Then
				Add({"Library:", assemblyInfo.Name, assemblyInfo.Version.ToString})
			End If
		Next


		Add({"Locale:", Application.CurrentCulture.Name, Application.CurrentCulture.EnglishName	})

ErrorHandler:
	End Sub


	''' <summary>
	''' Display a warning dialog with the two messages provided.  The caller should usually 
	''' provide a pair of messages, the first of which may be somwhat vague (e.g. "Something quite
	''' unexpected occurred") while the second may be concrete and specific (e.g. "Error 436: disk
	''' write failure").
	''' </summary>
	''' <param name="sMsg1">The first message line.</param>
	''' <param name="sMsg2">The second message line.  This is required, but defaults to the 
	''' empty string (they can specify Nothing for no second line).</param>
	''' <remarks></remarks>
	Public Sub Warn(ByVal sMsg1 As String, Optional ByVal sMsg2 As String = "")
		On Error GoTo ErrorHandler
		Dim sWarning As String = sMsg1
		If Not String.IsNullOrEmpty(sMsg2) Then sWarning &= vbCrLf & vbCrLf & sMsg2
		MsgBox("WARNING: " & sWarning, MsgBoxStyle.Exclamation, "Application Version Warning")
		Add({"WARNING:", sMsg1, sMsg2})

ErrorHandler:
	End Sub

	''' <summary>
	''' True only when a "Program Startup:" record matches both the product name and the running
	''' version. Otherwise it warns and returns False. The scan stops at the first matching version.
	''' </summary>
	Public Function CheckApplicationVersion(ByVal sVersionsCsvPath As String) As Boolean
		On Error GoTo ErrorHandler
		Dim fi As New System.IO.FileInfo(sVersionsCsvPath)
		If Not fi.Exists Then
			Warn("Unable to locate version information file:", fi.FullName)

		Else
			' Scan the file looking for a "Program Startup:" record for this program,
			'   specifically comparing product-name and version values:
			Dim csv_Versions As New CSVFile(fi)
			Dim bMatchingProductNameFound As Boolean = False
			Dim bMatchingVersionFound As Boolean = False
			Dim sVersionFound As String = ""
			Dim sAllProductVersionsFound As String = ""

			Dim i As Integer
			For i = 0 To csv_Versions.LineCount - 1
				Dim csv_Line As CSVLine = csv_Versions(i)
				If csv_Line.ItemCount > 2 AndAlso _
				  csv_Line(0) = "Program Startup:" AndAlso _
				  csv_Line(1) = My.Application.Info.ProductName Then

					bMatchingProductNameFound = True
					sVersionFound = csv_Line(2)

					' Collect all matching product versions in case multiple versions were logged (and inadvisably installed):
					sAllProductVersionsFound &= IIf(sAllProductVersionsFound.Length > 0, "; ", "") & sVersionFound
					bMatchingVersionFound = (My.Application.Info.Version.ToString = sVersionFound)
					If bMatchingVersionFound Then
						Exit For
					End If
				End If
			Next
			If bMatchingProductNameFound Then
				If bMatchingVersionFound Then
					Add({"Confirmed application version matches:", fi.FullName})
					Return True
				Else
					Warn("This program version does NOT match expected version:", sAllProductVersionsFound)
				End If
			Else
				Warn("No version record for this program found in version information file:", fi.FullName)
			End If
		End If

		Return False

' Reached only on an error; the normal path has already returned.
ErrorHandler:
		ReportErr(Err.Number, "Log.CheckApplicationVersion", Err.Description)
		Return False
	End Function

	''' <summary>
	''' Does nothing when no file is set. Non-empty file lines are stamped with the file's
	''' LastWriteTime. On error the reader is closed, the error is reported and m_Lines stays as it
	''' was.
	''' </summary>
	Private Sub MergeFileRecords()
		On Error GoTo ErrorHandler
		If m_FileInfo Is Nothing Then Exit Sub
		Dim sr As StreamReader

		Dim csvArray As CSVArray = New CSVArray(1024)
		'Establish StreamReader
		sr = File.OpenText(m_FileInfo.FullName)
		Dim sLine As String

		Do While Not sr.EndOfStream
			sLine = sr.ReadLine()
			If Not sLine Is Nothing AndAlso sLine.Length > 0 Then csvArray.AddLineFromText(sLine, m_FileInfo.LastWriteTime, ","c)
		Loop

		sr.Close()
		sr = Nothing

		'Determine if existing objects and if so, mergeFlag = true
		If LineCount > 0 Then
			' Attempt to merge the current records into it:
			csvArray.Append(m_Lines)
		End If

		' Accept the newly composited records set:
		m_Lines = csvArray

		Exit Sub
ErrorHandler:
		If Not sr Is Nothing Then sr.Close()
		ReportErr(Err.Number, "Log.MergeFileRecords", Err.Description)
	End Sub

End Class
