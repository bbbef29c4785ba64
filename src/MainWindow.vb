' Builds a windowed sorting laboratory. Integer data comes from random generation, typed vectors
' or matrices, or an .xlsx workbook, and lands in the shared source array. ResetFrames turns
' source into one of two things: a precomputed list of SortFrame snapshots, stepped by Advance
' from the timer or the step button, or a single static frame when there are more than 200 values
' or performance mode is checked. RunBenchmarksAsync instead runs FastSortEngine on background
' tasks, one algorithm at a time, and fills the results grid and benchmarkResults, which
' ExportBenchmarks writes to CSV. While a benchmark runs, runningBenchmark blocks frame rebuilding
' and rebuildAfterBenchmark records that a rebuild is owed once it ends.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Public Class MainWindow
    Inherits Form

    Private ReadOnly chart As New GraphPanel()
    ''' <summary>
    ''' Last typed or imported matrix. It is Nothing after GenerateData, which is how
    ''' ApplyImportedData and ShowMatrix know there is nothing to slice or preview.
    ''' </summary>
    Private imported As ExcelNumericData
    Private ReadOnly importMode As New ComboBox()
    ''' <summary>
    ''' One-based row or column number used by ApplyImportedData in row or column mode;
    ''' ApplyImportedData also resets its Maximum to the matrix size.
    ''' </summary>
    Private ReadOnly matrixIndex As New NumericUpDown()
    Private ReadOnly preview As New DataGridView()
    Private ReadOnly importInfo As New Label()
    Private ReadOnly matrixView As New Form()
    Private ReadOnly algorithmBox As New ComboBox()
    Private ReadOnly countBox As New NumericUpDown()
    Private ReadOnly speedBox As New TrackBar()
    Private ReadOnly dataBox As New ComboBox()
    Private ReadOnly statusLabel As New Label()
    Private ReadOnly statsLabel As New Label()
    Private ReadOnly playButton As New Button()
    Private ReadOnly timer As New Timer()
    ''' <summary>
    ''' Precomputed animation steps for source. The list is empty in performance mode, which turns
    ''' DisplayFrame and Advance into no-ops.
    ''' </summary>
    Private frames As New List(Of SortFrame)()
    ''' <summary>
    ''' Index into frames of the step on screen; it is reset to 0 whenever frames are rebuilt.
    ''' </summary>
    Private current As Integer = 0
    ''' <summary>
    ''' Integers currently being sorted; imported decimals are stored here multiplied by 1000 (see
    ''' ApplyImportedData).
    ''' </summary>
    Private source() As Integer = Array.Empty(Of Integer)()
    Private ReadOnly rng As New Random()
    Private ReadOnly performanceMode As New CheckBox()
    Private ReadOnly benchmarkButton As New Button()
    Private ReadOnly compareButton As New Button()
    Private ReadOnly btnAnnullaTest As New Button()
    Private ReadOnly exportButton As New Button()
    Private ReadOnly benchmarkGrid As New DataGridView()
    Private ReadOnly benchmarkResults As New List(Of BenchmarkResult)()
    ''' <summary>
    ''' Exists only while RunBenchmarksAsync is running; the cancel button checks for Nothing
    ''' because it can be pressed when no test is active.
    ''' </summary>
    Private cancellation As System.Threading.CancellationTokenSource
    ''' <summary>
    ''' Re-entry guard for RunBenchmarksAsync, and a signal to ResetFrames not to overwrite the
    ''' benchmark chart.
    ''' </summary>
    Private runningBenchmark As Boolean = False
    ''' <summary>
    ''' Set when ResetFrames is requested during a benchmark, so the Finally block of
    ''' RunBenchmarksAsync can perform the deferred rebuild.
    ''' </summary>
    Private rebuildAfterBenchmark As Boolean = False
    Private isPlaying As Boolean = False
    Private splash As SplashWindow
    Private ReadOnly navy As Color = Color.FromArgb(15, 34, 57)
    Private ReadOnly gold As Color = Color.FromArgb(236, 190, 95)

    Public Sub New()
        Text = "Sorting Visualizer 2.0 – Ing. Marco Fiorentini"
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(850, 600)
        BackColor = navy
        ForeColor = Color.White
        Font = New Font("Segoe UI", 10)
        Dim menu As New MenuStrip() With {.BackColor = Color.FromArgb(24, 47, 75), .ForeColor = Color.White}
        Dim helpMenu As New ToolStripMenuItem("?")
        helpMenu.DropDownItems.Add("Informazioni su", Nothing, Sub(sender, args) ShowAbout())
        menu.Items.Add(helpMenu)
        Controls.Add(menu) : MainMenuStrip = menu
        ' Four rows: a fixed title, a fixed-height scrollable toolbar, the tab area taking all
        ' remaining height, and a fixed two-line status panel.
        Dim main As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(16), .BackColor = navy}
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 65))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 215))
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 95))
        Controls.Add(main) : main.BringToFront() : menu.BringToFront()
        Dim title As New Label() With {.Text = "SORTING VISUALIZER   |   Laboratorio degli ordinamenti", .Dock = DockStyle.Fill, .ForeColor = gold, .Font = New Font("Segoe UI", 19, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleCenter}
        main.Controls.Add(title, 0, 0)
        Dim toolbar As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        toolbar.AutoScroll = True : toolbar.WrapContents = True : toolbar.BackColor = Color.FromArgb(23, 48, 77) : toolbar.Padding = New Padding(10)
        main.Controls.Add(toolbar, 0, 1)
        toolbar.Controls.Add(MakeLabel("Algoritmo:"))
        algorithmBox.DropDownStyle = ComboBoxStyle.DropDownList
        algorithmBox.Width = 170
        ' These names are passed verbatim to SortEngine.Build and FastSortEngine.Run, and the same
        ' six strings are repeated in RunBenchmarksAsync, so renaming one entry here breaks the
        ' match.
        algorithmBox.Items.AddRange(New Object() {"Bubble Sort", "Selection Sort", "Insertion Sort", "Merge Sort", "Quick Sort", "Heap Sort"})
        algorithmBox.SelectedIndex = 0
        toolbar.Controls.Add(algorithmBox)
        toolbar.Controls.Add(MakeLabel("Elementi:"))
        ' The 100,000 ceiling matches the limit enforced again in ApplyImportedData,
        ' EnterNumericData and RunBenchmarksAsync.
        countBox.Minimum = 5
        countBox.Maximum = 100000
        countBox.Value = 20
        countBox.Width = 65
        toolbar.Controls.Add(countBox)
        toolbar.Controls.Add(MakeLabel("Dati:"))
        dataBox.DropDownStyle = ComboBoxStyle.DropDownList
        dataBox.Width = 125
        ' Index order matters: GenerateData treats index 1 as reversed data and index 2 as nearly
        ' sorted.
        dataBox.Items.AddRange(New Object() {"Casuali", "Inversi", "Quasi ordinati"})
        dataBox.SelectedIndex = 0
        toolbar.Controls.Add(dataBox)
        toolbar.Controls.Add(MakeLabel("Velocità:"))
        speedBox.Minimum = 1
        speedBox.Maximum = 10
        speedBox.Value = 5
        speedBox.Width = 130
        speedBox.TickStyle = TickStyle.None
        toolbar.Controls.Add(speedBox)
        Dim generateButton As Button = MakeButton("Nuovi dati", Sub() GenerateData())
        Dim restartButton As Button = MakeButton("Ricomincia", Sub() ResetFrames())
        playButton.Text = "▶ Avvia"
        StyleButton(playButton)
        AddHandler playButton.Click, Sub() TogglePlay()
        Dim stepButton As Button = MakeButton("Un passo", Sub() Advance())
        toolbar.Controls.Add(generateButton)
        toolbar.Controls.Add(restartButton)
        toolbar.Controls.Add(playButton)
        toolbar.Controls.Add(stepButton)
        toolbar.Controls.Add(MakeButton("Inserisci vettore", Sub() EnterNumericData(False)))
        toolbar.Controls.Add(MakeButton("Inserisci matrice", Sub() EnterNumericData(True)))
        toolbar.Controls.Add(MakeButton("Importa Excel .xlsx", Sub() ImportExcel()))
        toolbar.Controls.Add(MakeButton("Anteprima dati", Sub() ShowMatrix()))
        toolbar.Controls.Add(MakeLabel("Ordinamento:"))
        importMode.DropDownStyle = ComboBoxStyle.DropDownList : importMode.Width = 175
        ' Index order matters: ApplyImportedData reads 1 as a single row, 2 as a single column,
        ' and anything else as the whole matrix.
        importMode.Items.AddRange(New Object() {"Tutti i valori", "Una riga", "Una colonna"}) : importMode.SelectedIndex = 0
        toolbar.Controls.Add(importMode)
        toolbar.Controls.Add(MakeLabel("N. riga/colonna:"))
        matrixIndex.Minimum = 1 : matrixIndex.Maximum = 100000 : matrixIndex.Value = 1 : matrixIndex.Width = 65
        toolbar.Controls.Add(matrixIndex)
        importInfo.AutoSize = True : importInfo.ForeColor = gold : importInfo.Margin = New Padding(10, 11, 4, 0)
        toolbar.Controls.Add(importInfo)
        performanceMode.Text = "Modalità prestazioni (fino a 100.000)"
        performanceMode.ForeColor = gold : performanceMode.AutoSize = True
        performanceMode.Checked = False : performanceMode.Margin = New Padding(12, 11, 5, 0)
        toolbar.Controls.Add(performanceMode)
        benchmarkButton.Text = "Ordina e misura"
        StyleButton(benchmarkButton)
        compareButton.Text = "Confronta 6 algoritmi"
        StyleButton(compareButton)
        btnAnnullaTest.Text = "Annulla test"
        StyleButton(btnAnnullaTest)
        exportButton.Text = "Esporta risultati CSV"
        StyleButton(exportButton)
        toolbar.Controls.Add(benchmarkButton)
        toolbar.Controls.Add(compareButton)
        toolbar.Controls.Add(btnAnnullaTest)
        toolbar.Controls.Add(exportButton)
        ' Async Sub handlers hand control back to the UI at the first Await, so RunBenchmarksAsync
        ' relies on its own runningBenchmark flag and disabled buttons rather than on the click
        ' being blocked.
        AddHandler benchmarkButton.Click, Async Sub() Await Me.RunBenchmarksAsync(False)
        AddHandler compareButton.Click, Async Sub() Await Me.RunBenchmarksAsync(True)
        AddHandler btnAnnullaTest.Click, Sub()
                                             If cancellation IsNot Nothing Then cancellation.Cancel()
                                         End Sub
        AddHandler exportButton.Click, Sub() ExportBenchmarks()
        ' Toggling performance mode rebuilds the current data, switching between animated frames
        ' and the single static frame.
        AddHandler performanceMode.CheckedChanged, Sub() RefreshCurrentData()
        AddHandler importMode.SelectedIndexChanged, Sub() ApplyImportedData()
        AddHandler matrixIndex.ValueChanged, Sub() ApplyImportedData()
        AddHandler algorithmBox.SelectedIndexChanged, Sub() ResetFrames()
        ' Changing the element count or data pattern discards any imported matrix and generates
        ' fresh random data.
        AddHandler countBox.ValueChanged, Sub() GenerateData()
        AddHandler dataBox.SelectedIndexChanged, Sub() GenerateData()
        ' A higher speed gives a shorter interval: value 1 gives 1100 - 105 = 995 ms, the default
        ' 5 gives 575 ms (matching the initial interval below), and 10 gives 50 ms.
        AddHandler speedBox.ValueChanged, Sub() timer.Interval = Math.Max(20, 1100 - speedBox.Value * 105)
        timer.Interval = 575
        AddHandler timer.Tick, Sub() Advance()
        Dim tabs As New TabControl() With {.Dock = DockStyle.Fill}
        Dim graphTab As New TabPage("Grafico")
        graphTab.Controls.Add(chart)
        tabs.TabPages.Add(graphTab)
        Dim benchmarkTab As New TabPage("Risultati prestazioni")
        benchmarkGrid.Dock = DockStyle.Fill
        benchmarkGrid.ReadOnly = True
        benchmarkGrid.AllowUserToAddRows = False
        benchmarkGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        benchmarkGrid.Columns.Add("Algoritmo", "Algoritmo")
        benchmarkGrid.Columns.Add("Elementi", "Elementi")
        benchmarkGrid.Columns.Add("Tempo", "Tempo (ms)")
        benchmarkGrid.Columns.Add("Confronti", "Confronti")
        benchmarkGrid.Columns.Add("Scritture", "Scritture")
        benchmarkGrid.Columns.Add("Verifica", "Ordinato")
        benchmarkTab.Controls.Add(benchmarkGrid)
        tabs.TabPages.Add(benchmarkTab)
        main.Controls.Add(tabs, 0, 2)
        Dim status As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1, .BackColor = Color.FromArgb(23, 48, 77), .Padding = New Padding(12)}
        status.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        status.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        statusLabel.Dock = DockStyle.Fill : statusLabel.ForeColor = Color.White : statusLabel.TextAlign = ContentAlignment.MiddleCenter
        statsLabel.Dock = DockStyle.Fill : statsLabel.ForeColor = gold : statsLabel.TextAlign = ContentAlignment.MiddleCenter
        status.Controls.Add(statusLabel, 0, 0)
        status.Controls.Add(statsLabel, 0, 1)
        main.Controls.Add(status, 0, 3)
        ' Data is generated after all handlers are attached, so the window opens with a ready
        ' first frame.
        GenerateData()
        ' The splash appears only after the main window is shown, and a one-shot 2.5-second timer
        ' closes it. The timer stops and disposes itself on its first tick, and the IsDisposed
        ' check covers a splash already closed some other way.
        AddHandler Shown, Sub()
                              splash = New SplashWindow()
                              splash.Show(Me)
                              splash.Refresh()
                              Dim fade As New Timer() With {.Interval = 2500}
                              AddHandler fade.Tick, Sub(s, ev)
                                                        fade.Stop() : fade.Dispose()
                                                        If splash IsNot Nothing AndAlso Not splash.IsDisposed Then splash.Close()
                                                    End Sub
                              fade.Start()
                          End Sub
    End Sub

    Private Function MakeLabel(value As String) As Label
        Return New Label() With {.Text = value, .AutoSize = True, .ForeColor = Color.White, .Margin = New Padding(10, 11, 4, 0)}
    End Function
    Private Sub StyleButton(button As Button)
        button.AutoSize = True : button.Height = 38 : button.BackColor = Color.FromArgb(40, 88, 135) : button.ForeColor = Color.White
        button.FlatStyle = FlatStyle.Flat : button.FlatAppearance.BorderColor = gold : button.Margin = New Padding(6, 3, 6, 3)
    End Sub
    ''' <summary>
    ''' Wraps a parameterless action as a Click handler, so callers can pass short lambdas without
    ''' the sender and event arguments.
    ''' </summary>
    Private Function MakeButton(value As String, action As System.Action) As Button
        Dim result As New Button() With {.Text = value} : StyleButton(result)
        AddHandler result.Click, Sub(sender, args) action()
        Return result
    End Function

    ''' <summary>
    ''' Builds a fresh source of n random integers from 5 to 100 inclusive (Random.Next excludes its
    ''' upper bound), then reorders it according to the selected data pattern.
    ''' </summary>
    Private Sub GenerateData()
        If dataBox.SelectedItem Is Nothing Then Return
        ' Clearing imported and the Excel flag means ApplyImportedData, ShowMatrix and the chart
        ' no longer treat the data as imported.
        StopPlay() : imported = Nothing : chart.ValuesFromExcel = False : importInfo.Text = "Dati generati"
        Dim n = Convert.ToInt32(countBox.Value)
        source = Enumerable.Range(1, n).Select(Function(i) rng.Next(5, 101)).ToArray()
        If dataBox.SelectedIndex = 1 Then
            Array.Sort(source) : Array.Reverse(source)
        ElseIf dataBox.SelectedIndex = 2 Then
            Array.Sort(source)
            ' Nearly sorted data gets n \ 8 random swaps, with a minimum of one: 20 elements give
            ' 2 swaps and 5 elements give 1. A swap may pick the same index twice and leave the
            ' array unchanged.
            For i = 0 To Math.Max(1, n \ 8) - 1
                Dim a = rng.Next(n), b = rng.Next(n) : Dim t = source(a) : source(a) = source(b) : source(b) = t
            Next
        End If
        ResetFrames()
    End Sub

    ''' <summary>
    ''' Opens a modal editor and parses its text into a rectangular matrix of doubles. On success it
    ''' stores the matrix as imported data exactly as an Excel import would, then applies and
    ''' previews it.
    ''' </summary>
    Private Sub EnterNumericData(isMatrix As Boolean)
        Using form As New Form() With {.Text = If(isMatrix, "Inserisci matrice", "Inserisci vettore"), .Size = New Size(640, 450), .StartPosition = FormStartPosition.CenterParent, .BackColor = navy, .ForeColor = Color.White}
            Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 3, .ColumnCount = 1, .Padding = New Padding(15)}
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 55)) : layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) : layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 55))
            Dim info As New Label() With {.Dock = DockStyle.Fill, .ForeColor = Color.White, .Text = If(isMatrix, "Una riga per ogni riga della matrice; separa i numeri con spazi o punto e virgola. Usa la virgola per i decimali.", "Inserisci numeri separati da spazi, punto e virgola o righe. Usa la virgola per i decimali.")}
            Dim input As New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Both, .Font = New Font("Consolas", 12), .Text = If(isMatrix, "8 3 6" & Environment.NewLine & "1 9 4", "8 3 6 1 9 4")}
            Dim button As New Button() With {.Text = "Carica dati", .Dock = DockStyle.Right, .Width = 150, .DialogResult = System.Windows.Forms.DialogResult.OK}
            layout.Controls.Add(info, 0, 0) : layout.Controls.Add(input, 0, 1) : layout.Controls.Add(button, 0, 2) : form.Controls.Add(layout) : form.AcceptButton = button
            ' Cancelling the dialog returns inside the Using block, so the form is still disposed.
            If form.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then Return
            Try
                ' Carriage returns are stripped so that CRLF and LF line endings split the same
                ' way; blank lines are dropped.
                Dim lines = input.Text.Replace(vbCr, "").Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim rows As New List(Of Double())()
                For Each line In lines
                    ' Commas are not separators, so a token like 1,5 stays whole and can be read
                    ' as a decimal.
                    Dim tokens = line.Split(New Char() {" "c, ControlChars.Tab, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim values As New List(Of Double)()
                    For Each token In tokens
                        Dim number As Double
                        ' Each token is tried with the current culture first, then the invariant
                        ' one. Under an Italian culture, 1,5 parses as 1.5, while 1.5 fails there
                        ' and parses through the invariant fallback.
                        If Not Double.TryParse(token, NumberStyles.Float, CultureInfo.CurrentCulture, number) AndAlso Not Double.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Throw New FormatException("Valore non valido: " & token)
                        ' Infinity and NaN text can parse successfully, so they are rejected here
                        ' to keep only finite values in the matrix.
                        If Double.IsNaN(number) OrElse Double.IsInfinity(number) Then Throw New FormatException("Valore non finito")
                        values.Add(number)
                    Next
                    ' A line holding only separators yields no values and is skipped rather than
                    ' becoming an empty row.
                    If values.Count > 0 Then rows.Add(values.ToArray())
                Next
                If rows.Count = 0 Then Throw New FormatException("Inserisci almeno un numero.")
                ' In vector mode every row is concatenated into a single row, so line breaks act
                ' like spaces: "8 3" followed by "6" becomes one 1 × 3 row.
                If Not isMatrix Then
                    Dim all = rows.SelectMany(Function(r) r).ToArray()
                    rows.Clear()
                    rows.Add(all)
                End If
                Dim columns = rows(0).Length
                ' Every row must match the first row's length; a 3-value row followed by a 2-value
                ' row is rejected.
                If rows.Any(Function(r) r.Length <> columns) Then Throw New FormatException("Ogni riga della matrice deve avere lo stesso numero di colonne.")
                ' The cap on rows times columns mirrors the 100,000-element limit used elsewhere.
                If rows.Count * columns > 100000 Then Throw New FormatException("Troppi valori.")
                Dim matrix(rows.Count - 1, columns - 1) As Double
                For r As Integer = 0 To rows.Count - 1
                    For c As Integer = 0 To columns - 1 : matrix(r, c) = rows(r)(c) : Next
                Next
                imported = New ExcelNumericData() With {.Matrix = matrix, .RowCount = rows.Count, .ColumnCount = columns}
                importInfo.Text = (If(isMatrix, "Matrice manuale", "Vettore manuale")) & " (" & rows.Count & " × " & columns & ")"
                ' Resetting the mode and index raises change events only if their values actually
                ' change, so ApplyImportedData is called explicitly to guarantee the new matrix is
                ' applied.
                importMode.SelectedIndex = 0 : matrixIndex.Value = 1 : ApplyImportedData() : ShowMatrix()
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "Dati non validi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads an .xlsx file through ExcelNumericData.ReadXlsx and then follows the same path as
    ''' manual entry. imported is assigned only after the read succeeds, so a failed import shows a
    ''' warning and keeps the previous data.
    ''' </summary>
    Private Sub ImportExcel()
        Using dialog As New OpenFileDialog() With {.Title = "Carica dati numerici da Excel", .Filter = "Cartelle Excel (*.xlsx)|*.xlsx"}
            If dialog.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then Return
            Try
                Dim data = ExcelNumericData.ReadXlsx(dialog.FileName)
                imported = data : matrixIndex.Value = 1 : importMode.SelectedIndex = 0
                importInfo.Text = Path.GetFileName(dialog.FileName) & " (" & data.RowCount & " × " & data.ColumnCount & ")"
                ApplyImportedData() : ShowMatrix()
            Catch ex As Exception
                MessageBox.Show(Me, "Impossibile importare Excel: " & ex.Message, "Importazione", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Slices the imported matrix according to the mode and index, validates the count and range,
    ''' and converts the values into the integer source array.
    ''' </summary>
    Private Sub ApplyImportedData()
        If imported Is Nothing Then Return
        StopPlay()
        Dim values As New List(Of Double)()
        Select Case importMode.SelectedIndex
            Case 1
                ' The spinner's Maximum follows the current mode: in row mode it is capped at the
                ' row count, in column mode at the column count, and whole-matrix mode pins it to
                ' 1.
                matrixIndex.Maximum = Math.Max(1, imported.RowCount)
                ' The spinner is one-based while the matrix is zero-based, so row 1 reads
                ' Matrix(0, c).
                Dim r = Convert.ToInt32(matrixIndex.Value) - 1
                For c = 0 To imported.ColumnCount - 1 : values.Add(imported.Matrix(r, c)) : Next
            Case 2
                matrixIndex.Maximum = Math.Max(1, imported.ColumnCount)
                Dim c = Convert.ToInt32(matrixIndex.Value) - 1
                For r = 0 To imported.RowCount - 1 : values.Add(imported.Matrix(r, c)) : Next
            Case Else
                matrixIndex.Maximum = 1
                For r = 0 To imported.RowCount - 1 : For c = 0 To imported.ColumnCount - 1 : values.Add(imported.Matrix(r, c)) : Next : Next
        End Select
        If values.Count > 100000 Then MessageBox.Show(Me, "Massimo 100.000 elementi.", "Troppi elementi") : Return
        ' Above 200 values the animation is skipped, so performance mode is switched on
        ' automatically and the user is told why.
        If values.Count > 200 AndAlso Not performanceMode.Checked Then
            performanceMode.Checked = True
            MessageBox.Show(Me, "Sono stati caricati " & values.Count.ToString("N0") & " elementi. Attivata la modalità prestazioni, senza animazione di ogni confronto.", "Modalità prestazioni")
        End If
        ' Values must lie within ±2,000,000 because they are multiplied by 1000 next and must
        ' still fit an Integer: 2,000,000 × 1000 = 2,000,000,000, which is below Integer.MaxValue.
        If values.Any(Function(v) Math.Abs(v) > 2000000) Then MessageBox.Show(Me, "Valori fuori intervallo: sono ammessi numeri tra -2.000.000 e 2.000.000.", "Valori non supportati") : Return
        ' Three decimal places survive the conversion: 2.5 becomes 2500, 0.0005 rounds away from
        ' zero to 1, and digits beyond the third are lost.
        source = values.Select(Function(v) CInt(Math.Round(v * 1000, MidpointRounding.AwayFromZero))).ToArray()
        ' The flag is set for both Excel and manually typed data and is cleared only by
        ' GenerateData.
        chart.ValuesFromExcel = True
        If source.Length <> 0 Then ResetFrames()
    End Sub

    ''' <summary>
    ''' Shows the imported matrix read-only in a modal window, capped at 500 rows and 100 columns.
    ''' Row headers and column captions are one-based.
    ''' </summary>
    Private Sub ShowMatrix()
        If imported Is Nothing Then MessageBox.Show(Me, "Carica prima un file Excel.", "Anteprima") : Return
        Dim form As New Form() With {.Text = "Anteprima dati Excel", .StartPosition = FormStartPosition.CenterParent, .Size = New Size(850, 550), .BackColor = navy}
        Dim grid As New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersWidth = 65, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells, .BackgroundColor = Color.White}
        For c = 0 To Math.Min(imported.ColumnCount, 100) - 1 : grid.Columns.Add("c" & c.ToString(), "Col " & (c + 1).ToString()) : Next
        For r = 0 To Math.Min(imported.RowCount, 500) - 1
            Dim values(Math.Min(imported.ColumnCount, 100) - 1) As Object
            For c = 0 To Math.Min(imported.ColumnCount, 100) - 1 : values(c) = imported.Matrix(r, c).ToString("G", CultureInfo.CurrentCulture) : Next
            Dim index = grid.Rows.Add(values) : grid.Rows(index).HeaderCell.Value = (r + 1).ToString()
        Next
        form.Controls.Add(grid)
        If imported.RowCount > 500 OrElse imported.ColumnCount > 100 Then form.Text &= " (anteprima max 500 righe x 100 colonne)"
        ' The form is not wrapped in Using, so it is disposed explicitly once the modal dialog
        ' closes.
        form.ShowDialog(Me) : form.Dispose()
    End Sub

    ''' <summary>
    ''' Rebuilds what the chart shows from source. It produces either the full animation for the
    ''' selected algorithm or, for large data or performance mode, a single unsorted frame with no
    ''' stored steps.
    ''' </summary>
    Private Sub ResetFrames()
        ' During a benchmark the chart shows benchmark results, so rebuilding frames waits until
        ' the run ends.
        If runningBenchmark Then rebuildAfterBenchmark = True
        If source.Length = 0 OrElse algorithmBox.SelectedItem Is Nothing OrElse runningBenchmark Then Return
        StopPlay()
        ' Over 200 values the frame list is not built at all. frames is cleared so Advance and
        ' DisplayFrame do nothing until the data shrinks or performance mode is turned off.
        If source.Length > 200 OrElse performanceMode.Checked Then
            frames.Clear()
            chart.Frame = New SortFrame(source, -1, -1, 0, 0, "Dati pronti")
            chart.Completed = False
            chart.Invalidate()
            statusLabel.Text = "Modalità prestazioni: premi Ordina e misura o Confronta 6 algoritmi"
            statsLabel.Text = "Elementi: " & source.Length.ToString("N0") & " | Nessun frame memorizzato"
            Return
        End If
        ' All frames are computed up front; playback only moves current through this list.
        frames = SortEngine.Build(source, algorithmBox.SelectedItem.ToString())
        current = 0
        DisplayFrame()
    End Sub

    ''' <summary>
    ''' Completion is flagged only on the last frame. The counter shows current over the last index,
    ''' so 31 frames display as 0/30 through 30/30.
    ''' </summary>
    Private Sub DisplayFrame()
        If frames.Count = 0 Then Return
        Dim frame = frames(current)
        chart.Frame = frame
        chart.Completed = current = frames.Count - 1
        chart.Invalidate()
        statusLabel.Text = frame.Explanation
        statsLabel.Text = "Passaggio " & current.ToString() & "/" & (frames.Count - 1).ToString() & _
                          "     Confronti: " & frame.Comparisons.ToString() & _
                          "     Scritture: " & frame.Writes.ToString()
    End Sub

    ''' <summary>
    ''' Shared by the timer tick and the step button; reaching the last frame stops playback instead
    ''' of wrapping around.
    ''' </summary>
    Private Sub Advance()
        If frames.Count = 0 Then Return
        If current < frames.Count - 1 Then
            current += 1
            DisplayFrame()
        Else
            StopPlay()
        End If
    End Sub

    Private Sub TogglePlay()
        ' Playback is refused on the same condition ResetFrames uses to skip frame building, since
        ' there would be no frames to animate.
        If performanceMode.Checked OrElse source.Length > 200 Then
            MessageBox.Show(Me, "Per grandi vettori utilizza 'Ordina e misura'. Per l'animazione passo-passo disattiva la modalità prestazioni e usa al massimo 200 elementi.", "Modalità prestazioni")
            Return
        End If
        If isPlaying Then
            StopPlay()
        Else
            ' Pressing play at the end rebuilds the frames and starts from the beginning instead
            ' of doing nothing.
            If current >= frames.Count - 1 Then ResetFrames()
            isPlaying = True
            playButton.Text = "⏸ Pausa"
            timer.Start()
        End If
    End Sub
    ''' <summary>
    ''' Called before data and frame changes, so the timer does not tick over a frame list that is
    ''' being replaced.
    ''' </summary>
    Private Sub StopPlay()
        timer.Stop()
        isPlaying = False
        playButton.Text = "▶ Avvia"
    End Sub

    Private Sub RefreshCurrentData()
        If source.Length > 0 Then ResetFrames()
    End Sub

    ''' <summary>
    ''' Runs one algorithm, or all six one after another, on background tasks. Each result is
    ''' appended to the grid and the list, and its sorted output is shown on the chart.
    ''' </summary>
    Private Async Function RunBenchmarksAsync(allAlgorithms As Boolean) As Task
        ' A second click while a test is running, or with no data, does nothing.
        If runningBenchmark OrElse source.Length = 0 Then Return
        If source.Length > 100000 Then MessageBox.Show(Me, "Massimo 100.000 elementi.", "Limite") : Return
        StopPlay() : runningBenchmark = True : cancellation = New System.Threading.CancellationTokenSource()
        benchmarkButton.Enabled = False : compareButton.Enabled = False
        ' Each run replaces the previous results, so export covers only the latest test.
        benchmarkResults.Clear() : benchmarkGrid.Rows.Clear()
        ' All algorithms receive this one copy taken at the start, so later changes to source
        ' during the run do not reach them.
        Dim original = CType(source.Clone(), Integer())
        Dim names() As String = If(allAlgorithms, New String() {"Bubble Sort", "Selection Sort", "Insertion Sort", "Merge Sort", "Quick Sort", "Heap Sort"}, New String() {algorithmBox.SelectedItem.ToString()})
        Try
            For Each algorithmName As String In names
                ' Cancellation is checked between algorithms here, and the token is also passed
                ' into each run.
                cancellation.Token.ThrowIfCancellationRequested()
                statusLabel.Text = "Elaborazione " & algorithmName & " su " & source.Length.ToString("N0") & " elementi..."
                ' Yielding first lets the status text repaint before the heavy work starts.
                Await Task.Yield()
                ' The sort runs on a thread-pool task; after the Await, execution resumes on the
                ' UI thread, where the grid and labels are updated.
                Dim result = Await Task.Run(Function() FastSortEngine.Run(original, algorithmName, cancellation.Token))
                benchmarkResults.Add(result)
                benchmarkGrid.Rows.Add(result.Algorithm, result.Count.ToString("N0"), result.Milliseconds.ToString("N3"), result.Comparisons.ToString("N0"), result.Writes.ToString("N0"), If(result.Verified, "SI", "NO"))
                chart.Frame = New SortFrame(result.SortedValues, -1, -1, 0, 0, "Ordinamento completato")
                ' The chart shows its completed state only when the result was verified as sorted.
                chart.Completed = result.Verified
                chart.Invalidate()
                statsLabel.Text = algorithmName & " | " & result.Milliseconds.ToString("N3") & " ms | " & result.Comparisons.ToString("N0") & " confronti | " & result.Writes.ToString("N0") & " scritture"
            Next
            statusLabel.Text = "Test completato. Risultati nella scheda 'Risultati prestazioni'."
        Catch ex As OperationCanceledException
            statusLabel.Text = "Test annullato. I risultati già completati sono disponibili."
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Errore test", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Cleanup order matters: runningBenchmark must be False before the deferred
            ' ResetFrames, otherwise ResetFrames would just defer again.
            cancellation.Dispose() : cancellation = Nothing : runningBenchmark = False
            If rebuildAfterBenchmark Then rebuildAfterBenchmark = False : ResetFrames()
            benchmarkButton.Enabled = True : compareButton.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Writes the latest benchmark results to a semicolon-separated CSV file with one header row.
    ''' </summary>
    Private Sub ExportBenchmarks()
        If benchmarkResults.Count = 0 Then MessageBox.Show(Me, "Esegui prima un test.", "Esportazione") : Return
        Using dialog As New SaveFileDialog() With {.Filter = "File CSV (*.csv)|*.csv", .FileName = "SortingVisualizer_Risultati.csv"}
            If dialog.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then Return
            Dim lines As New List(Of String) From {"Algoritmo;Elementi;Tempo_ms;Confronti;Scritture;Ordinato"}
            For Each item In benchmarkResults
                ' Numbers use the invariant culture so the file does not depend on the user's
                ' decimal separator; times keep three decimals, as in 12.345.
                lines.Add(item.Algorithm & ";" & item.Count.ToString(CultureInfo.InvariantCulture) & ";" & item.Milliseconds.ToString("F3", CultureInfo.InvariantCulture) & ";" & item.Comparisons.ToString(CultureInfo.InvariantCulture) & ";" & item.Writes.ToString(CultureInfo.InvariantCulture) & ";" & If(item.Verified, "SI", "NO"))
            Next
            ' UTF8Encoding(True) writes a byte-order mark at the start of the file.
            File.WriteAllLines(dialog.FileName, lines, New UTF8Encoding(True)) : MessageBox.Show(Me, "Risultati esportati.", "CSV")
        End Using
    End Sub
    Private Sub ShowAbout()
        MessageBox.Show("Sorting Visualizer 2.0" & Environment.NewLine & "Algoritmi di ordinamento: Bubble, Selection, Insertion, Merge, Quick, Heap" & Environment.NewLine & Environment.NewLine & _
                        "Progettato e sviluppato da Ing. Marco Fiorentini" & Environment.NewLine & "© 2026 Marco Fiorentini" & Environment.NewLine & "www.marcofiorentini.example",
                        "Informazioni su", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Class
