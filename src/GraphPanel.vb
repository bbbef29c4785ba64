' Paints the current SortFrame as a bar chart. It draws one bar per value, or one per group of
' values when there are more values than horizontal pixels. Bars turn green when sorting is
' completed and yellow at the frame's two highlighted indices. Small arrays also get a value label
' under each bar.
Imports System.Drawing.Drawing2D

Public Class GraphPanel
    Inherits Panel

    Public Property Frame As SortFrame
    Public Property Completed As Boolean
    Public Property ValuesFromExcel As Boolean

    Public Sub New()
        MyBase.New()
        MyBase.DoubleBuffered = True
        BackColor = Color.FromArgb(12, 28, 48)
        Dock = DockStyle.Fill
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        If Frame Is Nothing Then Return

        Dim a = Frame.Values
        Dim c = a.Length
        If c = 0 Then Return
        ' Margins leave room for labels below the chart; Math.Max keeps the area at least one
        ' pixel wide and high when the panel is tiny.
        Dim r = New RectangleF(22, 20, Math.Max(1, ClientSize.Width - 44), Math.Max(1, ClientSize.Height - 56))
        Dim min = a.Min()
        Dim max = a.Max()
        ' A floor of 1 avoids dividing by zero when all values are equal.
        Dim range = Math.Max(1R, CDbl(max) - CDbl(min))
        Dim [step] = r.Width / c
        ' With 1000 values in 400 pixels, groupSize is ceil(2.5) = 3, so each bar shows the
        ' largest of three values.
        Dim groupSize = Math.Max(1, CInt(Math.Ceiling(c / Math.Max(1.0R, r.Width))))
        For x = 0 To c - 1 Step groupSize
            Dim value = a(x)
            For y = x + 1 To Math.Min(c - 1, x + groupSize - 1)
                If a(y) > value Then value = a(y)
            Next
            ' The 4% offset keeps the minimum value visible: it gets about 3.8% of the usable
            ' height and the maximum gets all of it.
            Dim h = CSng(((CDbl(value) - CDbl(min) + range * 0.04) / (range * 1.04)) * (r.Height - 12.0F))
            Dim bar = New RectangleF(r.Left + x * [step] + 1, r.Bottom - h, Math.Max(1, [step] * groupSize - If(groupSize = 1, 3, 0)), h)
            ' Completed turns every bar green, hiding highlights. A bar is highlighted when First
            ' or Second falls in its group; -1 matches no bar.
            Dim barColor = If(Completed, Color.FromArgb(48, 188, 135), If((Frame.First >= x AndAlso Frame.First < x + groupSize) OrElse (Frame.Second >= x AndAlso Frame.Second < x + groupSize), Color.FromArgb(239, 185, 73), Color.FromArgb(61, 133, 213)))
            Using brush = New SolidBrush(barColor)
                e.Graphics.FillRectangle(brush, bar)
            End Using
            ' Labels need at least 20 pixels per value, which forces groupSize to 1, so a(x) is
            ' the bar's own value; Excel-sourced values are shown divided by 1000, so 1500 reads
            ' 1.5.
            If c <= 24 AndAlso [step] >= 20.0F Then
                Using font = New Font("Segoe UI", 9, FontStyle.Bold)
                    Dim t = If(ValuesFromExcel, (a(x) / 1000.0R).ToString("0.###"), a(x).ToString())
                    Dim d = e.Graphics.MeasureString(t, font)
                    e.Graphics.DrawString(t, font, Brushes.White, r.Left + x * [step] + ([step] - d.Width) / 2.0F, r.Bottom + 4)
                End Using
            End If
        Next
    End Sub
End Class
