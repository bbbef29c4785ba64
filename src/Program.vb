''' <summary>
''' Entry point: enables visual styles, then runs MainWindow on an STA thread.
''' </summary>
Module Program
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New MainWindow())
    End Sub
End Module
