' Holds color measurements per cube ID, reads them back from a CSV measurement file, and
' summarizes one color across the wall. GetColorRecords scans the file for lines holding a given
' color, fills a record per matching line and validates each record's color. MinMaxAverage then
' works only on records whose color validated and reports extremes, their IDs, the average and the
' spreads around it. WallMeasurementListItem pairs a file's FileInfo with a readable name from
' ToString and loads the measurement file only when DataFile is first read.
Imports System.IO

Public Structure WallMeasurementRecord
    Public sID As String
    Public colorname As String
    Public Yxy As ColorSpace.TypeYxy
    Public ColorIsValid As Boolean

    ' Revision:   2.10.1.6  
    ' ------------------------------------------------------------------------------------------------------
    Public Function ValidateColor() As Boolean
        ' MinMaxAverage counts only records where this flag is True, so this call decides which
        ' measurements enter the statistics.
        ColorIsValid = Yxy.IsColor(colorname, False) ' tolerance too small for detecting correct color
        Return (ColorIsValid)
    End Function

End Structure

Public Class WallMeasurementFile
    Inherits CSVFile

    Public Const BaseName As String = "WallMeasurement"

    Public Sub New(ByVal info As System.IO.FileInfo)
        MyBase.New(info)
    End Sub

    Public Sub New(ByVal ds As CSVDataStore, Optional ByVal nMeasurements As Integer = 0)
        ' $Revision:   2.37.1.4  $
        ' ----------------------------------------------------------------------
        MyBase.New(CType(IIf(nMeasurements > 0, nMeasurements + 16, 64), Integer))
        ' The file location comes from the data store under BaseName and not from a
        ' caller-supplied path.
        m_FileInfo = ds.GetFileInfo(WallMeasurementFile.BaseName)
    End Sub

    ' Returns all the ids where pattern = color
    ' 3/10/10 changed pattern to color
    ' $Revision:   2.37.1.4  $
    ' --------------------------------------------------------------------------
    Public Function GetColorRecords(ByVal color As Display.ePatterns) As WallMeasurementRecord()
        Dim sPattern As String
        Dim line As CSVLine
        Dim nLine As Integer
        Dim nFirst As Integer
        Dim nFirst2 As Integer
        ' Sized for every line matching; nFirst2 starts at 0 and counts the records actually
        ' filled, and the array is trimmed to that count afterwards.
        Dim records(0 To LineCount() - 1) As WallMeasurementRecord

        sPattern = Display.Pattern2Name(color)
        For nLine = 0 To LineCount() - 1
            line = Me.LineAt(nLine)
            ' The ID and color name are read from the two fields before the "Yxy=" marker and Y, x
            ' and y from the three after it; lines where the marker is missing or sits before
            ' field 2 are skipped.
            nFirst = line.IndexOf("Yxy=")
            If (nFirst >= 2) Then
                ' Only lines whose color-name field equals the name of the requested pattern are
                ' kept.
                If (line(nFirst - 1) = sPattern) Then
                    records(nFirst2).sID = line(nFirst - 2)
                    records(nFirst2).colorname = line(nFirst - 1)
                    records(nFirst2).Yxy.Y1 = Utilities.str2dbl(line(nFirst + 1))
                    records(nFirst2).Yxy.x = Utilities.str2dbl(line(nFirst + 2))
                    records(nFirst2).Yxy.y2 = Utilities.str2dbl(line(nFirst + 3))
                    records(nFirst2).ValidateColor()
                    nFirst2 += 1
                End If
            End If
        Next

        ' Resizes the array to eliminate any empty entries
        ReDim Preserve records(0 To nFirst2 - 1)
        GetColorRecords = records
    End Function

    ' Returns the number of wall entries
    ' $Revision:   2.37.1.4  $
    ' ---------------------------------------------------------------------------------------------------------
    Public Function MinMaxAverage(ByVal record() As WallMeasurementRecord, ByRef min As MinOrMaxWithIds,
                                  ByRef max As MinOrMaxWithIds, ByRef avg As ColorSpace.TypeYxy,
                                  ByRef diffplus As ColorSpace.TypeYxy, ByRef diffminus As ColorSpace.TypeYxy) As Integer
        Dim nSize As Integer
        Dim nIndex As Integer
        ' Minimums start high and maximums start at zero, so the first valid record sets all six
        ' extremes.
        Dim minY1 As Double = 1000
        Dim minx As Double = 10
        Dim miny2 As Double = 10
        Dim maxY1 As Double
        Dim maxx As Double
        Dim maxy2 As Double
        Dim avgY1 As Double
        Dim avgx As Double
        Dim avgy2 As Double
        Dim avgCount As Integer
        Dim minY1Col As String = ""
        Dim minxCol As String = ""
        Dim miny2Col As String = ""
        Dim maxY1Col As String = ""
        Dim maxxCol As String = ""
        Dim maxy2Col As String = ""

        ' $Revision:   2.37.1.4  $
        ' --------------------------------------------------------------------------------------------------------------------------
        On Error GoTo ArrayMinMax_Err

        nSize = record.Length
        For nIndex = 0 To nSize - 1
            ' Records whose color failed validation are skipped for min, max and average, but they
            ' still count in the returned length.
            If (record(nIndex).ColorIsValid) Then
                If (record(nIndex).Yxy.Y1 > maxY1) Then
                    maxY1 = record(nIndex).Yxy.Y1
                    maxY1Col = record(nIndex).sID
                End If
                If (record(nIndex).Yxy.Y1 < minY1) Then
                    minY1 = record(nIndex).Yxy.Y1
                    minY1Col = record(nIndex).sID
                End If
                If (record(nIndex).Yxy.x > maxx) Then
                    maxx = record(nIndex).Yxy.x
                    maxxCol = record(nIndex).sID
                End If
                If (record(nIndex).Yxy.x < minx) Then
                    minx = record(nIndex).Yxy.x
                    minxCol = record(nIndex).sID
                End If
                If (record(nIndex).Yxy.y2 > maxy2) Then
                    maxy2 = record(nIndex).Yxy.y2
                    maxy2Col = record(nIndex).sID
                End If
                If (record(nIndex).Yxy.y2 < miny2) Then
                    miny2 = record(nIndex).Yxy.y2
                    miny2Col = record(nIndex).sID
                End If
                avgY1 += record(nIndex).Yxy.Y1
                avgx += record(nIndex).Yxy.x
                avgy2 += record(nIndex).Yxy.y2
                avgCount += 1
            End If
        Next

        ' With no valid records this is 0 / 0 on Doubles, so the averages and the spreads computed
        ' from them are NaN and no error is raised.
        avgY1 /= avgCount
        avgx /= avgCount
        avgy2 /= avgCount

        min.Yxy.Y1 = minY1
        min.Yxy.x = minx
        min.Yxy.y2 = miny2
        max.Yxy.Y1 = maxY1
        max.Yxy.x = maxx
        max.Yxy.y2 = maxy2

        min.Y1ID = minY1Col
        min.xID = minxCol
        min.y2ID = miny2Col
        max.Y1ID = maxY1Col
        max.xID = maxxCol
        max.y2ID = maxy2Col

        avg.Y1 = avgY1
        avg.x = avgx
        avg.y2 = avgy2

        ' The Y spread is a percentage of the average and the x and y spreads are absolute; e.g.
        ' max Y 110 and average 100 gives +10, and min Y 95 gives -5.
        diffplus.Y1 = ((maxY1 - avgY1) * 100) / avgY1
        diffplus.x = maxx - avgx
        diffplus.y2 = maxy2 - avgy2

        diffminus.Y1 = ((minY1 - avgY1) * 100) / avgY1
        diffminus.x = minx - avgx
        diffminus.y2 = miny2 - avgy2

ArrayMinMax_Err:
        ' The normal path also ends here after falling through the label, and both paths return
        ' the input length.
        Return (record.Length)
    End Function
End Class

Public Class WallMeasurementListItem
    Private m_Info As FileInfo
    Private m_DisplayString As String
    Private m_DataFile As WallMeasurementFile

    ' Revision: 4.5  
    Public Sub New(ByVal info As FileInfo, Optional ByVal dataFile As WallMeasurementFile = Nothing)
        Dim sString As String
        Dim Str2Remove As String

        m_Info = info
        m_DataFile = dataFile

        ' $Revision:   3.18  $
        ' -------------------------------------------------------------------------------------------------------------------------
        Str2Remove = WallMeasurementFile.BaseName & "##"
        sString = m_Info.Name
        If (sString.StartsWith(Str2Remove)) Then
            sString = sString.Substring(Str2Remove.Length)
        End If
        sString = sString.Remove(sString.Length - 4)
        sString = sString.Replace("##", " ")

        m_DisplayString = sString
    End Sub


    Public ReadOnly Property DataFile() As WallMeasurementFile
        Get
            ' $Revision:   2.7  $
            ' -------------------------------------------------------------------------------------------------------------
            On Error GoTo Err_NoFileInfo

            ' Returns the file passed to the constructor or loaded earlier; otherwise loads it
            ' once from m_Info and caches it. With neither, or on a load error, it returns
            ' Nothing.
            If (Not m_DataFile Is Nothing) Then
                Return (m_DataFile)
            End If
            If (Not m_Info Is Nothing) Then
                m_DataFile = New WallMeasurementFile(m_Info)
                Return (m_DataFile)
            End If
Err_NoFileInfo:
Err_NotLoadedYet:
            Return (Nothing)
        End Get
    End Property

    ' $Revision:   2.7  $
    ' ------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Info() As FileInfo
        Get
            Return (m_Info)
        End Get
    End Property


    ''' <summary>
    ''' The ToString result is the display name built in the constructor, so a list that shows items
    ''' through ToString shows this name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return (m_DisplayString)
    End Function

End Class
