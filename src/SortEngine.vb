''' <summary>
''' Replays one sorting algorithm step by step, appending a SortFrame snapshot of the array, two
''' highlighted indices and the running counts at each comparison, swap, shift or placement. Build
''' copies the source, records an opening frame, runs the chosen algorithm and records a closing
''' one. An unrecognized name skips sorting and returns just those two frames. Every step increments
''' its counter before calling Save, so each frame's counts include the step it shows. Merge and
''' Quick use inclusive bounds and a different partition from FastSortEngine, so their counts need
''' not match it.
''' </summary>
Public Class SortEngine
    Dim a() As Integer
    Dim frames As List(Of SortFrame)
    Dim comparisons As Integer
    Dim writes As Integer

    Public Shared Function Build(source() As Integer, algorithm As String) As List(Of SortFrame)
        Dim e = New SortEngine With {.a = CType(source.Clone(), Integer()), .frames = New List(Of SortFrame)}
        e.Save(-1, -1, "Sequenza iniziale")

        Select Case algorithm
            Case "Bubble Sort" : e.Bubble()
            Case "Selection Sort" : e.Selection()
            Case "Insertion Sort" : e.Insertion()
            Case "Merge Sort" : e.Merge(0, e.a.Length - 1)
            Case "Quick Sort" : e.Quick(0, e.a.Length - 1)
            Case "Heap Sort" : e.Heap()
        End Select
        e.Save(-1, -1, "Ordinamento completato")

        Return e.frames
    End Function

    Private Sub Save(i As Integer, j As Integer, msg As String)
        ' SortFrame clones the array, so memory grows with the number of frames times the array
        ' length.
        frames.Add(New SortFrame(a, i, j, comparisons, writes, msg))
    End Sub

    Private Function LessOrEqual(i As Integer, j As Integer) As Boolean
        comparisons += 1
        Save(i, j, "Confronto: " & a(i).ToString() & " e " & a(j).ToString())
        Return a(i) <= a(j)
    End Function

    Private Sub Swap(i As Integer, j As Integer)
        ' Swapping a position with itself records no frame and no writes, so Selection can call it
        ' unconditionally.
        If i <> j Then
            Dim t = a(i)
            a(i) = a(j)
            a(j) = t
            writes += 2
            Save(i, j, "Scambio delle posizioni " & (i + 1).ToString() & " e " & (j + 1).ToString())
        End If
    End Sub

    Private Sub Bubble()
        For n = a.Length - 1 To 1 Step -1
            Dim swapped = False
            For i = 0 To n - 1
                ' Each comparison records a frame through LessOrEqual, and a swap follows only
                ' when the left value is strictly greater.
                If Not LessOrEqual(i, i + 1) Then
                    Swap(i, i + 1)
                    swapped = True
                End If
            Next
            If Not swapped Then Exit For
        Next
    End Sub

    Private Sub Selection()
        For i = 0 To a.Length - 2
            Dim m = i
            For j = i + 1 To a.Length - 1
                comparisons += 1
                ' The frame highlights the current minimum and the candidate being checked.
                Save(m, j, "Ricerca del minimo")
                If a(j) < a(m) Then m = j
            Next
            Swap(i, m)
        Next
    End Sub

    Private Sub Insertion()
        For i = 1 To a.Length - 1
            Dim t = a(i)
            Dim j = i - 1
            Do While j >= 0
                comparisons += 1
                Save(j, j + 1, "Confronto con l'elemento da inserire")
                If a(j) <= t Then Exit Do
                ' After a shift the snapshot holds the shifted value twice and lacks t until it is
                ' written back below.
                a(j + 1) = a(j)
                writes += 1
                Save(j, j + 1, "Spostamento a destra")
                j -= 1
            Loop
            a(j + 1) = t
            writes += 1
            Save(j + 1, -1, "Inserimento nella posizione corretta")
        Next
    End Sub

    Private Sub Merge(lo As Integer, hi As Integer)
        If lo >= hi Then Return
        Dim mid = lo + (hi - lo) \ 2
        Merge(lo, mid)
        Merge(mid + 1, hi)

        ' Both halves are copied out first so a can be overwritten in place; for lo = 0 and hi =
        ' 3, mid is 1, left is a(0..1) and right is a(2..3).
        Dim left = a.Skip(lo).Take(mid - lo + 1).ToArray()
        Dim right = a.Skip(mid + 1).Take(hi - mid).ToArray()
        Dim i = 0, j = 0
        For k = lo To hi
            If i < left.Length AndAlso j < right.Length Then
                comparisons += 1
                Save(lo + i, mid + 1 + j, "Confronto durante la fusione")
                If left(i) <= right(j) Then a(k) = left(i) : i += 1 Else a(k) = right(j) : j += 1
            ElseIf i < left.Length Then
                a(k) = left(i) : i += 1
            Else
                a(k) = right(j) : j += 1
            End If
            writes += 1
            Save(k, -1, "Fusione di due sottosequenze")
        Next
    End Sub

    Private Sub Quick(lo As Integer, hi As Integer)
        If lo >= hi Then Return
        ' The last element is the pivot, and i marks where the next value <= pivot goes; for
        ' [3,1,2] only 1 moves, giving [1,3,2], and the final swap yields [1,2,3].
        Dim pivot = a(hi)
        Dim i = lo

        For j = lo To hi - 1
            comparisons += 1
            Save(j, hi, "Confronto con il pivot " & pivot.ToString())
            If a(j) <= pivot Then
                Swap(i, j)
                i += 1
            End If
        Next
        Swap(i, hi)
        Quick(lo, i - 1)
        Quick(i + 1, hi)
    End Sub

    Private Sub Heapify(n As Integer, root As Integer)
        Dim largest = root, l = 2 * root + 1, r = 2 * root + 2
        ' Everything after Then on these single-line Ifs is conditional, including Save, so a
        ' missing child records no comparison.
        If l < n Then comparisons += 1 : Save(largest, l, "Confronto nell'heap") : If a(l) > a(largest) Then largest = l
        If r < n Then comparisons += 1 : Save(largest, r, "Confronto nell'heap") : If a(r) > a(largest) Then largest = r
        If largest <> root Then
            Swap(root, largest)
            ' Recursion follows the swapped child downward until a node is at least as large as
            ' its children.
            Heapify(n, largest)
        End If
    End Sub

    Private Sub Heap()
        ' Same two phases as FastSortEngine's heap sort: build a max heap, then repeatedly move
        ' the root to the end and re-heapify the shrunken heap.
        For i = a.Length \ 2 - 1 To 0 Step -1
            Heapify(a.Length, i)
        Next
        For i = a.Length - 1 To 1 Step -1
            Swap(0, i)
            Heapify(i, 0)
        Next
    End Sub
End Class
