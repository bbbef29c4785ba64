''' <summary>
''' One visualization step: a private copy of the array, two highlighted indices (-1 for none), the
''' running counters and a message.
''' </summary>
Public Class SortFrame
    Public Property Values As Integer()
    Public Property First As Integer
    Public Property Second As Integer
    Public Property Comparisons As Integer
    Public Property Writes As Integer
    Public Property Explanation As String

    Public Sub New(a As Integer(), i As Integer, j As Integer, c As Integer, w As Integer, msg As String)
        ' Cloning stops later in-place sorting from changing frames already recorded.
        Values = CType(a.Clone(), Integer())
        First = i
        Second = j
        Comparisons = c
        Writes = w
        Explanation = msg
    End Sub
End Class
