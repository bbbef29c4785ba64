Imports System.IO.Compression

Public Class ExcelNumericDataTests
    ''' <summary>
    ''' Writes a one-sheet workbook whose sheet holds the given cells and whose shared strings are
    ''' "abc" (index 0) and "2.5" (index 1).
    ''' </summary>
    Friend Shared Function WriteXlsx(cells As String) As String
        ' Each call writes to a new GUID-named file in the temp folder, so repeated calls do not
        ' share a path.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")
        Using archive = ZipFile.Open(path, ZipArchiveMode.Create)
            ' The second shared string is split over two rich-text runs, so a reader gets "2.5"
            ' only by joining them. The workbook reaches its sheet through the rId1 relationship.
            Dim parts = New Dictionary(Of String, String) From {
                {"xl/workbook.xml", "<workbook xmlns:r=""r""><sheets><sheet name=""Foglio1"" r:id=""rId1""/></sheets></workbook>"},
                {"xl/_rels/workbook.xml.rels", "<Relationships><Relationship Id=""rId1"" Target=""worksheets/sheet1.xml""/></Relationships>"},
                {"xl/sharedStrings.xml", "<sst><si><t>abc</t></si><si><r><t>2</t></r><r><t>.5</t></r></si></sst>"},
                {"xl/worksheets/sheet1.xml", "<worksheet><sheetData>" & cells & "</sheetData></worksheet>"}}
            For Each part In parts
                Using writer As New StreamWriter(archive.CreateEntry(part.Key).Open())
                    writer.Write(part.Value)
                End Using
            Next
        End Using
        Return path
    End Function

    <Fact>
    Public Sub ReadXlsxKeepsNumbersInTheUsedArea()
        ' Row 1 and column A are empty, so the used area is B2:C3. B2 is 1, the text "abc" in C2
        ' reads as 0, the missing B3 is 0, and the joined "2.5" in C3 gives {{1, 0}, {0, 2.5}}.
        Dim path = WriteXlsx("<row r=""2""><c r=""B2""><v>1</v></c><c r=""C2"" t=""s""><v>0</v></c></row><row r=""3""><c r=""C3"" t=""s""><v>1</v></c></row>")
        Dim data = ExcelNumericData.ReadXlsx(path)
        Assert.Equal(2, data.RowCount)
        Assert.Equal(2, data.ColumnCount)
        Assert.Equal(New Double(,) {{1, 0}, {0, 2.5}}, data.Matrix)
    End Sub

    <Fact>
    Public Sub ReadXlsxRefusesAZipThatIsNoWorkbook()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")
        Using archive = ZipFile.Open(path, ZipArchiveMode.Create)
            ' The file is a valid zip whose only entry is unrelated, and it must still be rejected
            ' as invalid data.
            archive.CreateEntry("dati.txt")
        End Using
        Assert.Throws(Of InvalidDataException)(Function() ExcelNumericData.ReadXlsx(path))
    End Sub
End Class
