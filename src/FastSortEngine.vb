' Runs one sorting algorithm on a copy of the input without recording steps, counting comparisons
' and element writes and timing the sort with a stopwatch. Run picks the algorithm by name. Merge,
' quick and heap sort use the private helpers, which take the counters ByRef so every level of
' recursion adds to the same totals. The cancellation token is checked once per outer pass or
' recursive step, so a cancelled run ends with OperationCanceledException instead of a result.
' After the clock stops, the output is checked for ascending order and returned with the counts.
Imports System.Threading

Public NotInheritable Class FastSortEngine
    Public Shared Function Run(input As Integer(), algorithm As String, token As CancellationToken) As BenchmarkResult
        ' Cloning leaves the caller's array untouched, so the same input can be fed to several
        ' algorithms.
        Dim a = CType(input.Clone(), Integer())
        Dim comparisons As Long = 0
        Dim writes As Long = 0
        ' The stopwatch starts before the switch and stops right after it, so only the sort is
        ' timed and the order check below is excluded.
        Dim watch = Stopwatch.StartNew()

        Select Case algorithm
            Case "Bubble Sort"
                ' Each pass bubbles the largest remaining value to position n, and a pass with no
                ' swap ends the loop early; [3,1,2] takes 3 comparisons and 4 writes before the
                ' second pass exits.
                For n = a.Length - 1 To 1 Step -1
                    token.ThrowIfCancellationRequested()
                    Dim swapped = False
                    For i = 0 To n - 1
                        comparisons += 1
                        If a(i) > a(i + 1) Then
                            Dim t = a(i)
                            a(i) = a(i + 1)
                            a(i + 1) = t
                            writes += 2
                            swapped = True
                        End If
                    Next
                    If Not swapped Then Exit For
                Next

            Case "Selection Sort"
                For i = 0 To a.Length - 2
                    token.ThrowIfCancellationRequested()
                    Dim m = i
                    For j = i + 1 To a.Length - 1
                        comparisons += 1
                        ' Strict less-than keeps the first of equal minima; the swap below is
                        ' skipped, and not counted, when the minimum is already in place.
                        If a(j) < a(m) Then m = j
                    Next
                    If m <> i Then
                        Dim t = a(i)
                        a(i) = a(m)
                        a(m) = t
                        writes += 2
                    End If
                Next

            Case "Insertion Sort"
                For i = 1 To a.Length - 1
                    token.ThrowIfCancellationRequested()
                    Dim value = a(i)
                    Dim j = i - 1
                    Do While j >= 0
                        comparisons += 1
                        ' Stopping at an equal value keeps equal items in their original order.
                        If a(j) <= value Then Exit Do
                        a(j + 1) = a(j)
                        writes += 1
                        j -= 1
                    Loop
                    a(j + 1) = value
                    ' The final placement is counted even when the value did not move.
                    writes += 1
                Next

            Case "Merge Sort"
                ' One buffer the length of the array is shared by every merge level; for an empty
                ' array it is empty and MergeSort returns at once.
                Dim buffer(0 To a.Length - 1) As Integer
                MergeSort(a, buffer, 0, a.Length, comparisons, writes, token)

            Case "Quick Sort"
                QuickSort(a, 0, a.Length - 1, comparisons, writes, token)

            Case "Heap Sort"
                ' Building starts at the last parent, a.Length \ 2 - 1, and moves toward the root;
                ' with fewer than two items neither loop runs.
                For i = a.Length \ 2 - 1 To 0 Step -1
                    SiftDown(a, i, a.Length, comparisons, writes, token)
                Next
                For i = a.Length - 1 To 1 Step -1
                    token.ThrowIfCancellationRequested()
                    ' Each step moves the current maximum to the end of the heap and shrinks the
                    ' heap by one before restoring order from the root.
                    SwapValues(a, 0, i, writes)
                    SiftDown(a, 0, i, comparisons, writes, token)
                Next

            Case Else
                ' Unrecognized names throw after the stopwatch has started, so no result is
                ' produced.
                Throw New ArgumentException("Algoritmo sconosciuto: " & algorithm)
        End Select

        watch.Stop()
        ' Verified is computed from the output rather than assumed, and becomes false at the first
        ' descending pair.
        Dim isSorted = True
        For i = 1 To a.Length - 1
            If a(i - 1) > a(i) Then
                isSorted = False
                Exit For
            End If
        Next

        Return New BenchmarkResult With {
            .Algorithm = algorithm,
            .Count = a.Length,
            .Comparisons = comparisons,
            .Writes = writes,
            .Milliseconds = watch.Elapsed.TotalMilliseconds,
            .Verified = isSorted,
            .SortedValues = a
        }
    End Function

    Private Shared Sub SwapValues(a As Integer(), i As Integer, j As Integer, ByRef writes As Long)
        ' Swapping an index with itself does nothing and adds no writes.
        If i = j Then Return
        Dim t = a(i)
        a(i) = a(j)
        a(j) = t
        writes += 2
    End Sub

    Private Shared Sub MergeSort(a As Integer(), buffer As Integer(), lo As Integer, hi As Integer, ByRef comparisons As Long, ByRef writes As Long, token As CancellationToken)
        token.ThrowIfCancellationRequested()
        ' Ranges are half-open [lo, hi); zero or one element is already sorted.
        If hi - lo <= 1 Then Return
        Dim mid = lo + (hi - lo) \ 2
        MergeSort(a, buffer, lo, mid, comparisons, writes, token)
        MergeSort(a, buffer, mid, hi, comparisons, writes, token)

        Dim i = lo
        Dim j = mid
        For k = lo To hi - 1
            If i < mid AndAlso j < hi Then
                comparisons += 1
                ' Taking the left item on ties keeps the merge stable.
                If a(i) <= a(j) Then
                    buffer(k) = a(i)
                    i += 1
                Else
                    buffer(k) = a(j)
                    j += 1
                End If
            ElseIf i < mid Then
                buffer(k) = a(i)
                i += 1
            Else
                buffer(k) = a(j)
                j += 1
            End If
            writes += 1
        Next

        ' Copying the merged range back costs a second write per element, so each merge counts 2 x
        ' (hi - lo) writes.
        For k = lo To hi - 1
            a(k) = buffer(k)
            writes += 1
        Next
    End Sub

    Private Shared Sub QuickSort(a As Integer(), low As Integer, high As Integer, ByRef comparisons As Long, ByRef writes As Long, token As CancellationToken)
        Do While low < high
            token.ThrowIfCancellationRequested()
            Dim i = low
            Dim j = high
            ' The pivot is the middle element, and low + (high - low) \ 2 avoids overflowing the
            ' index sum.
            Dim pivot = a(low + (high - low) \ 2)

            ' The scans move inward from both ends and swap pairs on the wrong side; when they
            ' cross, j < i, low..j holds values <= pivot and i..high holds values >= pivot. For
            ' [3,1,2] the pivot is 1 and the first pass swaps 3 and 1.
            Do While i <= j
                Do While i <= high
                    comparisons += 1
                    If a(i) >= pivot Then Exit Do
                    i += 1
                Loop

                Do While j >= low
                    comparisons += 1
                    If a(j) <= pivot Then Exit Do
                    j -= 1
                Loop

                If i <= j Then
                    SwapValues(a, i, j, writes)
                    i += 1
                    j -= 1
                End If
            Loop

            ' Recursing only into the smaller part and looping on the larger keeps recursion depth
            ' logarithmic in the range length.
            If j - low < high - i Then
                If low < j Then QuickSort(a, low, j, comparisons, writes, token)
                low = i
            Else
                If i < high Then QuickSort(a, i, high, comparisons, writes, token)
                high = j
            End If
        Loop
    End Sub

    Private Shared Sub SiftDown(a As Integer(), root As Integer, count As Integer, ByRef comparisons As Long, ByRef writes As Long, token As CancellationToken)
        ' count is the current heap size, so the sorted tail beyond it is never touched; a node
        ' with no child in range ends the sift.
        Do While root * 2 + 1 < count
            token.ThrowIfCancellationRequested()
            Dim child = root * 2 + 1
            Dim largest = root

            comparisons += 1
            If a(child) > a(largest) Then largest = child

            If child + 1 < count Then
                comparisons += 1
                If a(child + 1) > a(largest) Then largest = child + 1
            End If

            ' When the root is at least as large as both children the heap holds below it and
            ' sifting stops.
            If largest = root Then Exit Do
            SwapValues(a, root, largest, writes)
            root = largest
        Loop
    End Sub
End Class
