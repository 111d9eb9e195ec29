Imports System.IO

''' <summary>
''' Process-wide error reporting. ErrorLog keeps the 10 most recent entries. Set ShowMsgBox to False
''' to suppress the modal dialog, for example during unattended runs.
''' </summary>
Public Module ErrorReport

    Public ErrorLog As New Log(10)
    Public ShowMsgBox As Boolean = True

    Sub ReportErr(ByVal errNum As Integer, ByVal src As String, ByVal errDesc As String)
        ' The static flag stops recursion. If adding to ErrorLog reports an error itself, the
        ' nested call can still show its message but does not log again. An error in the add
        ' itself still clears the flag.
        Static bLoggingError As Boolean
        On Error GoTo ErrorHandler

        If ShowMsgBox Then
            Dim msg As String = "ERROR: " & errNum & vbCrLf & "SRC: " & src & vbCrLf & "DESC: " & errDesc
            MsgBox(msg, MsgBoxStyle.Critical, "Error")
        End If

        If Not bLoggingError Then
            bLoggingError = True

            On Error Resume Next
            ErrorLog.Add(CStr(errNum), src, errDesc)

            bLoggingError = False
        End If
Exit Sub
ErrorHandler:
    End Sub

    Sub ReportException(ByVal ex As Exception, ByVal src As String)
        ' Same re-entry guard as ReportErr, kept separately for exceptions.
        Static bLoggingException As Boolean
        On Error GoTo ErrorHandler

        If ShowMsgBox Then
            Dim msg As String = "ERROR: " & vbCrLf & "SRC: " & src & vbCrLf & "DESC: " & ex.Message
            MsgBox(msg, MsgBoxStyle.Critical, "Exception")
        End If

        If Not bLoggingException Then
            bLoggingException = True

            ' Exceptions carry no numeric code, so "0" fills the error-number column.
            On Error Resume Next
            ErrorLog.Add({"0", src, ex.Message})

            bLoggingException = False
        End If
ErrorHandler:
    End Sub

End Module


''' <summary>
''' IComparer for sorting FileInfo arrays by write time, name or full path. If either argument is
''' not a FileInfo, the function returns 0 and treats them as equal.
''' </summary>
Public Class FileInfoComparer
    Implements IComparer

    Public Enum HowToCompare
        byLastWriteTime
        byName
        byFullName
    End Enum
    Public Selector As HowToCompare
    Public Reverse As Boolean

    Sub New(ByVal byWhat As HowToCompare, Optional ByVal bReverse As Boolean = False)
        Me.Selector = byWhat
        Me.Reverse = bReverse
    End Sub

    Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        If TypeOf (x) Is FileInfo And TypeOf (y) Is FileInfo Then

            ' Results of comparison function will be between -3 .. 0 .. +3,
            '  where sign(-) means x precedes y
            '        sign(+) means x follows y
            '      integer value indicates "how much" they differ

            Dim fiX As FileInfo = CType(x, FileInfo)
            Dim fiY As FileInfo = CType(y, FileInfo)
            Dim compResult As Integer

            Select Case Selector
                Case HowToCompare.byFullName
                    compResult = fiX.FullName.CompareTo(fiY.FullName)
                Case HowToCompare.byLastWriteTime
                    compResult = fiX.LastWriteTime.CompareTo(fiY.LastWriteTime)
                Case HowToCompare.byName
                    compResult = fiX.Name.CompareTo(fiY.Name)
            End Select

            ' Negating the result gives descending order.
            Return IIf(Me.Reverse, -compResult, compResult)
        End If

    End Function
End Class
