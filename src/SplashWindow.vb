''' <summary>
''' Borderless splash form, centered on screen at a fixed 620 by 310 size. One docked label fills
''' it, showing the title, subtitle and credit lines in bold gold text on a dark blue background. It
''' sets up appearance only, with no timer or close handling of its own.
''' </summary>
Public Class SplashWindow
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Text = "Sorting Visualizer"
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(620, 310)
        BackColor = Color.FromArgb(15, 34, 57)
        Controls.Add(New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.FromArgb(236, 190, 95),
            .Font = New Font("Segoe UI", 18, FontStyle.Bold),
            .Text = "SORTING VISUALIZER" & Environment.NewLine & Environment.NewLine &
                    "Algoritmi di ordinamento" & Environment.NewLine & Environment.NewLine &
                    "Ing. Mario Bianchi" & Environment.NewLine &
                    "www.mariobianchi.example"
        })
    End Sub
End Class
