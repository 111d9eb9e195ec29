Imports System.Threading

Public Class WorkThreadTests
    ''' <summary>
    ''' Runs five steps. Each step first waits on Gate and then checks for cancellation before it
    ''' reports or counts. A cancel seen before step 1 therefore leaves Steps at 0. AfterWork sets
    ''' AfterRan, which the tests wait on.
    ''' </summary>
    Private Class CountWork
        Inherits vbWork
        Public Steps As Integer
        Public AfterRan As New ManualResetEvent(False)
        Public ReadOnly Gate As New ManualResetEvent(True)

        Public Sub New()
            MyBase.New(Nothing)
        End Sub
        Public Overrides Sub DoWork(ByVal wt As vbWorkThread)
            vbWorkThread.StartRun(wt, 5)
            For i As Integer = 1 To 5
                Gate.WaitOne()
                If vbWorkThread.Cancelled(wt) Then Exit For
                vbWorkThread.Status(wt, "step " & i)
                Steps = i
            Next
        End Sub
        Public Overrides Sub AfterWork(ByVal wt As vbWorkThread)
            AfterRan.Set()
        End Sub
    End Class

    <Fact>
    Public Sub WorkRunsReportsAndFinishes()
        Dim work As New CountWork
        Dim wt As New vbWorkThread(work)
        Dim states As New List(Of vbWorkThread.State)
        ' Progress can arrive on another thread, so the list is locked both here and in the later
        ' check.
        AddHandler wt.ProgressChanged, Sub(s, e)
                                           SyncLock states
                                               states.Add(CType(e.UserState, vbWorkThread.State))
                                           End SyncLock
                                       End Sub
        wt.RunWorkerAsync()
        Assert.True(work.AfterRan.WaitOne(5000))
        Assert.Equal(5, work.Steps)
        SyncLock states
            ' The "step 1" state carries nDone 0 and the total of 5 given to StartRun.
            Assert.Contains(states, Function(st) st.msg = "step 1" AndAlso st.nDone = 0 AndAlso st.nTotal = 5)
        End SyncLock
    End Sub

    <Fact>
    Public Sub CancelStopsTheWork()
        Dim work As New CountWork
        ' Closing Gate blocks the worker before its first step, so CancelAsync is sure to land
        ' before any step runs. Gate is opened after the cancel.
        work.Gate.Reset()
        Dim wt As New vbWorkThread(work)
        Dim cancelled As Boolean
        AddHandler wt.RunWorkerCompleted, Sub(s, e) cancelled = e.Cancelled
        wt.RunWorkerAsync()
        wt.CancelAsync()
        work.Gate.Set()
        Assert.True(work.AfterRan.WaitOne(5000))
        ' AfterRan is set inside AfterWork, which can come before RunWorkerCompleted sets
        ' cancelled. The short wait lets that handler run.
        Thread.Sleep(100)
        Assert.Equal(0, work.Steps)
        Assert.True(cancelled)
        ' Both shared helpers accept Nothing. Status does not throw, and Cancelled returns False.
        vbWorkThread.Status(Nothing, "no thread")
        Assert.False(vbWorkThread.Cancelled(Nothing))
    End Sub
End Class
