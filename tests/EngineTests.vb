''' <summary>
''' Checks the two sort engines against one fixed eight-value input that holds a repeated 3.
''' SortEngine.Build must return frames that start at the input and end sorted. FastSortEngine.Run
''' must sort and verify, and for the first three names it must report the same comparison and write
''' totals as Build's last frame. An unknown name gets two frames from Build but an
''' ArgumentException from Run.
''' </summary>
Public Class EngineTests
    Private Shared ReadOnly Names As String() = {"Bubble Sort", "Selection Sort", "Insertion Sort", "Merge Sort", "Quick Sort", "Heap Sort"}
    Private Shared ReadOnly Input As Integer() = {5, 3, 9, 3, 1, 8, 2, 7}

    <Fact>
    Public Sub BuildRecordsEveryAlgorithmFromInputToSorted()
        Dim given = CType(Input.Clone(), Integer())
        For Each name In Names
            Dim frames = SortEngine.Build(given, name)
            Assert.Equal(Input, frames.First().Values)
            Assert.Equal(Input.OrderBy(Function(v) v), frames.Last().Values)
            Assert.True(frames.Count > 2, name)
        Next
        ' Build must leave the array it is given in its original order.
        Assert.Equal(Input, given)
        Assert.Equal(2, SortEngine.Build(given, "Shell Sort").Count)
    End Sub

    <Fact>
    Public Sub RunSortsAndCountsAsTheAnimationDoes()
        For Each name In Names
            Dim result = FastSortEngine.Run(Input, name, Threading.CancellationToken.None)
            Assert.True(result.Verified, name)
            Assert.Equal(Input.OrderBy(Function(v) v), result.SortedValues)
            If Array.IndexOf(Names, name) < 3 Then
                Dim last = SortEngine.Build(Input, name).Last()
                Assert.Equal(CLng(last.Comparisons), result.Comparisons)
                Assert.Equal(CLng(last.Writes), result.Writes)
            End If
        Next
        Assert.Throws(Of ArgumentException)(Function() FastSortEngine.Run(Input, "Shell Sort", Threading.CancellationToken.None))
        Assert.Throws(Of OperationCanceledException)(Function() FastSortEngine.Run(Input, "Merge Sort", New Threading.CancellationToken(True)))
    End Sub
End Class
