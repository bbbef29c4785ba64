' Reads the first worksheet of an .xlsx package, which is a zip of XML parts, and turns its
' numeric cells into a dense matrix of doubles. ReadXlsx first loads the shared-string table. It
' then finds the first sheet listed in the workbook, resolves its relationship to a part path, and
' parses every cell reference into row and column numbers. Only cells whose value, stored directly
' or through a shared string, parses as a finite double are kept. The grid is cropped to the
' bounding box of those cells, so index (0,0) is the top-left numeric cell.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq

Public Class ExcelNumericData

    Public Property Matrix As Double(,)
    Public Property RowCount As Integer
    Public Property ColumnCount As Integer

    Public Shared Function ReadXlsx(path As String) As ExcelNumericData
        Using archive = ZipFile.OpenRead(path)
            Dim [shared] As New List(Of String)
            Dim sharedEntry As ZipArchiveEntry = archive.GetEntry("xl/sharedStrings.xml")

            If sharedEntry IsNot Nothing Then
                Using stream = sharedEntry.Open()
                    Dim stringsDocument = XDocument.Load(stream)

                    ' Elements are matched by local name, so any namespace prefix works. Rich-text
                    ' runs inside one item are joined, and the list position is the index that
                    ' cells with t="s" refer to.
                    For Each si In stringsDocument.Descendants().Where(Function(e) e.Name.LocalName = "si")
                        [shared].Add(String.Concat(si.Descendants().Where(Function(e) e.Name.LocalName = "t").Select(Function(e) e.Value)))
                    Next
                End Using
            End If

            Dim workbookEntry As ZipArchiveEntry = archive.GetEntry("xl/workbook.xml")
            Dim relsEntry As ZipArchiveEntry = archive.GetEntry("xl/_rels/workbook.xml.rels")

            If workbookEntry Is Nothing OrElse relsEntry Is Nothing Then
                Throw New InvalidDataException("File Excel non valido.")
            End If

            Dim targetPath As String = Nothing

            Using workbookStream = workbookEntry.Open(), relsStream = relsEntry.Open()
                Dim workbook = XDocument.Load(workbookStream)
                Dim relationships = XDocument.Load(relsStream)
                Dim firstSheet = workbook.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "sheet")

                If firstSheet Is Nothing Then
                    Throw New InvalidDataException("Nessun foglio presente.")
                End If

                Dim relationshipId = firstSheet.Attributes().FirstOrDefault(Function(a) a.Name.LocalName = "id")

                If relationshipId Is Nothing Then
                    Throw New InvalidDataException("Riferimento foglio mancante.")
                End If

                ' The sheet's relationship attribute is found by its local name "id" and must
                ' equal the Id of a Relationship element in the rels part.
                Dim relationship = relationships.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Relationship" AndAlso CStr(e.Attribute("Id")) = relationshipId.Value)

                If relationship Is Nothing Then
                    Throw New InvalidDataException("Impossibile trovare il primo foglio.")
                End If

                targetPath = CStr(relationship.Attribute("Target"))
            End Using

            ' Targets are usually relative to xl/, so "worksheets/sheet1.xml" becomes
            ' "xl/worksheets/sheet1.xml". An absolute "/xl/worksheets/sheet1.xml" loses its slash
            ' and already has the prefix.
            targetPath = targetPath.Replace("\", "/").TrimStart("/"c)

            If Not targetPath.StartsWith("xl/", StringComparison.OrdinalIgnoreCase) Then
                targetPath = "xl/" & targetPath
            End If

            Dim sheetEntry As ZipArchiveEntry = archive.GetEntry(targetPath)

            If sheetEntry Is Nothing Then
                Throw New InvalidDataException("Foglio Excel non trovato: " & targetPath)
            End If

            Dim cells As New Dictionary(Of (Integer, Integer), Double)
            Dim maxRow As Integer = 0
            Dim maxCol As Integer = 0

            Using stream = sheetEntry.Open()
                Dim document = XDocument.Load(stream)

                For Each cell In document.Descendants().Where(Function(e) e.Name.LocalName = "c")
                    Dim reference As String = CStr(cell.Attribute("r"))

                    If String.IsNullOrWhiteSpace(reference) Then
                        Continue For
                    End If

                    Dim columnIndex As Integer = 0
                    Dim charIndex As Integer = 0

                    ' Column letters are base 26 with no zero digit. For "AB12", A gives 1 and
                    ' then 1*26+2 = 28, and the loop stops at index 2, leaving "12" as the row.
                    While charIndex < reference.Length AndAlso Char.IsLetter(reference(charIndex))
                        columnIndex = columnIndex * 26 + (AscW(Char.ToUpperInvariant(reference(charIndex))) - AscW("A"c) + 1)
                        charIndex += 1
                    End While

                    Dim rowIndex As Integer

                    ' References with no letters, or whose remainder is not an integer, are
                    ' skipped rather than rejected.
                    If columnIndex = 0 OrElse Not Integer.TryParse(reference.Substring(charIndex), rowIndex) Then
                        Continue For
                    End If

                    Dim valueElement = cell.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "v")

                    If valueElement Is Nothing Then
                        Continue For
                    End If

                    Dim raw As String = valueElement.Value
                    Dim value As Double

                    ' For shared-string cells the raw value is an index. Bad or out-of-range
                    ' indexes skip the cell, and otherwise the shared text itself is tried as a
                    ' number.
                    If CStr(cell.Attribute("t")) = "s" Then
                        Dim stringIndex As Integer

                        If Not Integer.TryParse(raw, stringIndex) OrElse stringIndex < 0 OrElse stringIndex >= [shared].Count Then
                            Continue For
                        End If

                        raw = [shared](stringIndex)
                    End If

                    ' The invariant culture is tried first, so "1.5" always parses. The current
                    ' culture is only a fallback, for example for text typed with a local decimal
                    ' separator.
                    If Double.TryParse(raw, NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse Double.TryParse(raw, NumberStyles.Float, CultureInfo.CurrentCulture, value) Then
                        If Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value) Then
                            cells((rowIndex, columnIndex)) = value
                            maxRow = Math.Max(maxRow, rowIndex)
                            maxCol = Math.Max(maxCol, columnIndex)
                        End If
                    End If
                Next
            End Using

            If cells.Count = 0 Then
                Throw New InvalidDataException("Non sono presenti valori numerici nel primo foglio.")
            End If

            ' Extents measured from A1 must also stay within the limit here, before any cropping
            ' is applied.
            If maxRow > 100000 OrElse maxCol > 100000 OrElse CLng(maxRow) * CLng(maxCol) > 100000 Then
                Throw New InvalidDataException("Matrice troppo grande (massimo 100.000 celle).")
            End If

            ' The smallest row and column seen become the origin. Numeric cells at B2 and D3 give
            ' an origin of (2,2) and a 2 by 3 grid.
            Dim minRow As Integer = cells.Keys.Min(Function(k) k.Item1)
            Dim minCol As Integer = cells.Keys.Min(Function(k) k.Item2)
            Dim rowTotal As Integer = maxRow - minRow + 1
            Dim colCount As Integer = maxCol - minCol + 1

            If CLng(rowTotal) * CLng(colCount) > 100000 Then
                Throw New InvalidDataException("Matrice troppo grande (massimo 100.000 celle).")
            End If

            ' Positions with no numeric cell keep the default 0.0, so they cannot be told apart
            ' from real zeros.
            Dim grid(rowTotal - 1, colCount - 1) As Double

            For Each pair In cells
                grid(pair.Key.Item1 - minRow, pair.Key.Item2 - minCol) = pair.Value
            Next

            ' RowCount and ColumnCount equal the array's two dimension lengths.
            Return New ExcelNumericData() With {
                .Matrix = grid,
                .RowCount = rowTotal,
                .ColumnCount = colCount
            }
        End Using
    End Function

End Class
