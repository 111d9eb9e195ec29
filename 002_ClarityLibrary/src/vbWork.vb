Imports System.Windows.Forms

''' <summary>
''' Base for work run by vbWorkThread. Both hooks do nothing by default, and UI is kept for
''' derived classes.
''' </summary>
Public MustInherit Class vbWork
	Protected UI As Control
	Public Sub New(ByVal ui_provider As Control)
		UI = ui_provider
	End Sub
	Public Overridable Sub DoWork(ByVal wt As vbWorkThread)
		' insert derived class code here
	End Sub
	Public Overridable Sub AfterWork(ByVal wt As vbWorkThread)
		' insert derived class code here
	End Sub
End Class
