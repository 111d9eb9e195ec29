''' <summary>
''' Parses one bracketed item of the form Word[node,slot,index,data] from a text stream, returning
''' its word, its three-part route and its data. Through sRemainder, it also returns the text after
''' the closing bracket so that successive items can be parsed in turn. Malformed input returns
''' Nothing and leaves the remainder as the whole input.
''' </summary>
Public Class ZenrazoProtocol

   Public Class Item
      Public Word As String               ' a Command item expects to get back a response which is its Word followed by a colon.
      ''' <summary>
      ''' Three elements, indexes 0 to 2.
      ''' </summary>
      Public Route() As Integer = New Integer(2) {}    ' format:  Node, Sub-Assembly slot in node, Item number on Sub-Assy
      Public Data As String
   End Class


   Public Shared Function ParseItem(ByVal sInput As String, ByRef sRemainder As String) As Item
      On Error GoTo Trap
      Dim parsed As New Item
      sRemainder = sInput             ' in case of failure, set up the remainder to be the entire input string

      Dim i As Integer = sInput.IndexOf("[")
      If i >= 0 Then
         Dim j As Integer = sInput.IndexOf("]", (i + 1))
         If j >= 0 Then
            Dim l As Integer = j - i - 1
            Dim sWord As String = sInput.Substring(0, i)
            Dim sItem As String = sInput.Substring((i + 1), l)
            parsed.Word = sWord.Trim()
            ' Five characters is the shortest possible route text, such as "1,2,3".
            If sItem.Length >= 5 Then
               Dim k As Integer = sItem.IndexOf(",")
               Dim m As Integer = sItem.IndexOf(",", (k + 1))
               ' k > 0 requires a non-empty node field, and two commas are mandatory.
               If (k > 0) And (m > k) Then
                  Dim n As Integer = sItem.IndexOf(",", (m + 1))
                  Dim sNode As String
                  Dim sSlot As String
                  Dim sIndex As String
                  ' Only the first three commas split the route, so the data may itself contain
                  ' commas. Example: "SET [1,2,3,ON]rest" gives Word "SET", Route 1,2,3, Data "ON"
                  ' and remainder "rest".
                  If (n > 0) Then
                     parsed.Data = sItem.Substring((n + 1))
                     sIndex = sItem.Substring((m + 1), (n - m - 1))
                  Else
                     parsed.Data = ""
                     sIndex = sItem.Substring((m + 1))
                  End If
                  sNode = sItem.Substring(0, k)
                  sSlot = sItem.Substring((k + 1), (m - k - 1))
                  ' Non-numeric route text makes CInt throw; the Trap reports it and returns
                  ' Nothing, with sRemainder still holding the full input.
                  parsed.Route(0) = CInt(sNode)
                  parsed.Route(1) = CInt(sSlot)
                  parsed.Route(2) = CInt(sIndex)
                  If sInput.Length > j + 1 Then
                     sRemainder = sInput.Substring(j + 1).Trim
                  Else
                     sRemainder = ""
                  End If
                  Return parsed
               End If
            End If
         End If
      End If
      ' Reached when a bracket is missing or the route has fewer than two commas.
      Return Nothing
Trap: ErrorReport.ReportErr(Err.Number, "ZenrazoProtocol.ParseItem", Err.Description)
      Return Nothing
   End Function


End Class   ' ZenrazoProtocol
