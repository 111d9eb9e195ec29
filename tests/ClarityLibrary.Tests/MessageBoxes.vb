Imports System.Windows.Forms

''' <summary>
''' Closes the modal message boxes the code under test shows on this thread, from a timer that
''' their own message loop runs; Closed lists their titles.
''' </summary>
Friend Class MessageBoxes
    Implements IDisposable
    Public ReadOnly Closed As New List(Of String)
    Private ReadOnly m_timer As New Timer With {.Interval = 200}

    Public Sub New()
        AddHandler m_timer.Tick, Sub()
                                     For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                         If f.Modal Then
                                             Closed.Add(f.Text)
                                             f.Close()
                                         End If
                                     Next
                                 End Sub
        m_timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Dispose()
    End Sub
End Class
