''' <summary>
''' Tests the cube-proceed dialog, the cancellable status form and the ReportError hook. A modal
''' dialog blocks the test thread, so Later schedules each action on a timer whose ticks fire inside
''' the dialog's own message loop. Press calls the form's protected OnKeyDown through reflection, so
''' the form's key handling runs without a real key message. Proceed combines the two and returns
''' whatever the dialog answered.
''' </summary>
Public Class DialogTests
    ' Runs act from a timer once the modal loop is running.
    Private Shared Sub Later(ByVal act As Action)
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               ' The timer stops before acting, so the action runs only once.
                               t.Stop()
                               act()
                           End Sub
        t.Start()
    End Sub

    Private Shared Function Proceed(ByVal act As Action(Of MeasureProceedForm)) As DialogResult
        Dim f As New MeasureProceedForm
        Later(Sub() act(f))
        ' ProceedToCube blocks until the scheduled action closes the dialog, then returns its
        ' result.
        Return f.ProceedToCube("B7")
    End Function

    Private Shared Sub Press(ByVal f As Form, ByVal key As Keys)
        ' OnKeyDown is Protected, so it can only be reached through reflection with the NonPublic
        ' and Instance flags.
        Dim m = GetType(Form).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        m.Invoke(f, {New KeyEventArgs(key)})
    End Sub

    <Fact>
    Public Sub ProceedFormAnswers()
        Dim shown As String = Nothing
        Assert.Equal(DialogResult.OK, Proceed(Sub(f)
                                                  shown = f.Controls.Find("lblCubeID", True).Single().Text
                                                  CType(f.Controls.Find("btnProceed", True).Single(), Button).PerformClick()
                                              End Sub))
        Assert.Equal("B7", shown)
        Assert.Equal(DialogResult.OK, Proceed(Sub(f) Press(f, Keys.PageDown)))
        Assert.Equal(DialogResult.Cancel, Proceed(Sub(f) CType(f.Controls.Find("btnCancel", True).Single(), Button).PerformClick()))
        Assert.Equal(DialogResult.Cancel, Proceed(Sub(f) Press(f, Keys.Escape)))
        ' Escape, F5 and a plain Close all count as Cancel. Only the proceed button and PageDown
        ' give OK.
        Assert.Equal(DialogResult.Cancel, Proceed(Sub(f) Press(f, Keys.F5)))
        Assert.Equal(DialogResult.Cancel, Proceed(Sub(f) f.Close()))
        Dim owner As New Form
        owner.Show()
        Dim g As New MeasureProceedForm
        Later(Sub() Press(g, Keys.Next))
        ' Keys.Next has the same value as Keys.PageDown, so the overload with an owner form also
        ' answers OK.
        Assert.Equal(DialogResult.OK, g.ProceedToCube("A1", owner))
    End Sub

    <Fact>
    Public Sub StatusFormCancels()
        Dim parent As New Form With {.Bounds = New Rectangle(100, 100, 300, 200)}
        parent.Show()
        Dim status As New frmStatusCancel
        status.Go(parent, "Working", "step 1")
        Assert.Equal("Working", status.Text)
        Assert.Contains("step 1", status.Controls.Find("lblStatus", True).Single().Text)
        ' Only the position is checked: the status form must open inside the working area of the
        ' parent's screen.
        Assert.True(Screen.GetWorkingArea(parent).Contains(status.DesktopLocation))
        ' Canceled updates the status label and returns False. After Cancel is pressed, it returns
        ' True and no longer shows the new text.
        Assert.False(status.Canceled("step 2"))
        Assert.Contains("step 2", status.Controls.Find("lblStatus", True).Single().Text)
        CType(status.Controls.Find("Cancel_Button", True).Single(), Button).PerformClick()
        Assert.True(status.Canceled("step 3"))
        Assert.DoesNotContain("step 3", status.Controls.Find("lblStatus", True).Single().Text)
        status.Close()
    End Sub

    <Fact>
    Public Sub ReportErrGoesToTheReporter()
        Dim got As String = Nothing
        ' The reporter receives the number, source and description.
        ReportError.SetErrorReporter(Sub(n, src, desc) got = n & src & desc)
        ReportError.ReportErr(5, "here", "bad")
        Assert.Equal("5herebad", got)
        ' Setting Nothing brings back the message box titled "ReportErr". The timer closes it, and
        ' got keeps the value from the earlier call.
        ReportError.SetErrorReporter(Nothing)
        Dim closed As Boolean
        ' The message box is back: close it from a timer.
        Later(Sub()
                  For Each f As Form In Application.OpenForms
                      If f.Text = "ReportErr" Then f.Close() : closed = True : Exit For
                  Next
              End Sub)
        ReportError.ReportErr(6, "there", "worse")
        Assert.True(closed)
        Assert.Equal("5herebad", got)
    End Sub
End Class
