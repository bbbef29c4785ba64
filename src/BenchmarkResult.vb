''' <summary>
''' Outcome of one timed FastSortEngine run: counts, elapsed milliseconds, order check and the
''' sorted copy.
''' </summary>
Public Class BenchmarkResult
    Public Property Algorithm As String
    Public Property Count As Integer
    Public Property Comparisons As Long
    Public Property Writes As Long
    Public Property Milliseconds As Double
    Public Property Verified As Boolean
    Public Property SortedValues As Integer()
End Class
