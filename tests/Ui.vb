<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives MainWindow through its own controls, as a user would.
''' </summary>
Friend Module Ui
    Friend Function Open() As MainWindow
        ' Application.Run installs this context; the Async handlers resume on it.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim window As New MainWindow()
        window.Show()
        Application.DoEvents()
        Return window
    End Function

    Friend Function All(root As Control) As IEnumerable(Of Control)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(All(c)))
    End Function

    ''' <summary>
    ''' Every text in the window, one per line: what a user can read.
    ''' </summary>
    Friend Function Screen(root As Control) As String
        Return String.Join(vbLf, All(root).Select(Function(c) c.Text))
    End Function

    Friend Function Find(root As Control, text As String) As Control
        Return All(root).First(Function(c) c.Text = text)
    End Function

    ''' <summary>
    ''' The control placed right after a label, as "Elementi:" is followed by its box.
    ''' </summary>
    Friend Function Beside(Of T As Control)(root As Control, label As String) As T
        Dim caption = Find(root, label)
        Return CType(caption.Parent.Controls(caption.Parent.Controls.IndexOf(caption) + 1), T)
    End Function

    Friend Sub Click(root As Control, text As String)
        CType(Find(root, text), Button).PerformClick()
    End Sub

    Friend Function Chart(window As MainWindow) As GraphPanel
        Return All(window).OfType(Of GraphPanel)().Single()
    End Function

    Friend Function Results(window As MainWindow) As DataGridView
        Return All(window).OfType(Of DataGridView)().Single()
    End Function

    Friend Sub WaitFor(condition As Func(Of Boolean), seconds As Integer)
        Dim watch = Stopwatch.StartNew()
        Do Until condition()
            Assert.True(watch.Elapsed.TotalSeconds < seconds, "Nothing happened in " & seconds & " s.")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Friend ReadOnly CloseIt As Action(Of Form) = Sub(form) form.Close()

    ''' <summary>
    ''' Answers the modal windows that the next click opens, one action each, in order, and gives
    ''' back their titles. A timer started before the click finds each one in OpenForms.
    ''' </summary>
    Friend Function Answer(ParamArray answers As Action(Of Form)()) As List(Of String)
        Dim pending As New Queue(Of Action(Of Form))(answers)
        Dim titles As New List(Of String)()
        Dim seen As New List(Of Form)()
        Dim timer As New Timer() With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso Not seen.Contains(f))
                                   If form Is Nothing Then Return
                                   seen.Add(form) : titles.Add(form.Text)
                                   If pending.Count = 1 Then timer.Stop()
                                   pending.Dequeue()(form)
                               End Sub
        timer.Start()
        Return titles
    End Function

    ''' <summary>
    ''' Clicks a button and answers the modal windows that it opens; gives back their titles.
    ''' </summary>
    Friend Function Press(root As Control, button As String, ParamArray answers As Action(Of Form)()) As List(Of String)
        Dim titles = Answer(answers)
        Click(root, button)
        Return titles
    End Function

    ''' <summary>
    ''' Types into the dialog's text box, or its file name box, and presses its button.
    ''' </summary>
    Friend Function Fill(text As String, button As String) As Action(Of Form)
        Return Sub(form)
                   All(form).First(Function(c) TypeOf c Is TextBox OrElse TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown).Text = text
                   Click(form, button)
               End Sub
    End Function
End Module
