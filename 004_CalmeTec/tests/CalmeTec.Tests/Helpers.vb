''' <summary>Temp folders, settings files and a way to answer the modal dialogs a job opens.</summary>
Module Helpers
    Function NewDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "calmetec-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Writes an ApplicationSettings.xml holding one section.</summary>
    Function Settings(ByVal dir As String, ByVal section As String, ByVal body As String) As String
        Dim f As String = Path.Combine(dir, "ApplicationSettings.xml")
        File.WriteAllText(f, "<ApplicationSettings><" & section & ">" & body & "</" & section & "></ApplicationSettings>")
        Return f
    End Function

    Function Find(Of T As Control)(ByVal owner As Control, ByVal name As String) As T
        Return CType(owner.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Answers the modal forms a job opens, as a user would: each step waits until the newest form
    ''' (not open when called) is its form, named or of that type, and then acts on it.
    ''' </summary>
    Sub Answer(ByVal ParamArray steps() As Tuple(Of String, Action(Of Form)))
        Arm(New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)()), steps, 0)
    End Sub

    Private Sub Arm(ByVal before As HashSet(Of Form), ByVal steps() As Tuple(Of String, Action(Of Form)), ByVal i As Integer)
        If i >= steps.Length Then Exit Sub
        Dim tmr As New Timer With {.Interval = 150}
        AddHandler tmr.Tick, Sub()
                                 Dim top As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) Not before.Contains(f) AndAlso f.Visible)
                                 If top Is Nothing OrElse (top.Name <> steps(i).Item1 And top.GetType().Name <> steps(i).Item1) Then Exit Sub
                                 tmr.Dispose()
                                 ' A timer does not fire inside its own Tick, and the step may open the next form.
                                 Arm(before, steps, i + 1)
                                 steps(i).Item2.Invoke(top)
                             End Sub
        tmr.Start()
    End Sub

    Function [On](ByVal name As String, ByVal act As Action(Of Form)) As Tuple(Of String, Action(Of Form))
        Return Tuple.Create(name, act)
    End Function

    ''' <summary>Closes a message box, keeping its caption.</summary>
    Function CloseBox(ByVal captions As List(Of String)) As Tuple(Of String, Action(Of Form))
        Return [On]("MessageBoxForm", Sub(f)
                                          captions.Add(f.Text)
                                          f.Close()
                                      End Sub)
    End Function
End Module
