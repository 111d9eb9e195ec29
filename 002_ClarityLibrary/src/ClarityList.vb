Option Strict On
Option Explicit On
Option Infer On

''' <summary>
''' Hex lists in the form {0x1A,0xFF}, written by the FormatHex functions and read by the Parse
''' functions.
''' </summary>
Public Class ClarityList
    'Assume all 8-bit values separated by COMMAS and, if present, surrounded by CURLY braces
    Public Shared Function ParseBytes(ByVal sList As String) As Byte()
        ' Braces are required and only the first {...} group is read. Input of 4 chars or fewer,
        ' without a closing brace, or with fewer than 3 chars between the braces gives a
        ' one-element array holding 0: "{1}" does, "{1,2}" doesn't. Each item is trimmed and read
        ' as hex with or without 0x, so "{0x1A, FF}" gives 26 and 255. A bad item, or one over
        ' 255, throws, and nothing is caught.
        Dim aBytes(0) As Byte
        Dim nOpen, nClose, nLength As Int32

        'Find start of data or bail out
        If sList.Length > 4 Then
            nOpen = sList.IndexOf("{")
            If nOpen >= 0 Then
                'Find end of data or bail out
                nClose = sList.IndexOf("}", nOpen)
                If nClose > nOpen Then
                    'at least three chars between braces?
                    nLength = nClose - nOpen - 1
                    If nLength > 2 Then


                        'Extract all vals between curlies and split at commas
                        Dim s, t As String
                        Dim i As Int32

                        Dim aString() As String = Split(sList.Substring(nOpen + 1, nLength), ",")
                        ReDim aBytes(aString.GetUpperBound(0))

                        For i = 0 To aString.GetUpperBound(0)
                            s = aString(i)
                            t = s.Trim()
                            aBytes(i) = Convert.ToByte(t, 16)
                        Next
                    End If
                End If
            End If
        End If

        Return aBytes
    End Function
    'Assume all 16-bit values separated by COMMAS and, if present, surrounded by CURLY braces
    Public Shared Function ParseWORDs(ByVal sList As String) As UInt16()
        ' Same rules as ParseBytes, for items up to FFFF.
        Dim aWords(0) As UInt16
        Dim nOpen, nClose, nLength As Int32

        'Find start of data or bail out
        If sList.Length > 4 Then
            nOpen = sList.IndexOf("{")
            If nOpen >= 0 Then
                'Find end of data or bail out
                nClose = sList.IndexOf("}", nOpen)
                If nClose > nOpen Then
                    'at least three chars between braces?
                    nLength = nClose - nOpen - 1
                    If nLength > 2 Then


                        'Extract all vals between curlies and split at commas
                        Dim s, t As String
                        Dim i As Int32

                        Dim aString() As String = Split(sList.Substring(nOpen + 1, nLength), ",")
                        ReDim aWords(aString.GetUpperBound(0))

                        For i = 0 To aString.GetUpperBound(0)
                            s = aString(i)
                            t = s.Trim()
                            aWords(i) = Convert.ToUInt16(t, 16)
                        Next
                    End If
                End If
            End If
        End If

        Return aWords
    End Function
    'Assume all 16-bit values separated by COMMAS and, if present, surrounded by CURLY braces
    Public Shared Function ParseInt16s(ByVal sList As String) As Int16()
        ' Same rules as ParseBytes. Items are two's complement, so FFFF gives -1 and 8000 gives
        ' -32768.
        Dim aInt16s(0) As Int16
        Dim nOpen, nClose, nLength As Int32

        'Find start of data or bail out
        If sList.Length > 4 Then
            nOpen = sList.IndexOf("{")
            If nOpen >= 0 Then
                'Find end of data or bail out
                nClose = sList.IndexOf("}", nOpen)
                If nClose > nOpen Then
                    'at least three chars between braces?
                    nLength = nClose - nOpen - 1
                    If nLength > 2 Then


                        'Extract all vals between curlies and split at commas
                        Dim s, t As String
                        Dim i As Int32

                        Dim aString() As String = Split(sList.Substring(nOpen + 1, nLength), ",")
                        ReDim aInt16s(aString.GetUpperBound(0))

                        For i = 0 To aString.GetUpperBound(0)
                            s = aString(i)
                            t = s.Trim()
                            aInt16s(i) = Convert.ToInt16(t, 16)
                        Next
                    End If
                End If
            End If
        End If

        Return aInt16s
    End Function
    'Assume all 32-bit values separated by COMMAS and, if present, surrounded by CURLY braces
    Public Shared Function Parse(ByVal sList As String) As Int32()
        ' Same rules as ParseBytes. FFFFFFFF gives -1.
        Dim aInt32(0) As Int32
        Dim nOpen, nClose, nLength As Int32

        'Find start of data or bail out
        If sList.Length > 4 Then
            nOpen = sList.IndexOf("{")
            If nOpen >= 0 Then
                'Find end of data or bail out
                nClose = sList.IndexOf("}", nOpen)
                If nClose > nOpen Then
                    'at least three chars between braces?
                    nLength = nClose - nOpen - 1
                    If nLength > 2 Then


                        'Extract all vals between curlies and split at commas
                        Dim s, t As String
                        Dim i As Int32

                        Dim aString() As String = Split(sList.Substring(nOpen + 1, nLength), ",")
                        ReDim aInt32(aString.GetUpperBound(0))

                        For i = 0 To aString.GetUpperBound(0)
                            s = aString(i)
                            t = s.Trim()
                            aInt32(i) = Convert.ToInt32(t, 16)
                        Next
                    End If
                End If
            End If
        End If

        Return aInt32
    End Function

    ''' <summary>
    ''' digits is a minimum width, so {26, 255} with 2 gives "{0x1A,0xFF}". Negative values print in
    ''' full two's complement, so -1 gives 0xFFFFFFFF. An empty array gives "{}", which the Parse
    ''' functions read back as a single 0.
    ''' </summary>
    Public Shared Function FormatHex(ByVal a() As Int32, ByVal digits As Int32) As String
        Dim s As String = "{"
        Dim fmt As String = "X" + digits.ToString()
        Dim i, v As Int32

        For i = 0 To a.GetUpperBound(0)
            v = a(i)
            If i > 0 Then s += ","
            s = s & "0x" & v.ToString(fmt)
        Next

        s += "}"
        Return s
    End Function

    ''' <summary>
    ''' Same layout as FormatHex. 65535 with 4 digits gives 0xFFFF.
    ''' </summary>
    Public Shared Function FormatHexWORD(ByVal a() As UInt16, ByVal digits As Int32) As String
        Dim s As String = "{"
        Dim fmt As String = "X" + digits.ToString()
        Dim i As Int32
        Dim v As UInt16

        For i = 0 To a.GetUpperBound(0)
            v = a(i)
            If i > 0 Then s += ","
            s = s & "0x" & v.ToString(fmt)
        Next

        s += "}"
        Return s
    End Function

    ''' <summary>
    ''' Same layout as FormatHex. -1 prints as 0xFFFF for any digit count up to 4.
    ''' </summary>
    Public Shared Function FormatHexInt16(ByVal a() As Int16, ByVal digits As Int32) As String
        Dim s As String = "{"
        Dim fmt As String = "X" + digits.ToString()
        Dim i As Int32
        Dim v As Int16

        For i = 0 To a.GetUpperBound(0)
            v = a(i)
            If i > 0 Then s += ","
            s = s & "0x" & v.ToString(fmt)
        Next

        s += "}"
        Return s
    End Function
End Class
