' Example: a wall grid and a graph on a form, and the proceed and status dialogs opened from it.
Module Program
    Private wall As New VideoWallControl
    Private graph As New SimpleGraph

    Sub Main()
        Application.EnableVisualStyles()
        Dim form As New Form With {.Text = "UserControlLibrary example", .ClientSize = New Size(820, 420)}
        wall.SetBounds(10, 10, 400, 300)
        graph.SetBounds(420, 10, 390, 300)
        Dim btnProceed As New Button With {.Text = "Proceed to cube...", .Bounds = New Rectangle(10, 330, 180, 30)}
        Dim btnStatus As New Button With {.Text = "Status...", .Bounds = New Rectangle(200, 330, 120, 30)}
        Dim lblLast As New Label With {.Bounds = New Rectangle(10, 370, 800, 30)}
        form.Controls.AddRange(New Control() {wall, graph, btnProceed, btnStatus, lblLast})

        ' The grid is filled when the form loads: 4 columns by 3 rows, with the ID built from the
        ' row letter Chr(65 + r) and column number c + 1, so r = 1, c = 2 gives "B3".
        AddHandler form.Load, Sub()
                                  wall.SetCxR(4, 3)
                                  For r As Integer = 0 To 2
                                      For c As Integer = 0 To 3
                                          wall.SetID(c, r, Chr(65 + r) & (c + 1), False)
                                      Next
                                  Next
                                  wall.TargetAR = 1.33
                              End Sub
        ' Each click flips the unit's selection, and the label shows the running selected count.
        AddHandler wall.UnitMouseClick, Sub(unit, e)
                                            unit.Selected = Not unit.Selected
                                            lblLast.Text = "Clicked " & unit.ID & ", selected: " & wall.SelectedCount
                                        End Sub

        ' Both arrays hold 41 points, for x = 0 to 40. The first series stays between 10 and 90
        ' around 50. The second grows as i * i / 20, from 0 at i = 0 to 80 at i = 40.
        Dim sine(40) As PointF, square(40) As PointF
        For i As Integer = 0 To 40
            sine(i) = New PointF(i, CSng(50 + 40 * Math.Sin(i / 6.0)))
            square(i) = New PointF(i, CSng(i * i / 20.0))
        Next
        ' The value AddSeries returns is used as the key for that series' line colour.
        graph.SeriesLineColor(graph.AddSeries(sine)) = Color.Blue
        graph.SeriesLineColor(graph.AddSeries(square)) = Color.Red
        graph.ShowPlotLogY = True

        AddHandler btnProceed.Click, Sub()
                                         ' NextSelected(Nothing) gives the first selected unit.
                                         ' With none selected, the unit at (0, 0) is used, which
                                         ' is "A1" after Load.
                                         Dim unit As VideoUnitControl = wall.NextSelected(Nothing)
                                         Dim id As String = If(unit Is Nothing, wall.UnitAt(0, 0).ID, unit.ID)
                                         lblLast.Text = "Proceed to " & id & ": " & New MeasureProceedForm().ProceedToCube(id, form).ToString()
                                     End Sub
        AddHandler btnStatus.Click, Sub()
                                        Dim status As New frmStatusCancel
                                        status.Go(form, "Working", "Step 1 of 50")
                                        For i As Integer = 2 To 50
                                            Threading.Thread.Sleep(100)
                                            If status.Canceled("Step " & i & " of 50") Then Exit For
                                        Next
                                        lblLast.Text = If(status.Canceled(""), "Status: canceled", "Status: done")
                                        status.Close()
                                    End Sub
        Application.Run(form)
    End Sub
End Module
