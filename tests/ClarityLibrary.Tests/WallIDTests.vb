''' <summary>
''' Checks that a Clarity wall starts with no IDs, reads IDs separated by commas and line breaks,
''' ignores an invalid added ID, and lists IDs with any separator.
''' </summary>
Public Class WallIDTests
    Shared Sub New()
        ErrorReport.ShowMsgBox = False
    End Sub

    <Fact>
    Public Sub ClarityWallKeepsTheValidIDs()
        Dim w As New Wall
        Assert.Empty(w.IDs)
        w.SetDisplayTypeClarity()
        w.SetIDsFromText("01, 02" & vbCrLf & "03")
        Assert.Equal("01,02,03", w.IDList)
        Assert.True(w.ContainsID("02"))
        w.AddID("not an id")
        Assert.Equal(3, w.IDCount)
        w.AddID("04")
        Assert.Equal("01 02 03 04", w.IDList(" "))
    End Sub
End Class
