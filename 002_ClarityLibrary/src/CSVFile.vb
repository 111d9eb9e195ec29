' Keeps rows of string items, each stamped with a time, in memory and mirrors them to
' comma-separated text files in a per-user data directory. CSVLine holds one row and renders it as
' text with its timestamp first, quoting items only when needed. CSVArray stores rows in an array
' that grows in batches, and parses text lines back into rows, taking a leading date as the row's
' timestamp. CSVDataStore picks the directory and builds file names from a base name, the current
' user and the date; the methods that build a new name also create the file. CSVFile pairs a
' CSVArray with one such file: Add appends a single line at once, while AddNoCommit, Update and
' RemoveAt only mark changes that Commit later writes by rewriting the whole file.
Option Strict On
Option Explicit On

Imports System.IO


''' <summary>
''' Because this is a structure, getters such as LineAt hand out copies, so setting timestamp on a
''' returned line does not change the stored row, although the items array is still shared with it.
''' </summary>
Public Structure CSVLine
    Public Const kQuoteChar As Char = """"c
    Public Const kQuoteStr As String = """"
    ''' <summary>
    ''' A quote inside an item is written as two quotes, which AddLineFromText reads back as one.
    ''' </summary>
    Public Const kQuoteQuote As String = """"""
    Public timestamp As DateTime
    Public items() As String

    Public Sub New(ByVal initItems() As String)
        ' Rows built here are stamped with the current local time, while rows parsed by
        ' AddLineFromText take their stamp from the text or from a supplied default.
        timestamp = Now()
        items = initItems
    End Sub

    Public ReadOnly Property ItemCount() As Integer
        Get
            ' If items is Nothing, as in the default CSVLine that LineAt returns for a bad index,
            ' Length raises an error that jumps to the label, and the property returns 0.
            On Error GoTo ErrorHandler

            Return items.Length

ErrorHandler:
        End Get
    End Property

    Default Public Property ItemAt(ByVal iIndex As Integer) As String
        Get
            ' There is no range check, so a bad index raises an error to the caller.
            Return items(iIndex)
        End Get
        Set(ByVal value As String)
            items(iIndex) = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the index of the first equal item; when nothing matches, the loop falls through to
    ''' the label, so -1 means either not found or items being Nothing.
    ''' </summary>
    Public Function IndexOf(ByVal sItem As String) As Integer
        On Error GoTo ErrorHandler

        Dim iItem As Integer

        For iItem = 0 To items.Length - 1
            If sItem = items(iItem) Then
                Return iItem
            End If
        Next


ErrorHandler:
        Return -1
    End Function

    ''' <summary>
    ''' Wraps the item in quotes and doubles any inner quote, so a"b becomes "a""b"; a Nothing item
    ''' makes Replace fail and yields an empty string.
    ''' </summary>
    Public Shared Function Enquote(ByVal sUnquotedItem As String) As String
        On Error GoTo ErrorHandler

        Return kQuoteStr & _
            sUnquotedItem.Replace(kQuoteStr, kQuoteQuote) & _
            kQuoteStr

ErrorHandler:
        Return ""
    End Function

    Public Function ItemsString( _
        Optional ByVal sSeparator As String = ",", _
        Optional ByVal bEnquote As Boolean = False _
        ) As String

        ' This check comes before On Error, so this exception reaches the caller instead of being
        ' swallowed.
        If bEnquote AndAlso (sSeparator = kQuoteStr) Then
            Throw New Exception("Separator cannot be double-quote")
        End If

        On Error GoTo ErrorHandler

        Dim strLine As New Text.StringBuilder(256)

        Dim iItem As Integer

        ' When items is Nothing, UBound raises an error and the handler returns what was built so
        ' far, which is an empty string.
        For iItem = 0 To UBound(items)
            If iItem > 0 Then
                strLine.Append(sSeparator)
            End If

            If Not bEnquote Then
                strLine.Append(items(iItem))

            Else
                Dim sItem As String = items(iItem)

                ' Only items that contain the separator or a quote get quoted; for example, items
                ' a and b,c with "," give a,"b,c".
                If sItem.Contains(sSeparator) _
                    OrElse sItem.Contains(kQuoteStr) Then
                    strLine.Append(Enquote(sItem))

                Else
                    strLine.Append(sItem)
                End If
            End If
        Next

errorHandler:
        Return strLine.ToString
    End Function


    Public Function AsString( _
        Optional ByVal sSeparator As String = ",", _
        Optional ByVal bEnquote As Boolean = False _
        ) As String

        If bEnquote AndAlso (sSeparator = kQuoteStr) Then
            Throw New Exception("Separator cannot be double-quote")
        End If

        On Error GoTo ErrorHandler

        Dim strLine As New Text.StringBuilder(256)

        ' Format "s" gives yyyy-MM-ddTHH:mm:ss, and replacing the T yields a first column such as
        ' "yyyy-MM-dd HH:mm:ss", followed by the separator and the items.
        Dim sStamp As String = Format(timestamp, "s")

        strLine.Append(sStamp.Replace("T", " "))
        strLine.Append(sSeparator)
        strLine.Append(ItemsString(sSeparator, bEnquote))

ErrorHandler:
        Return strLine.ToString
    End Function


    ''' <summary>
    ''' Uses a comma with no quoting, so an item holding a comma is not quoted here; the file
    ''' writers call AsString(",", True) instead.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.AsString
    End Function
End Structure

''' <summary>
''' An array of CSVLine rows that grows in steps of the batch size; m_nLines counts the rows in use
''' and m_Lines may hold more slots than that.
''' </summary>
Public Class CSVArray
    ''' <summary>
    ''' Raised by Add and Insert with the new row's index; Append, AddLineFromText and the
    ''' file-reading constructor add rows without raising it.
    ''' </summary>
    Public Event AddLine(ByVal iLineIndex As Integer, ByVal newLine As CSVLine)

    Private Const kQuoteChar As Char = CSVLine.kQuoteChar
    Public Const DEFAULT_BATCH_SIZE As Integer = 256
    Public Const MINIMUM_BATCH_SIZE As Integer = 8
    Public Const MAXIMUM_BATCH_SIZE As Integer = 32768

    ''' <summary>
    ''' Slots at and beyond m_nLines are not in use; after RemoveAt the last of them may still hold
    ''' a copy of an old row.
    ''' </summary>
    Private m_Lines() As CSVLine
    Private m_nLines As Integer

    Private m_nBatchSize As Integer

    Public Sub New()
        SetBatchSize(DEFAULT_BATCH_SIZE)
    End Sub

    Public Sub New(ByVal nLineBatchSize As Integer)
        SetBatchSize(nLineBatchSize)
    End Sub

    ''' <summary>
    ''' Each non-empty line goes through AddLineFromText, and dtDefaultTimestamp is used for lines
    ''' whose first item is not read as a date; an error opening the file reaches the caller.
    ''' </summary>
    Public Sub New( _
        ByVal sFullPath As String, _
        ByVal dtDefaultTimestamp As DateTime, _
        Optional ByVal cSepChar As Char = ","c _
        )
        SetBatchSize(DEFAULT_BATCH_SIZE)

        Dim fileStream As StreamReader = Nothing

        Try
            fileStream = File.OpenText(sFullPath)

            While Not fileStream.EndOfStream
                Dim sLine As String = fileStream.ReadLine()

                If sLine IsNot Nothing Then
                    If sLine.Length > 0 Then
                        AddLineFromText(sLine, dtDefaultTimestamp, cSepChar)
                    End If
                End If
            End While

            fileStream.Close()
            ' Setting the reader to Nothing after Close means Finally closes it only when an
            ' exception left it open.
            fileStream = Nothing

        Finally
            If fileStream IsNot Nothing Then
                fileStream.Close()
            End If
        End Try
    End Sub

    Public ReadOnly Property BatchSize() As Integer
        Get
            Return m_nBatchSize
        End Get
    End Property

    Public ReadOnly Property LineCount() As Integer
        Get
            Return m_nLines
        End Get
    End Property

    Default Public ReadOnly Property LineAt(ByVal nIndex As Integer) As CSVLine
        Get
            On Error GoTo ErrorHandler

            ' An index outside the range falls through and returns a default CSVLine with Nothing
            ' items, so callers check LineCount first.
            If (nIndex >= 0) And (nIndex < m_nLines) Then
                Return m_Lines(nIndex)
            End If

ErrorHandler:
        End Get
    End Property

    Public Sub Clear()
        On Error GoTo ErrorHandler

        m_nLines = 0
        ' Clear also drops the extra capacity and reallocates a single batch.
        ReDim m_Lines(m_nBatchSize - 1)

ErrorHandler:
    End Sub

    Public Function Update( _
        ByVal nIndex As Integer, _
        ParamArray ByVal lineItems() As String _
        ) As Boolean
        On Error GoTo ErrorHandler

        If (nIndex >= 0) And (nIndex < m_nLines) Then
            ' The write goes to the array element itself because a copied CSVLine would not change
            ' the stored row; the lineItems array is stored as passed, not copied.
            m_Lines(nIndex).timestamp = Now()
            m_Lines(nIndex).items = lineItems
            Return True
        End If

ErrorHandler:
        Return False
    End Function

    Protected Sub AddLineItems( _
        ByVal lineItems() As String, _
        ByVal dtTimestamp As DateTime)

        ' Grows once the row count passes the last slot: with a batch of 8 the upper bound is 7,
        ' so the ninth row (m_nLines = 8) first resizes the upper bound to 15; errors here are
        ' handled by the callers Add and Insert.
        If (m_nLines > UBound(m_Lines)) Then
            ReDim Preserve m_Lines(UBound(m_Lines) + m_nBatchSize)
        End If

        With m_Lines(m_nLines)
            .timestamp = dtTimestamp
            .items = lineItems
        End With

        m_nLines += 1
    End Sub

    Public Sub Add(ParamArray ByVal lineItems() As String)
        On Error GoTo ErrorHandler

        AddLineItems(lineItems, Now())

        ' The new row's index is m_nLines - 1 because AddLineItems has already raised the count.
        RaiseEvent AddLine(m_nLines - 1, m_Lines(m_nLines - 1))
        Return

ErrorHandler:
        ' Errors are reported through ErrorReport.ReportErr and not raised again.
        ErrorReport.ReportErr(Err.Number, "CSVArray.Add", Err.Description)

    End Sub

    Public Sub Insert(ByVal iAtIndex As Integer, ParamArray ByVal lineItems() As String)
        On Error GoTo ErrorHandler

        Dim iLine As Integer

        ' A negative index is treated as 0, and an index at or past the last row appends through
        ' Add, which raises the event itself.
        If iAtIndex < 0 Then iAtIndex = 0

        If iAtIndex > LineCount - 1 Then
            Add(lineItems)
            Return
        End If

        ' Growth has to happen before shifting because the loop writes slot LineCount, one past
        ' the last row.
        If (m_nLines > UBound(m_Lines)) Then
            ReDim Preserve m_Lines(UBound(m_Lines) + m_nBatchSize)
        End If

        ' Shifts from the end downward: with 3 rows and iAtIndex 1, slot 3 takes slot 2, slot 2
        ' takes slot 1, and then slot 1 receives the new row.
        For iLine = LineCount To iAtIndex + 1 Step -1
            m_Lines(iLine) = m_Lines(iLine - 1)
        Next

        With m_Lines(iAtIndex)
            .timestamp = Now()
            .items = lineItems
        End With
        m_nLines += 1

        RaiseEvent AddLine(iAtIndex, m_Lines(iAtIndex))
        Return

ErrorHandler:
        ErrorReport.ReportErr(Err.Number, "CSVArray.Insert", Err.Description)

    End Sub


    ''' <summary>
    ''' Splits on every comma with no quote handling; if the text before the first comma is read as
    ''' a date by String2Date, it becomes the timestamp and is removed from the line.
    ''' </summary>
    Private Function AddLineFromText__ORIG( _
        ByVal sLine As String, _
        ByVal dtDefaultTimestamp As DateTime _
        ) As Boolean
        On Error GoTo ErrorHandler

        Dim nSepIndex As Integer
        Dim dtStamp As DateTime

        If sLine.Length > 0 Then
            nSepIndex = sLine.IndexOf(","c)
            Dim sTimeStamp As String

            If nSepIndex >= 0 Then
                sTimeStamp = sLine.Substring(0, nSepIndex)

            Else
                'No comma.
                sTimeStamp = sLine
            End If

            Dim nStartText As Integer

            If Not Utilities.String2Date(sTimeStamp, dtStamp) Then
                dtStamp = dtDefaultTimestamp
                nStartText = 0

            Else
                ' With no comma, nSepIndex is -1, so nStartText is 0 and the whole line stays as
                ' the single item.
                nStartText = nSepIndex + 1
                sLine = sLine.Substring(nStartText)
            End If

            AddLineItems(Split(sLine, ","), dtStamp)

            Return True
        End If

        Return False

ErrorHandler:
        ErrorReport.ReportErr(Err.Number, "CSVArray.AddLineFromText__ORIG", Err.Description)
        Return False
    End Function


    ''' <summary>
    ''' Parses one line with a small state machine: the separator ends an item unless quoting is on,
    ''' a quote switches quoting on or off, and a doubled quote inside quoting adds one literal
    ''' quote. It returns False, and adds nothing, for an empty line.
    ''' </summary>
    Public Function AddLineFromText( _
        ByVal sLine As String, _
        ByVal dtDefaultTimestamp As DateTime, _
        Optional ByVal cSepChar As Char = ","c _
        ) As Boolean
        On Error GoTo ErrorHandler

        Dim dtStamp As DateTime
        Dim cThisChar, cNextChar As Char
        Dim iChar As Integer
        Dim iLastChar As Integer
        Dim bInQuotes As Boolean

        If sLine.Length > 0 Then
            Dim achrLine() As Char = sLine.ToCharArray()
            Dim sItem As New Text.StringBuilder(sLine.Length)
            ' Starts with one slot, and each separator outside quotes adds one, so there is always
            ' one more item than separators seen; the last slot is filled after the loop, and a
            ' trailing separator leaves an empty last item.
            Dim astrItems(0) As String

            bInQuotes = False
            iLastChar = achrLine.GetUpperBound(0)

            For iChar = 0 To iLastChar
                cThisChar = achrLine(iChar)
                If iChar < iLastChar Then
                    cNextChar = achrLine(iChar + 1)
                Else
                    ' The null character at the end means a quote as the last character simply
                    ' ends quoting.
                    cNextChar = ControlChars.NullChar
                End If

                Select Case cThisChar

                    ' The separator is tested before the quote; inside quotes it is kept as a
                    ' literal character.
                    Case cSepChar
                        If bInQuotes Then
                            sItem.Append(cThisChar)

                        Else
                            'Done with this item.
                            astrItems(astrItems.GetUpperBound(0)) = sItem.ToString
                            ReDim Preserve astrItems(astrItems.GetUpperBound(0) + 1)
                            'NOTE: Do NOT use sItem.Clear() here. It doesn't work; performs no action.
                            sItem.Length = 0
                        End If

                    ' Tracing a,"b,""c""",d gives the items a, b,"c" and d: each doubled quote
                    ' appends one quote and skips its partner with iChar += 1, and the quote just
                    ' before the comma closes quoting.
                    Case kQuoteChar
                        If bInQuotes Then
                            If cNextChar = kQuoteChar Then
                                sItem.Append(kQuoteChar)
                                iChar += 1
                            Else
                                bInQuotes = False
                            End If
                        Else
                            ' A quote outside quoting opens it even in the middle of an item, and
                            ' the opening and closing quotes themselves are dropped, so ab"c,d"e
                            ' becomes the single item abc,de.
                            bInQuotes = True
                        End If

                    Case Else
                        sItem.Append(cThisChar)
                End Select
            Next

            'Done with the last item.
            astrItems(astrItems.GetUpperBound(0)) = sItem.ToString

            ' AsString writes the timestamp first, so lines written by this class get their stamp
            ' back here whenever String2Date accepts the first item; otherwise every item is kept
            ' and the default stamp is used.
            If Utilities.String2Date(astrItems(0), dtStamp) Then
                'First item is a date.
                Dim nItemCount As Integer = astrItems.GetUpperBound(0)
                ' nItemCount is the upper bound, one less than the item count, so 4 parsed items
                ' leave 3 here, and a line holding only a date yields an empty item array.
                Dim astrItemsNoStamp(nItemCount - 1) As String

                Array.Copy(astrItems, 1, astrItemsNoStamp, 0, nItemCount)

                AddLineItems(astrItemsNoStamp, dtStamp)

            Else
                AddLineItems(astrItems, dtDefaultTimestamp)
            End If

            Return True
        End If

        Return False

ErrorHandler:
        ErrorReport.ReportErr(Err.Number, "CSVArray.AddLineFromText", Err.Description)
        Return False
    End Function

    ''' <summary>
    ''' Copies each row's timestamp and items reference from csv, so the items arrays are shared
    ''' between the two arrays, and no AddLine event is raised.
    ''' </summary>
    Public Sub Append(ByVal csv As CSVArray)
        On Error GoTo ErrorHandler

        Dim nLine As Integer
        Dim nNeeded As Integer

        ' Grows by the larger of the batch size and csv's row count: with an upper bound of 7, 6
        ' rows and 3 incoming, 6+3-1 = 8 > 7, so it grows by 8 to an upper bound of 15.
        If m_nLines + csv.LineCount - 1 > UBound(m_Lines) Then
            nNeeded = CInt(IIf(csv.LineCount > m_nBatchSize, _
                csv.LineCount, _
                m_nBatchSize))
            ReDim Preserve m_Lines(UBound(m_Lines) + nNeeded)
        End If

        For nLine = 0 To csv.LineCount - 1
            m_Lines(m_nLines).timestamp = csv.LineAt(nLine).timestamp
            m_Lines(m_nLines).items = csv.LineAt(nLine).items
            m_nLines += 1
        Next

        Return

ErrorHandler:
        ErrorReport.ReportErr(Err.Number, "CSVArray.Append", Err.Description)
    End Sub

    Public Function RemoveAt(ByVal idxLine As Integer) As Boolean
        On Error GoTo ErrorHandler

        ' Shifts later rows down one slot and lowers the count; an out-of-range index returns
        ' False and leaves the rows unchanged.
        If (idxLine >= 0) AndAlso (idxLine < m_nLines) Then
            Dim idx As Integer

            For idx = idxLine + 1 To m_nLines - 1
                m_Lines(idx - 1) = m_Lines(idx)
            Next

            m_nLines -= 1

            Return True
        End If

ErrorHandler:
        Return False
    End Function

    ''' <summary>
    ''' Clamps the size to the range 8 to 32768 (3 becomes 8, 100000 becomes 32768), then discards
    ''' all rows and reallocates, so only the constructors call it.
    ''' </summary>
    Private Sub SetBatchSize(ByVal nLineBatchSize As Integer)
        If nLineBatchSize < MINIMUM_BATCH_SIZE Then
            m_nBatchSize = MINIMUM_BATCH_SIZE

        ElseIf nLineBatchSize > MAXIMUM_BATCH_SIZE Then
            m_nBatchSize = MAXIMUM_BATCH_SIZE

        Else
            m_nBatchSize = nLineBatchSize
        End If

        ReDim m_Lines(m_nBatchSize - 1)
        m_nLines = 0
    End Sub


End Class


'This datastore should only be written by a single application.
Public Class CSVDataStore
    ''' <summary>
    ''' Joins the parts of generated file names; GetFileNameParts splits names on the same string.
    ''' </summary>
    Public Const FileNamePartSeparator As String = "##"
    Public Const BadFileNameCharReplacement As Char = "_"c
    Private m_DirInfo As DirectoryInfo
    ''' <summary>
    ''' The current Windows account name without its domain, with illegal file name characters
    ''' replaced; it is part of every generated name except the one from GetFileInfo_Plain.
    ''' </summary>
    Private m_UserName As String

    ''' <summary>
    ''' Builds the data store into the ByRef dataStore, points logFile at the daily "Log" file and
    ''' writes an application info line; it returns True only when the log then reports an existing
    ''' file.
    ''' </summary>
    Public Shared Function OpenDataStoreAndLog( _
        ByRef dataStore As CSVDataStore, _
        ByVal logFile As Log, _
        Optional ByVal sDataStorePath As String = "" _
        ) As Boolean

        On Error GoTo ErrorHandler

        'The CSVDataStore and Log classes each need locale-dependent separators.
        Utilities.InitLocaleSeparators()

        ' An empty path selects the default Data folder under the application base directory.
        If sDataStorePath.Length > 0 Then
            'Make the directory if necessary.
            dataStore = New CSVDataStore(sDataStorePath, True)
        Else
            dataStore = New CSVDataStore
        End If

        ' NewFileInfo creates the daily log file if it does not exist yet.
        Dim fileInfo As System.IO.FileInfo = dataStore.GetDailyFileInfo("Log")

        logFile.FileInformation = fileInfo

        If logFile.FileInformation.Exists Then
            'Write an info line each time this gets called.
            '(Which is every time the program initializes.)
            logFile.LogApplicationInfo()
            Return True
        End If

        Return False

ErrorHandler:
        ' On an error, the error is reported and False is returned, and dataStore may already have
        ' been assigned.
        ErrorReport.ReportErr(Err.Number, "OpenDataStoreAndLog", Err.Description)
        Return False
    End Function


    ''' <summary>
    ''' Splits a name such as Base##user##stamp.csv into Base, user, stamp and csv, with the
    ''' extension, when there is one, as the last part.
    ''' </summary>
    Public Shared Function GetFileNameParts( _
        ByVal info As FileInfo _
        ) As String()

        Dim sNameOnly As String = info.Name
        Dim nDotIndex As Integer = sNameOnly.LastIndexOf(".")
        Dim sFileType As String = ""

        ' Only a dot after the first character counts as the start of an extension, so a name that
        ' begins with its only dot keeps no separate type part.
        If nDotIndex > 0 Then
            sFileType = sNameOnly.Substring(nDotIndex + 1)
            sNameOnly = Left(sNameOnly, nDotIndex)
        End If

        Dim aFileNameParts() As String = sNameOnly.Split(New String() {FileNamePartSeparator}, StringSplitOptions.None)

        If sFileType.Length > 0 Then
            ReDim Preserve aFileNameParts(aFileNameParts.GetUpperBound(0) + 1)
            aFileNameParts(aFileNameParts.GetUpperBound(0)) = sFileType
        End If

        Return aFileNameParts
    End Function


    Public Sub New( _
        ByVal sDirPath As String, _
        Optional ByVal bMakeDir As Boolean = True _
        )
        Initialize(sDirPath, bMakeDir)
    End Sub

    Public Sub New()
        Initialize("", True)
    End Sub


    Public ReadOnly Property DirectoryPath() As String
        Get
            Return m_DirInfo.FullName
        End Get
    End Property

    Public ReadOnly Property UserName() As String
        Get
            Return m_UserName
        End Get
    End Property

    ''' <summary>
    ''' The pattern matches any extension but only this directory, not its subdirectories; on equal
    ''' write times the file found first is kept, and when nothing matches, the loop leaves fiLatest
    ''' as Nothing.
    ''' </summary>
    Public Function FindLatestFileInfo(ByVal sBaseName As String) As FileInfo
        'Find the most recent file of the passed base name.
        'Return Nothing if not found.

        Dim afi() As FileInfo = m_DirInfo.GetFiles(sBaseName & "*")

        If afi IsNot Nothing Then
            Dim fi As FileInfo
            Dim fiLatest As FileInfo = Nothing

            For Each fi In afi
                If fiLatest Is Nothing Then
                    fiLatest = fi

                ElseIf fiLatest.LastWriteTime < fi.LastWriteTime Then
                    fiLatest = fi

                Else
                    'No action.
                End If
            Next

            Return fiLatest

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Yields Base##user##yyyy-MM-dd from the local date, so a new name starts each day.
    ''' </summary>
    Public Function GetDailyFileNamePart( _
        ByVal sBaseName As String _
        ) As String

        'Construct a timestamp having the form "2009-12-31".
        Dim sStamp As String = Format(Now(), "s")  '... YYYY-MM-DDTHH:mm:ss
        Dim idxTee As Integer = sStamp.IndexOf("T"c)

        If idxTee >= 0 Then
            sStamp = sStamp.Substring(0, idxTee)
        End If

        Return sBaseName & FileNamePartSeparator & m_UserName & FileNamePartSeparator & sStamp
    End Function


    Public Function GetDailyFileInfo(ByVal sBaseName As String) As System.IO.FileInfo
        ' The file is created if it is missing, because NewFileInfo opens it with OpenOrCreate.
        Return NewFileInfo(GetDailyFileNamePart(sBaseName) & ".csv")
    End Function


    Public Function GetNewDailySequentialFileInfo(ByVal sBaseName As String) As System.IO.FileInfo
        'This returns a daily file name having the form: sBaseName##Username##Date##xx.csv
        'BUT having a part '##xx' that is always new, guaranteed to be after any existing file(s).
        Dim sFileNamePart As String = GetDailyFileNamePart(sBaseName)
        ' GetFiles matches prefix*.csv in the directory and all its subdirectories, so the plain
        ' daily file and any numbered ones are all returned.
        Dim aFIs() As FileInfo = GetFiles(sFileNamePart)
        Dim sNewFileNamePart As String

        ' GetFiles returns Nothing only if the directory is missing or the search fails, and then
        ' the unnumbered daily name is used.
        If aFIs Is Nothing Then
            sNewFileNamePart = sFileNamePart

        Else
            'Extract the highest existing sequence number.

            Dim nHighest As Integer = 0
            Dim fi As FileInfo

            For Each fi In aFIs
                Dim sNewPart As String = fi.Name
                Dim nOldLen As Integer = sFileNamePart.Length
                ' nNewLen counts the characters between the prefix and ".csv": for prefix P, the
                ' file P##03.csv gives ##03 (length 4) and number 3, while P.csv gives 0 and is
                ' skipped.
                Dim nNewLen As Integer = fi.Name.Length - nOldLen - 4 '.csv

                If nNewLen > 2 Then

                    'It's a sequential file name with a sequence number.
                    Dim sNumber As String = sNewPart.Substring(nOldLen, nNewLen)
                    Dim nNumber As Integer

                    'May be seperated by "-", ".", or "##" ...if it's the same one as ours.
                    If sNumber.Substring(0, 2) = FileNamePartSeparator Then

                        Try
                            ' Only parts that begin with the separator are parsed, and a part that
                            ' CInt cannot convert is ignored.
                            nNumber = CInt(sNumber.Substring(2))
                            If nNumber > nHighest Then nHighest = nNumber
                        Catch ex As Exception
                        End Try

                    End If
                End If
            Next

            'Done with existing files. Build the new file info.
            sNewFileNamePart = sFileNamePart & FileNamePartSeparator & Format(nHighest + 1, "00")
        End If

        ' Format "00" pads the next number, so a highest of 3 gives ##04 and no numbered file
        ' gives ##01; numbers from 100 on take three digits.
        Return NewFileInfo(sNewFileNamePart & ".csv")
    End Function


    ''' <summary>
    ''' Colons are not allowed in Windows file names, so the stamp becomes "yyyy-MM-dd HH.mm.ss" and
    ''' the name changes once per second.
    ''' </summary>
    Public Function GetFileInfo(ByVal sBaseName As String) As System.IO.FileInfo
        Dim sPath As Text.StringBuilder = New Text.StringBuilder(Format(Now(), "s"))

        sPath.Replace(":"c, "."c)
        sPath.Replace("T"c, " "c)

        Return NewFileInfo(sBaseName & FileNamePartSeparator & m_UserName & FileNamePartSeparator & sPath.ToString() & ".csv")
    End Function


    Public Function GetFileInfo_NoDate(ByVal sBaseName As String) As System.IO.FileInfo
        ' The name carries the user but no date, so the same file is returned every day.
        Return NewFileInfo(sBaseName & FileNamePartSeparator & m_UserName & ".csv")
    End Function


    Public Function GetFileInfo_Plain(ByVal sBaseName As String) As System.IO.FileInfo
        Return NewFileInfo(sBaseName & ".csv")
    End Function

    ''' <summary>
    ''' FileMode.Open makes a missing file raise an error, which like any other failure returns
    ''' Nothing; the name is cleaned and taken relative to the store's directory.
    ''' </summary>
    Public Function GetExistingFileExact( _
        ByVal sFileName As String, _
        ByVal bRequireWritable As Boolean _
        ) As System.IO.FileInfo

        On Error GoTo ErrorHandler

        Return NewFileInfo( _
            sFileName, _
            FileMode.Open, _
            bRequireWritable _
            )

ErrorHandler:
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches subdirectories too; it returns Nothing when the directory is gone or an error
    ''' occurs, and an empty array when no file matches.
    ''' </summary>
    Public Function GetFiles(ByVal sBaseName As String) As FileInfo()
        On Error GoTo ErrorHandler

        If m_DirInfo.Exists Then
            Dim sPattern As String = sBaseName & "*.csv"

            Return m_DirInfo.GetFiles(sPattern, SearchOption.AllDirectories)
        End If

ErrorHandler:
        Return Nothing
    End Function

    Private Sub Initialize( _
        Optional ByVal sDirPath As String = "", _
        Optional ByVal bMakeDir As Boolean = True _
        )
        Dim sPath As String

        If sDirPath.Length = 0 Then
            sPath = System.AppDomain.CurrentDomain.BaseDirectory & _
                "Data\"

        ElseIf Right(sDirPath, 1) <> "\" Then
            ' NewFileInfo joins DirectoryPath and the file name directly, so the path is given a
            ' trailing backslash here.
            sPath = sDirPath & "\"

        Else
            sPath = sDirPath
        End If

        Dim info As DirectoryInfo

        ' A missing directory is created when bMakeDir is set; otherwise
        ' DirectoryNotFoundException is raised from the constructor.
        If Not Directory.Exists(sPath) Then
            If bMakeDir Then
                info = Directory.CreateDirectory(sPath)
            Else
                Throw New DirectoryNotFoundException _
                    ("Directory: " & sPath & " not found.")
            End If
        Else
            info = New DirectoryInfo(sPath)
        End If

        If info.Exists Then
            m_DirInfo = info
        Else
            Throw New DirectoryNotFoundException _
                ("Unable to make or open directory: " & sPath)
        End If

        Dim sUserName As String = System.Security.Principal.WindowsIdentity.GetCurrent().Name
        Dim nBS As Integer = sUserName.LastIndexOf("\"c)

        If nBS >= 0 Then sUserName = sUserName.Substring(nBS + 1)

        m_UserName = Utilities.ReplaceIllegalFilenameChars(sUserName, BadFileNameCharReplacement)
    End Sub

    ''' <summary>
    ''' Cleans the name, opens the file once to prove the requested access, and closes it at once;
    ''' with the default OpenOrCreate this leaves an empty file when none existed. Failures to open
    ''' reach the caller as exceptions.
    ''' </summary>
    Private Function NewFileInfo( _
        ByVal sFileName As String, _
        Optional ByVal mode As FileMode = FileMode.OpenOrCreate, _
        Optional ByVal bRequireWritable As Boolean = True _
        ) As System.IO.FileInfo

        Dim sPath As String
        Dim info As FileInfo

        sFileName = Utilities.ReplaceIllegalFilenameChars(sFileName, BadFileNameCharReplacement)
        sPath = DirectoryPath & sFileName

        info = New System.IO.FileInfo(sPath)

        ' Read-only access is requested when writing is not required, so read-only files can still
        ' be returned.
        Dim access As FileAccess = _
            CType(IIf(bRequireWritable, FileAccess.ReadWrite, FileAccess.Read), FileAccess)
        Dim stream As System.IO.FileStream = info.Open(mode, access)

        If stream.CanRead And (stream.CanWrite OrElse (Not bRequireWritable)) Then
            stream.Close()
            Return info
        Else
            Throw New System.IO.IOException( _
                "Unable to open or create file: " & sPath _
                )
        End If
    End Function
End Class

''' <summary>
''' A CSVArray mirrored to one file, where each line is written as the timestamp followed by the
''' items with quoting. With no file set, both writers return at once, so the rows stay in memory
''' only.
''' </summary>
Public Class CSVFile
    ''' <summary>
    ''' An optional second target that Log also writes to; it stays Nothing unless the caller sets
    ''' it.
    ''' </summary>
    Public LogFile As Log

    Public Event AddLine(ByVal iLineIndex As Integer, ByVal newLine As CSVLine)

    Protected m_Lines As CSVArray
    Protected m_FileInfo As System.IO.FileInfo
    ''' <summary>
    ''' Set by calls that change rows without writing them, and cleared by Commit and Clear after
    ''' the file is rewritten.
    ''' </summary>
    Protected m_UpdatesPending As Boolean

    Public Sub New()
        LogFile = Nothing
        m_Lines = New CSVArray
    End Sub

    ''' <summary>
    ''' No file is set here, and setting FileInformation later replaces the rows with a
    ''' default-sized array.
    ''' </summary>
    Public Sub New(ByVal nBatchSize As Integer)
        LogFile = Nothing
        m_Lines = New CSVArray(nBatchSize)
    End Sub

    Public Sub New(ByVal info As System.IO.FileInfo)
        LogFile = Nothing
        SetFileInfo(info)
    End Sub

    Public ReadOnly Property BatchSize() As Integer
        Get
            Return m_Lines.BatchSize
        End Get
    End Property

    Public ReadOnly Property LineCount() As Integer
        Get
            Return m_Lines.LineCount
        End Get
    End Property

    Default Public ReadOnly Property LineAt(ByVal nIndex As Integer) As CSVLine
        Get
            On Error GoTo ErrorHandler

            ' m_Lines(nIndex) goes through CSVArray's default LineAt property; an index outside
            ' the range returns a default CSVLine.
            If (nIndex >= 0) And (nIndex < LineCount) Then
                Return m_Lines(nIndex)
            End If

ErrorHandler:
        End Get
    End Property

    ''' <summary>
    ''' Setting this reloads the rows from the new file, discarding any in-memory rows and pending
    ''' changes.
    ''' </summary>
    Public Overridable Property FileInformation() As System.IO.FileInfo
        Get
            Return m_FileInfo
        End Get
        Set(ByVal value As System.IO.FileInfo)
            SetFileInfo(value)
        End Set
    End Property

    Public ReadOnly Property UpdatesPending() As Boolean
        Get
            Return m_UpdatesPending
        End Get
    End Property

    Public Sub Add(ParamArray ByVal lineItems() As String)
        On Error GoTo ErrorHandler

        ' Pending changes are written first, so the file matches memory before the new line is
        ' appended to it; any error in this method is swallowed.
        Commit()
        m_Lines.Add(lineItems)
        AppendLineToFile()

        'Wait to raise this event until after the new line is added in the form.
        RaiseEvent AddLine(LineCount - 1, m_Lines(LineCount - 1))

ErrorHandler:
    End Sub

    ''' <summary>
    ''' Only the items are used, so the line gets a new current timestamp.
    ''' </summary>
    Public Sub Add(ByVal line As CSVLine)
        Add(line.items)

    End Sub

    ''' <summary>
    ''' CSVFile's AddLine event is not raised here, and the file is untouched until Commit.
    ''' </summary>
    Public Sub AddNoCommit(ParamArray ByVal lineItems() As String)
        On Error GoTo ErrorHandler

        m_Lines.Add(lineItems)
        m_UpdatesPending = True

ErrorHandler:
    End Sub

    Public Sub AddNoCommit(ByVal line As CSVLine)
        On Error GoTo ErrorHandler

        m_Lines.Add(line.items)
        m_UpdatesPending = True

ErrorHandler:
    End Sub

    Public Sub Clear()
        ' With no rows nothing happens; otherwise the file is rewritten empty.
        If LineCount > 0 Then
            m_Lines.Clear()
            RewriteFile()
            m_UpdatesPending = False
        End If
    End Sub

    Public Sub Commit()
        If m_UpdatesPending Then
            RewriteFile()
            m_UpdatesPending = False
        End If
    End Sub

    ''' <summary>
    ''' An index past the last row appends through Add; otherwise the whole file is rewritten, which
    ''' also writes any pending changes.
    ''' </summary>
    Public Sub Insert(ByVal iAtIndex As Integer, ParamArray ByVal lineItems() As String)
        On Error GoTo ErrorHandler

        If iAtIndex < 0 Then iAtIndex = 0

        If iAtIndex > LineCount - 1 Then
            Add(lineItems)

        Else
            m_Lines.Insert(iAtIndex, lineItems)
            RewriteFile()
            RaiseEvent AddLine(iAtIndex, m_Lines(iAtIndex))
        End If

ErrorHandler:
    End Sub


    ''' <summary>
    ''' Reloads the rows from the current file, so a file must have been set first.
    ''' </summary>
    Public Sub ForceRead()
        SetFileInfo(m_FileInfo)
    End Sub

    ''' <summary>
    ''' Writes the line to this file at once through Add and, when LogFile is set, to that log too.
    ''' </summary>
    Public Sub Log(ParamArray ByVal lineItems() As String)
        Add(lineItems)

        If LogFile IsNot Nothing Then
            LogFile.Add(lineItems)
        End If
    End Sub


    ''' <summary>
    ''' Returns True after updating and committing the row whose first item matches, or False after
    ''' Add appends a new row and writes it.
    ''' </summary>
    Public Function UpdateOrAdd(ParamArray ByVal lineItems() As String) As Boolean
        ' Update the played sequence entry if it exists. Otherwise add it.
        If Update(lineItems) Then
            Commit()
            Return True

        Else
            Add(lineItems)
            Return False
        End If
    End Function

    ''' <summary>
    ''' An update stays pending, but the Add path still writes at once and commits earlier pending
    ''' changes first.
    ''' </summary>
    Public Function UpdateOrAddNoCommit(ParamArray ByVal lineItems() As String) As Boolean
        ' Update the played sequence entry if it exists. Otherwise add it.
        If Update(lineItems) Then
            Return True

        Else
            Add(lineItems)
            Return False
        End If
    End Function


    ''' <summary>
    ''' Replaces the items and timestamp of only the first row whose first item equals lineItems(0);
    ''' it returns False when no row matches or lineItems is empty.
    ''' </summary>
    Public Function Update(ParamArray ByVal lineItems() As String) As Boolean
        On Error GoTo ErrorHandler

        If lineItems.Length > 0 Then

            'The first string is the index key (for example, the display ID of the sequence.)
            Dim nLine As Integer

            For nLine = 0 To m_Lines.LineCount - 1
                If m_Lines.LineAt(nLine).ItemCount > 0 AndAlso m_Lines.LineAt(nLine).items(0) = lineItems(0) Then
                    If m_Lines.Update(nLine, lineItems) Then
                        m_UpdatesPending = True
                        Return True

                    Else
                        ' This exception jumps to the method's own handler, so callers see only
                        ' False.
                        Throw New Exception("Unexpected update failure.")
                    End If
                End If
            Next
        End If

ErrorHandler:
        Return False
    End Function

    ''' <summary>
    ''' With rows {A,1,x} and {A,2}, Find("A","2") returns 1 and Find("A") returns 0; an empty
    ''' argument list returns -1.
    ''' </summary>
    Public Function Find(ParamArray ByVal lineItems() As String) As Integer
        ' Return the line number or -1.
        On Error GoTo ErrorHandler

        If lineItems.Length > 0 Then

            'The first string is the index key (for example, the display ID of the sequence.)
            Dim nLine As Integer
            Dim iKey As Integer

            For nLine = 0 To m_Lines.LineCount - 1
                Dim bMatch As Boolean = True

                ' The given items must match the first items of a line, in order; the first
                ' such line is returned. A shorter line does not match.
                For iKey = 0 To lineItems.Length - 1
                    If iKey >= m_Lines.LineAt(nLine).ItemCount OrElse m_Lines.LineAt(nLine).items(iKey) <> lineItems(iKey) Then
                        bMatch = False
                        Exit For
                    End If
                Next

                If bMatch Then
                    Return nLine
                End If
            Next
        End If

ErrorHandler:
        Return -1
    End Function


    Public Function RemoveAt(ByVal idxLine As Integer) As Boolean
        If m_Lines.RemoveAt(idxLine) Then
            ' The file still holds the removed line until Commit, or another rewrite, writes the
            ' rows again.
            m_UpdatesPending = True
            Return True

        Else
            Return False
        End If
    End Function

    Protected Sub AppendLineToFile()
        'During construction m_FileInfo may not be valid.
        On Error GoTo ErrorHandler

        If m_FileInfo Is Nothing Then Return

        ' Appends only the last row, so it is called right after a row is added at the end;
        ' File.AppendText creates the file if it is missing.
        Dim sLine As String = LineAt(LineCount - 1).AsString(",", True)
        Dim sw As StreamWriter

        sw = File.AppendText(m_FileInfo.FullName)
        sw.WriteLine(sLine)
        sw.Close()
        sw = Nothing
        Return

ErrorHandler:
        If sw IsNot Nothing Then sw.Close()
        ErrorReport.ReportErr(Err.Number, "CSVFile.AppendLineToFile", Err.Description)
    End Sub

    Protected Sub RewriteFile()
        'During construction m_FileInfo may not be valid.
        On Error GoTo ErrorHandler

        If m_FileInfo Is Nothing Then Return

        Dim sLine As String
        Dim nLine As Integer
        Dim swFile As StreamWriter

        ' CreateText replaces the file's contents, and each row is then written in order.
        swFile = File.CreateText(m_FileInfo.FullName)

        For nLine = 0 To LineCount - 1
            sLine = LineAt(nLine).AsString(",", True)
            swFile.WriteLine(sLine)
        Next

        swFile.Close()
        swFile = Nothing

        Return

ErrorHandler:
        If swFile IsNot Nothing Then swFile.Close()
        ErrorReport.ReportErr(Err.Number, "CSVFile.RewriteFile", Err.Description)
    End Sub

    ''' <summary>
    ''' info must not be Nothing, because Refresh is called on it.
    ''' </summary>
    Protected Sub SetFileInfo(ByVal info As FileInfo)
        m_FileInfo = info
        ' FileInfo caches Exists; the file may have been made since (by this instance, too).
        m_FileInfo.Refresh()

        If m_FileInfo.Exists Then
            ' The file's last write time becomes the timestamp for lines whose first item is not
            ' read as a date.
            m_Lines = New CSVArray(info.FullName, info.LastWriteTime)

        Else
            m_Lines = New CSVArray
        End If
    End Sub

End Class
