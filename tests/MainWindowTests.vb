''' <summary>
''' Drives MainWindow end to end through the Ui helpers. Each test opens a new window, sets controls
''' found by their label, clicks buttons by caption, and reads back the chart's frame or the text on
''' screen. Dialogs are answered by queued actions, and the returned title list records which
''' windows a click opened, in order. Measuring runs are awaited by polling the buttons. Expected
''' frames and input workbooks come from SortEngine and ExcelNumericDataTests.WriteXlsx.
''' </summary>
Public Class MainWindowTests
    ''' <summary>
    ''' The start button shows this caption while playback runs.
    ''' </summary>
    Private Const Pause As String = "⏸ Pausa"

    Private Shared Sub Measure(window As MainWindow, button As String)
        Click(window, button)
        ' The run counts as finished when both measure buttons are enabled again, and WaitFor
        ' fails the test after 60 s.
        WaitFor(Function() Find(window, "Ordina e misura").Enabled AndAlso Find(window, "Confronta 6 algoritmi").Enabled, 60)
    End Sub

    <Fact>
    Public Sub StartShowsTwentyBarsAndASplashThatCloses()
        Using window = Open()
            Assert.Equal(20, Chart(window).Frame.Values.Length)
            Assert.Contains("Sequenza iniziale", Screen(window))
            ' Only a splash owned by this window counts. It must be open right after Open and gone
            ' within 5 s.
            Dim splash = Function() Application.OpenForms.OfType(Of SplashWindow)().Any(Function(s) s.Owner Is window)
            Assert.True(splash())
            WaitFor(Function() Not splash(), 5)
        End Using
    End Sub

    <Fact>
    Public Sub NewDataFollowsCountAndKind()
        Using window = Open()
            Beside(Of NumericUpDown)(window, "Elementi:").Value = 40
            Beside(Of ComboBox)(window, "Dati:").SelectedIndex = 1
            Dim values = Chart(window).Frame.Values
            ' Kind index 1 gives values in descending order, each between 5 and 100.
            Assert.Equal(values.OrderByDescending(Function(v) v), values)
            Assert.Equal(40, values.Length)
            Assert.All(values, Sub(v) Assert.InRange(v, 5, 100))
            Beside(Of ComboBox)(window, "Dati:").SelectedIndex = 2
            Dim before = Chart(window).Frame
            Click(window, "Nuovi dati")
            Assert.NotSame(before, Chart(window).Frame)
            values = Chart(window).Frame.Values
            Dim sorted = values.OrderBy(Function(v) v).ToArray()
            ' 40 \ 8 = 5 swaps move at most 10 values.
            Assert.InRange(Enumerable.Range(0, 40).Count(Function(i) values(i) <> sorted(i)), 0, 10)
        End Using
    End Sub

    <Fact>
    Public Sub AnimationStepsPlaysPausesAndRestarts()
        Using window = Open()
            Beside(Of NumericUpDown)(window, "Elementi:").Value = 6
            Beside(Of ComboBox)(window, "Algoritmo:").SelectedIndex = 3
            ' The expected frames come from the same six values the chart shows. Frame 1 is what
            ' one step must display, and Count - 1 is the step total in the status.
            Dim frames = SortEngine.Build(Chart(window).Frame.Values, "Merge Sort")
            Click(window, "Un passo")
            Assert.Equal(frames(1).Values, Chart(window).Frame.Values)
            Assert.Contains("Confronto durante la fusione", Screen(window))
            Assert.Contains("Passaggio 1/" & (frames.Count - 1) & "     Confronti: 1     Scritture: 0", Screen(window))
            Beside(Of TrackBar)(window, "Velocità:").Value = 10
            Click(window, "▶ Avvia")
            WaitFor(Function() Screen(window).Contains("Passaggio 3/"), 5)
            Click(window, Pause)
            Dim paused = Chart(window).Frame
            ' Sleeping and then pumping messages lets any pending tick run. The frame must stay
            ' the same object while paused.
            Threading.Thread.Sleep(300) : Application.DoEvents()
            Assert.Same(paused, Chart(window).Frame)
            Click(window, "▶ Avvia")
            ' Completion needs both the chart's Completed flag and the start caption to be back.
            WaitFor(Function() Chart(window).Completed AndAlso Screen(window).Contains("▶ Avvia"), 10)
            Assert.Equal(frames.Last().Values, Chart(window).Frame.Values)
            Assert.Contains("Ordinamento completato", Screen(window))
            Click(window, "Ricomincia")
            Assert.Contains("Passaggio 0/", Screen(window))
            Assert.Equal(frames(0).Values, Chart(window).Frame.Values)
        End Using
    End Sub

    <Fact>
    Public Sub GroupedBarsShowTheComparedPair()
        ' 200 values over 100 px make 1 px bars of two values each; 1 and 3 start no group.
        Using panel As New GraphPanel() With {.Size = New Drawing.Size(144, 300), .Frame = New SortFrame(Enumerable.Range(0, 200).Reverse().ToArray(), 1, 3, 1, 0, "")}
            Dim image As New Drawing.Bitmap(144, 300)
            panel.DrawToBitmap(image, New Drawing.Rectangle(0, 0, 144, 300))
            ' Columns 23 and 24 must have the pair color and column 25 the plain bar color. A
            ' grouped bar is highlighted when it holds index 1 or 3, not only when it starts at
            ' one.
            Dim colors = {23, 24, 25}.Select(Function(x) image.GetPixel(x, 262).ToArgb())
            Assert.Equal({Drawing.Color.FromArgb(239, 185, 73).ToArgb(), Drawing.Color.FromArgb(239, 185, 73).ToArgb(), Drawing.Color.FromArgb(61, 133, 213).ToArgb()}, colors)
        End Using
    End Sub

    <Fact>
    Public Sub VectorEntryLoadsNumbersAndRefusesAWrongToken()
        Using window = Open()
            ' Spaces, semicolons and line breaks all separate numbers, and a dot marks decimals.
            ' The chart shows each value times 1000, so 1.5 becomes 1500.
            Dim titles = Press(window, "Inserisci vettore", Fill("3 1.5;2" & vbLf & "5", "Carica dati"), CloseIt)
            Assert.Equal({"Inserisci vettore", "Anteprima dati Excel"}, titles)
            Assert.Equal({3000, 1500, 2000, 5000}, Chart(window).Frame.Values)
            Assert.True(Chart(window).ValuesFromExcel)
            Assert.Contains("Vettore manuale (1 × 4)", Screen(window))
            ' A non-numeric token opens an error dialog instead of the preview and keeps the
            ' loaded values.
            titles = Press(window, "Inserisci vettore", Fill("3 x 1", "Carica dati"), CloseIt)
            Assert.Equal({"Inserisci vettore", "Dati non validi"}, titles)
            Assert.Equal({3000, 1500, 2000, 5000}, Chart(window).Frame.Values)
        End Using
    End Sub

    <Fact>
    Public Sub MatrixEntryNeedsRowsOfOneLength()
        Using window = Open()
            ' Cells are loaded row by row, so the 2 × 3 matrix gives 1000 to 6000 in order.
            Press(window, "Inserisci matrice", Fill("1 2 3" & vbLf & "4 5 6", "Carica dati"), CloseIt)
            Assert.Contains("Matrice manuale (2 × 3)", Screen(window))
            Assert.Equal({1000, 2000, 3000, 4000, 5000, 6000}, Chart(window).Frame.Values)
            ' A row of a different length is rejected, and the six values stay.
            Dim titles = Press(window, "Inserisci matrice", Fill("1 2" & vbLf & "3", "Carica dati"), CloseIt)
            Assert.Equal({"Inserisci matrice", "Dati non validi"}, titles)
            Assert.Equal(6, Chart(window).Frame.Values.Length)
        End Using
    End Sub

    <Fact>
    Public Sub ExcelImportLoadsTheFirstSheetAndNamesABadFile()
        Using window = Open()
            Dim path = ExcelNumericDataTests.WriteXlsx("<row r=""1""><c r=""A1""><v>4</v></c><c r=""B1"" t=""s""><v>1</v></c></row>")
            ' Fill types the path into the file dialog's name box and presses Open, and the
            ' preview opens next.
            Dim titles = Press(window, "Importa Excel .xlsx", Fill(path, "Open"), CloseIt)
            Assert.Equal({"Carica dati numerici da Excel", "Anteprima dati Excel"}, titles)
            Assert.Contains(IO.Path.GetFileName(path) & " (1 × 2)", Screen(window))
            ' A1 = 4 and the shared string "2.5" in B1 load as 4000 and 2500.
            Assert.Equal({4000, 2500}, Chart(window).Frame.Values)
            ' This file has the xlsx extension but holds plain text. It must open an error dialog
            ' and keep the previous values.
            Dim bad = IO.Path.ChangeExtension(IO.Path.GetTempFileName(), ".xlsx")
            File.WriteAllText(bad, "non è un file Excel")
            titles = Press(window, "Importa Excel .xlsx", Fill(bad, "Open"), CloseIt)
            Assert.Equal({"Carica dati numerici da Excel", "Importazione"}, titles)
            Assert.Equal({4000, 2500}, Chart(window).Frame.Values)
        End Using
    End Sub

    <Fact>
    Public Sub PreviewShowsAtMostOneHundredColumns()
        Using window = Open()
            ' Before any data is entered, the preview button opens just one window.
            Dim titles = Press(window, "Anteprima dati", CloseIt)
            Assert.Equal({"Anteprima"}, titles)
            Press(window, "Inserisci vettore", Fill(String.Join(" ", Enumerable.Range(1, 150)), "Carica dati"), CloseIt)
            Dim shown As Object() = Nothing
            titles = Press(window, "Anteprima dati", Sub(form)
                                                         Dim grid = All(form).OfType(Of DataGridView)().Single()
                                                         ' A row of 150 values is capped at 100 columns. Cell
                                                         ' 99 holds the 100th value as the unscaled text
                                                         ' "100".
                                                         shown = {grid.ColumnCount, grid.RowCount, grid.Rows(0).Cells(99).Value}
                                                         form.Close()
                                                     End Sub)
            Assert.Equal({"Anteprima dati Excel (anteprima max 500 righe x 100 colonne)"}, titles)
            Assert.Equal(New Object() {100, 1, "100"}, shown)
        End Using
    End Sub

    <Fact>
    Public Sub SortingChoiceTakesARowAColumnOrAll()
        Using window = Open()
            ' A value of 3000000 raises an unsupported-values notice before the preview, so two
            ' dialogs are answered.
            Dim titles = Press(window, "Inserisci vettore", Fill("1 3000000", "Carica dati"), CloseIt, CloseIt)
            Assert.Equal({"Inserisci vettore", "Valori non supportati", "Anteprima dati Excel"}, titles)
            ' Three rows of 67 hold 1 to 201. These 201 values turn on performance mode with a
            ' notice, and the last one reaches the chart as 201000.
            Dim rows = Enumerable.Range(0, 3).Select(Function(r) String.Join(" ", Enumerable.Range(r * 67 + 1, 67)))
            titles = Press(window, "Inserisci matrice", Fill(String.Join(vbLf, rows), "Carica dati"), CloseIt, CloseIt)
            Assert.Equal({"Inserisci matrice", "Modalità prestazioni", "Anteprima dati Excel"}, titles)
            Assert.True(CType(Find(window, "Modalità prestazioni (fino a 100.000)"), CheckBox).Checked)
            Assert.Equal(201000, Chart(window).Frame.Values.Last())
            Press(window, "Inserisci matrice", Fill("1 2 3" & vbLf & "4 5 6" & vbLf & "7 8 9.5", "Carica dati"), CloseIt)
            ' Ordering index 2 with number 2 takes column 2 from top to bottom: 2, 5, 8.
            Beside(Of ComboBox)(window, "Ordinamento:").SelectedIndex = 2
            Beside(Of NumericUpDown)(window, "N. riga/colonna:").Value = 2
            Assert.Equal({2000, 5000, 8000}, Chart(window).Frame.Values)
            ' Ordering index 1 with number 3 takes row 3: 7, 8, 9.5.
            Beside(Of ComboBox)(window, "Ordinamento:").SelectedIndex = 1
            Beside(Of NumericUpDown)(window, "N. riga/colonna:").Value = 3
            Assert.Equal({7000, 8000, 9500}, Chart(window).Frame.Values)
        End Using
    End Sub

    <Fact>
    Public Sub PerformanceModeStoresNoFramesAndAvviaExplains()
        Using window = Open()
            CType(Find(window, "Modalità prestazioni (fino a 100.000)"), CheckBox).Checked = True
            ' In performance mode, a step leaves the same frame object in place.
            Assert.Contains("Elementi: 20 | Nessun frame memorizzato", Screen(window))
            Dim ready = Chart(window).Frame
            Click(window, "Un passo")
            Assert.Same(ready, Chart(window).Frame)
            ' Start only opens an explanation, so the caption never switches to pause.
            Dim titles = Press(window, "▶ Avvia", CloseIt)
            Assert.Equal({"Modalità prestazioni"}, titles)
            Assert.DoesNotContain(Pause, Screen(window))
        End Using
    End Sub

    <Fact>
    Public Sub MeasureAddsOneRowAndDrawsTheSortedValues()
        Using window = Open()
            ' Index 4 is Quick Sort, and cell 5 must hold "SI".
            Beside(Of ComboBox)(window, "Algoritmo:").SelectedIndex = 4
            Measure(window, "Ordina e misura")
            Dim rows = Results(window).Rows
            Assert.Equal(1, rows.Count)
            Assert.Equal("Quick Sort", rows(0).Cells(0).Value)
            Assert.Equal("SI", rows(0).Cells(5).Value)
            Assert.True(Chart(window).Completed)
            Assert.Equal(Chart(window).Frame.Values.OrderBy(Function(v) v), Chart(window).Frame.Values)
            Assert.Contains("Test completato. Risultati nella scheda 'Risultati prestazioni'.", Screen(window))
        End Using
    End Sub

    <Fact>
    Public Sub CompareAddsOneRowPerAlgorithm()
        Using window = Open()
            Beside(Of NumericUpDown)(window, "Elementi:").Value = 500
            Measure(window, "Confronta 6 algoritmi")
            Dim rows = Results(window).Rows.Cast(Of DataGridViewRow)()
            Assert.Equal({"Bubble Sort", "Selection Sort", "Insertion Sort", "Merge Sort", "Quick Sort", "Heap Sort"}, rows.Select(Function(r) r.Cells(0).Value))
            Assert.All(rows, Sub(r) Assert.Equal("SI", r.Cells(5).Value))
        End Using
    End Sub

    <Fact>
    Public Sub CancelStopsARunningTest()
        Using window = Open()
            ' With 100000 elements the cancel lands during Bubble Sort, so no algorithm finishes
            ' and the grid stays empty.
            Beside(Of NumericUpDown)(window, "Elementi:").Value = 100000
            Click(window, "Confronta 6 algoritmi")
            WaitFor(Function() Screen(window).Contains("Elaborazione Bubble Sort"), 5)
            Threading.Thread.Sleep(500)
            Click(window, "Annulla test")
            WaitFor(Function() Find(window, "Confronta 6 algoritmi").Enabled, 20)
            Assert.Contains("Test annullato. I risultati già completati sono disponibili.", Screen(window))
            Assert.Equal(0, Results(window).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ExportWritesTheResultsAsCsv()
        Using window = Open()
            Dim titles = Press(window, "Esporta risultati CSV", CloseIt)
            Assert.Equal({"Esportazione"}, titles)
            Measure(window, "Ordina e misura")
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
            titles = Press(window, "Esporta risultati CSV", Fill(path, "Save"), CloseIt)
            Assert.Equal("CSV", titles.Last())
            ' The file begins with the UTF-8 byte order mark.
            Assert.Equal({&HEF, &HBB, &HBF}, File.ReadAllBytes(path).Take(3).Select(Function(b) CInt(b)))
            Dim lines = File.ReadAllLines(path)
            Assert.Equal("Algoritmo;Elementi;Tempo_ms;Confronti;Scritture;Ordinato", lines(0))
            ' Fields are separated by semicolons and the time has three decimals. With the default
            ' algorithm and 20 elements, the one data row is Bubble Sort.
            Assert.Matches("^Bubble Sort;20;\d+\.\d{3};\d+;\d+;SI$", lines(1))
            Assert.Equal(2, lines.Length)
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsInformation()
        Using window = Open()
            ' Click cannot find a menu item, so the answers are queued first and the item is
            ' clicked directly.
            Dim titles = Answer(CloseIt)
            Dim help = window.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "?")
            help.DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Informazioni su").PerformClick()
            Assert.Equal({"Informazioni su"}, titles)
        End Using
    End Sub
End Class
