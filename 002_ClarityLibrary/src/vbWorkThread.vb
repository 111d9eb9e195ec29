' Runs a vbWork object's DoWork on a BackgroundWorker thread and its AfterWork on completion. The
' shared helpers accept Nothing, so work code can also run without a thread. StartRun sets the
' counter and total that each Status call's State reads and advances.
Imports System.ComponentModel

Public Class vbWorkThread
	Inherits BackgroundWorker

	Public Class State
		Public ReadOnly msg As String
		Public ReadOnly nDone As Integer
		Public ReadOnly nTotal As Integer
		Public Sub New(ByVal s As String, ByVal m As Integer, ByVal n As Integer)
			msg = s
			nDone = m
			nTotal = n
		End Sub

		Public Sub New(ByVal wt As vbWorkThread, ByVal s As String)
			msg = s
			nDone = wt.nDone
			' The State takes the counter and then advances it, so after StartRun(wt, 3) the first
			' three messages carry 0, 1 and 2 of 3.
			wt.nDone += 1
			nTotal = wt.nTotal
		End Sub
	End Class
	Public Shared Sub StartRun(ByVal wt As vbWorkThread, ByVal n As Integer)
		If wt IsNot Nothing Then
			wt.nDone = 0
			wt.nTotal = n
		End If
	End Sub
	Public Shared Function Cancelled(ByVal wt As vbWorkThread) As Boolean
		If wt IsNot Nothing Then
			Return wt.CancellationPending
		End If
		Return False
	End Function
	Public Shared Sub Status(ByVal wt As vbWorkThread, ByVal msg As String)
		If wt IsNot Nothing Then
			wt.ReportProgress(0, New State(wt, msg))
		End If
	End Sub

	Private nDone, nTotal As Integer
	Private ReadOnly work As vbWork

	Public Sub New(ByVal w As vbWork)
		work = w
		WorkerReportsProgress = True
		WorkerSupportsCancellation = True
	End Sub
	Protected Overrides Sub OnDoWork(ByVal e As DoWorkEventArgs)
		work.DoWork(Me)
		' Copying CancellationPending after DoWork returns marks the completed run as cancelled.
		e.Cancel = CancellationPending
		MyBase.OnDoWork(e)
	End Sub
	Protected Overrides Sub OnRunWorkerCompleted(ByVal e As RunWorkerCompletedEventArgs)
		work.AfterWork(Me)
		MyBase.OnRunWorkerCompleted(e)
	End Sub

End Class
