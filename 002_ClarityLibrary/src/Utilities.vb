' Shared helpers for formatting numbers to fixed decimals, checking process bitness, converting
' strings to dates and numbers without throwing, detecting the locale's separators, sanitizing
' file names, mapping TriStateResult to a color or label, moving forms back on screen and storing
' app settings. The detected decimal and thousands separators are cached in two module fields.
' They are filled by InitLocaleSeparators, directly or through DecimalSymbolIsPeriod.
' ScanForDecimalAndThousandsSeparators refuses to run until they are set. Until then, str2sng and
' str2dbl skip separator normalization and convert the raw string.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.IO
Imports Microsoft.Win32
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

Public Module Utilities

   Private Const kNullCharacter As System.Char = ChrW(0)

   ''' <summary>
   ''' Starts as the null character, which LocaleSeparatorsInitialized reads as "not yet detected";
   ''' the same holds for the thousands separator below.
   ''' </summary>
   Private s_LocaleDecimalSeparator As Char = CType(vbNullString, Char)
   Private s_LocaleThousandsSeparator As Char = CType(vbNullString, Char)


   Public Function F0(ByVal d As Double) As String
      Return Format(d, "0")
   End Function
   Public Function F1(ByVal d As Double) As String
      Return Format(d, "0.0")
   End Function
   Public Function F2(ByVal d As Double) As String
      Return Format(d, "0.00")
   End Function
   Public Function F3(ByVal d As Double) As String
      Return Format(d, "0.000")
   End Function
   Public Function F4(ByVal d As Double) As String
      Return Format(d, "0.0000")
   End Function
   Public Function F5(ByVal d As Double) As String
      Return Format(d, "0.00000")
   End Function
   Public Function F6(ByVal d As Double) As String
      Return Format(d, "0.000000")
   End Function


   Public Function ThisIsA32bitProcess() As Boolean
      Return IntPtr.Size = 4
   End Function
   Public Function ThisIsA64bitProcess() As Boolean
      Return IntPtr.Size = 8
   End Function


   Public Function String2Date(ByVal s As String, ByRef dtResult As Date) As Boolean
      ' Any conversion error jumps to Trap and returns False, leaving the ByRef result unchanged;
      ' the same pattern is used by the three converters below, all parsing with the current
      ' culture.
      On Error GoTo Trap
      dtResult = CDate(s)
      Return True
Trap: Return False
   End Function

   Public Function String2Single(ByVal s As String, ByRef sngResult As Single) As Boolean
      On Error GoTo Trap
      sngResult = CSng(s)
      Return True
Trap: Return False
   End Function

   Public Function String2Double(ByVal s As String, ByRef dblResult As Double) As Boolean
      On Error GoTo Trap
      dblResult = CDbl(s)
      Return True
Trap: Return False
   End Function

   Public Function String2Integer(ByVal s As String, ByRef intResult As Integer) As Boolean
      On Error GoTo Trap
      intResult = CInt(s)
      Return True
Trap: Return False
   End Function

   Public Function DecimalSymbolIsPeriod() As Boolean
      On Error GoTo Trap
      ' Detection runs lazily on the first call; if it fails, the separators stay null and the
      ' comparison yields False.
      If LocaleSeparatorsInitialized() = False Then InitLocaleSeparators()
      Return (s_LocaleDecimalSeparator = CType(".", Char))
      Exit Function
Trap: Return False
   End Function

   Public Function GetDecimalSeparatorString() As String
      On Error GoTo Trap
      ' Does not trigger detection; before InitLocaleSeparators succeeds, this returns the null
      ' character as a string.
      Return s_LocaleDecimalSeparator.ToString()
      Exit Function
Trap: Return vbNullString
   End Function

   Public Function GetThousandsSeparatorString() As String
      On Error GoTo Trap
      Return s_LocaleThousandsSeparator.ToString()
      Exit Function
Trap: Return vbNullString
   End Function

   Public Function LocaleSeparatorsInitialized() As Boolean
      Return ((s_LocaleDecimalSeparator <> kNullCharacter) And (s_LocaleThousandsSeparator <> kNullCharacter))
   End Function

   Public Function InitLocaleSeparators() As Boolean
      ' In the US, when passed to this function, Format(1000.1, "0,000.0")
      ' should return "1,000.1". The same string has a different meaning
      ' in locales where the comma and period are used in reverse
      ' to format numbers.  When passed a number string formatted per
      ' "0,000.0," this function must recognize and return the proper
      ' separator symbols for that locale.

      On Error GoTo Trap
      ' With US settings this gives "1,000.1", so position 1 holds the thousands separator and the
      ' character before the final "1" holds the decimal separator; a locale that swaps them gives
      ' "1.000,1".
      Dim s As String = Format(1000.1, "0,000.0")
      Dim last As Integer = s.Length - 1
      If ((s.Chars(0) = CChar("1")) And (s.Chars(last) = CChar("1"))) Then
         s_LocaleThousandsSeparator = s.Chars(1)
         s_LocaleDecimalSeparator = s.Chars(last - 1)
         ' If both positions hold the same character, the two roles cannot be told apart, so both
         ' are reset and detection reports failure.
         If (s_LocaleThousandsSeparator = s_LocaleDecimalSeparator) Then
            s_LocaleThousandsSeparator = kNullCharacter
            s_LocaleDecimalSeparator = kNullCharacter
         End If
         Return LocaleSeparatorsInitialized()
      End If
' A string not starting and ending with "1" falls through to this label and returns False.
Trap: Return False
   End Function


   Private Function ScanForDecimalAndThousandsSeparators(ByVal inStr As String, ByRef outStr As String) As Boolean
      On Error GoTo Trap
      If (LocaleSeparatorsInitialized() = False) Then Return False

      Dim c() As Char = inStr.ToCharArray
      Dim i As Integer
      Dim ch As Char
      Dim sep1 As Char = kNullCharacter
      Dim sep1Pos As Integer = -1
      Dim sep2 As Char = kNullCharacter

      ' Digits, signs and exponent letters; any other character is treated as a separator.
      Const kExpSign As String = "0123456789-eE+"

      Const kInitialState As Integer = 1
      Const kFoundADigit As Integer = 2
      Const kScanningForIllegalSeparators As Integer = 3
      Dim state As Integer = kInitialState

      ' Scans right to left. The first separator found is taken as the decimal (sep1). The next
      ' different one is the thousands separator (sep2). If that next one repeats sep1, the number
      ' has only thousands separators, so sep1 is cleared. After that, every remaining separator
      ' must equal sep2.
      For i = (c.Length - 1) To 0 Step -1
         ch = c(i)
         Select Case state
            Case kInitialState
               If kExpSign.IndexOf(ch) < 0 Then
                  sep1 = ch
                  sep1Pos = i
                  state = kFoundADigit
               End If
            Case kFoundADigit
               If kExpSign.IndexOf(ch) < 0 Then
                  sep2 = ch
                  If ch <> sep1 Then
                     state = kScanningForIllegalSeparators
                  Else
                     sep1 = kNullCharacter
                     sep1Pos = -1
                     state = kScanningForIllegalSeparators
                  End If
               End If
            Case kScanningForIllegalSeparators
               If Not (ch = sep2 OrElse kExpSign.IndexOf(ch) >= 0) Then
                  ' bad format.
                  Return False
               End If
            Case Else
               ' Illegal state in Scan...() function.
               Return False
         End Select
      Next

      If ((sep1 = kNullCharacter) And (sep2 = kNullCharacter)) Then
         ' no separators found.
         Return False
      Else
         Dim sb As StringBuilder
         ' Example with US locale: "1.234.567,89" gives sep1 "," at index 9 and sep2 ".";
         ' replacing "." with "," gives "1,234,567,89", then index 9 becomes ".", giving
         ' "1,234,567.89". A lone separator is always taken as decimal, so "1,500" becomes
         ' "1.500".
         If ((sep2 <> kNullCharacter) And (sep2 <> s_LocaleThousandsSeparator)) Then
            sb = New StringBuilder(inStr.Replace(sep2, s_LocaleThousandsSeparator))
         Else
            sb = New StringBuilder(inStr)
         End If
         If ((sep1 <> kNullCharacter) And (sep1 <> s_LocaleDecimalSeparator)) Then
            If (sep1Pos < 0) Then
               ' Logical error - this is should never happen.
               Return False
            Else
               ' Replace swaps single characters, so the string length is unchanged and sep1Pos
               ' still points at the decimal separator.
               sb.Chars(sep1Pos) = s_LocaleDecimalSeparator
            End If
         End If
         outStr = sb.ToString()
         Return True
      End If
Trap: Return False
   End Function

   Public Function str2sng(ByVal str As String) As Single
      Dim sngResult As Single
      Dim s As String = ""
      Dim b As Boolean = False
      ' Tries the separator-normalized text first and falls back to the raw text; if both fail,
      ' the result is 0.
      If (ScanForDecimalAndThousandsSeparators(str, s)) Then
         b = String2Single(s, sngResult)
      End If
      If (b = False) Then String2Single(str, sngResult)
      Return sngResult
   End Function


   Public Function str2dbl(ByVal str As String) As Double
      Dim dblResult As Double
      Dim s As String = ""
      Dim b As Boolean = False
      ' Same two-step attempt as str2sng; returns 0 when neither text converts.
      If (ScanForDecimalAndThousandsSeparators(str, s)) Then
         b = String2Double(s, dblResult)
      End If
      If (b = False) Then String2Double(str, dblResult)
      Return dblResult
   End Function


   Public Function ab2str(ByVal abytes() As Byte) As String
      ' Reads the bytes as ASCII and cuts at the first null, as for a C-style fixed buffer.
      Dim s As String = Encoding.ASCII.GetString(abytes)
      If Not String.IsNullOrEmpty(s) Then
         Dim iNull As Integer = s.IndexOf(kNullCharacter)
         If iNull >= 0 Then s = s.Substring(0, iNull)
      End If
      Return s
   End Function

   Public Function ReplaceIllegalFilenameChars(ByVal sFileName As String, Optional ByVal cToChar As Char = "-"c) As String
      Const illegalFilenameChars As String = "/\*?:<>|"""

      ' The replacement must itself be legal, or the output would still be an invalid name.
      If (illegalFilenameChars.IndexOf(cToChar) >= 0) Then
         Throw New System.ArgumentException("Character is illegal in file names.", "cToChar")
      End If

      Dim sb As New StringBuilder(sFileName)
      Dim i As Integer

      For i = 0 To sb.Length - 1
         If (illegalFilenameChars.IndexOf(sb(i)) >= 0) Then
            sb(i) = cToChar
         End If
      Next

      Return sb.ToString()
   End Function


   Public Function TriStateResult2Color(ByVal qualResult As ClarityLibrary.TriStateResult) As System.Drawing.Color
      Select Case qualResult
         Case TriStateResult.Pass
            Return Drawing.Color.Lime
         Case TriStateResult.Fail
            Return Drawing.Color.Red
         Case TriStateResult.Marginal
            Return Drawing.Color.Gold
         Case TriStateResult.NoResult
            ' Any value not listed returns the default Color because no Return is reached.
            Return Drawing.Color.Transparent
      End Select
   End Function

   Public Function TriStateResult2Name(ByVal qualResult As ClarityLibrary.TriStateResult) As String
      Select Case qualResult
         Case TriStateResult.Pass
            Return "PASS"
         Case TriStateResult.Fail
            Return "FAIL"
         Case TriStateResult.Marginal
            Return "MARGINAL"
         Case TriStateResult.NoResult
            Return ""
         Case Else
            Return ""
      End Select
   End Function

   Public Function EnsureFormInWorkingArea(ByVal f As System.Windows.Forms.Form, Optional ByVal nearCtl As System.Windows.Forms.Control = Nothing) As Boolean
      On Error GoTo Trap

      Dim rc As Rectangle
      Dim ptFormOffset As Point
      If (nearCtl Is Nothing) Then
         rc = SystemInformation.WorkingArea
         ptFormOffset = rc.Location
      Else
         ' Uses the working area of the screen holding the control; a top-level control's Location
         ' is already in screen coordinates, while a child's is converted through its parent.
         rc = Screen.GetWorkingArea(nearCtl)
         If (nearCtl.Parent Is Nothing) Then
            ptFormOffset = nearCtl.Location
         Else
            ptFormOffset = nearCtl.Parent.PointToScreen(nearCtl.Location)
         End If
      End If

      ' Shrinking by the caption height treats a form whose corner is too close to the right or
      ' bottom edge as off screen.
      Dim iBorderWidth As Integer = SystemInformation.CaptionHeight
      rc.Width -= iBorderWidth
      rc.Height -= iBorderWidth

      ' Only moves the form when its top-left corner is outside; the new position is the anchor
      ' point shifted by the caption height, and True means it was moved.
      If (rc.Contains(f.Location) = False) Then
         ptFormOffset.Offset(iBorderWidth, iBorderWidth)
         f.Location = ptFormOffset
         Return True
      End If
Trap: Return False
   End Function

   Public Sub SaveAppSetting(ByVal sKey As String, ByVal sValue As String)
      On Error GoTo Trap
      ' VB's SaveSetting writes under the current user's "VB and VBA Program Settings" registry
      ' key, keyed by product name; errors are ignored.
      SaveSetting(My.Application.Info.ProductName, "Settings", sKey, sValue)
Trap:
   End Sub

   Public Function GetAppSetting(ByVal sKey As String, Optional ByVal sDefaultValue As String = "") As String
      On Error GoTo Trap
      Return GetSetting(My.Application.Info.ProductName, "Settings", sKey, sDefaultValue)
' Errors also return the default, so a missing key and a failed read look the same.
Trap: Return sDefaultValue
   End Function

End Module
