Imports System.IO
Imports LorviTia.MSOffice.Common
Imports LorviTia.MSOffice.Excel
Imports Xunit

' One class: the tests change WrapperSettings.Default, so they must not run side by side.
Public Class ExcelTests

    ''' <summary>
    ''' Formats both dimensions' bounds. For example, a 3-by-3 zero-based array gives "0..2,0..2".
    ''' </summary>
    Private Shared Function Bounds(a As Array) As String
        Return String.Format("{0}..{1},{2}..{3}", a.GetLowerBound(0), a.GetUpperBound(0), a.GetLowerBound(1), a.GetUpperBound(1))
    End Function

    <Fact>
    Public Sub WrittenCellsSavedAsXlsxReadBackAsZeroBasedArrays()
        Dim fileName = Path.Combine(Path.GetTempPath(), "lorvitia" & Guid.NewGuid().ToString("N") & ".xlsx")
        Try
            Using app = Application.CreateApplication()
                Dim wb = app.Workbooks.Add()
                Dim ws As Worksheet = wb.Worksheets(1)
                ws.Name = "Data"
                ' The 3-by-2 array fills A1:B3 row by row, so column B gets 1, 2, 3.
                ws.GetRange("A1", "B3").Value = New Object(,) {{"a", 1}, {"b", 2}, {"c", 3}}
                ' C1 evaluates to 1 + 3 = 4, which is read back below as used(0, 2).
                ws.GetRange("C1").Formula = "=B1+B3"
                wb.SaveAs(fileName)
                wb.Close()
                ' Closing the only workbook leaves the collection empty.
                Assert.Equal(0, app.Workbooks.Count)

                wb = app.Workbooks.Open(fileName)
                ws = wb.Worksheets(1)
                Assert.Equal("Data", ws.Name)
                Dim used As Array = ws.UsedRange.Value
                ' The used range is A1:C3 (rows 1–3, columns A–C). It comes back zero-based in
                ' both dimensions, although sheet cells are addressed from 1.
                Assert.Equal("0..2,0..2", Bounds(used))
                Assert.Equal("c", used(2, 0))
                ' Integers written to cells are read back as Double.
                Assert.Equal(3.0, used(2, 1))
                Assert.Equal(4.0, used(0, 2))
                Assert.Equal("=B1+B3", ws.GetRange("C1").Formula)

                ' The single-string "A2:B2" address form is accepted as well as the two-corner
                ' form.
                Dim row As Array = ws.GetRange("A2:B2").Value
                Assert.Equal("0..0,0..1", Bounds(row))
                Assert.Equal("b", row(0, 0))
                Assert.Equal(2.0, row(0, 1))
                Assert.Equal("0..0,0..1", Bounds(ws.GetRange("A2:B2").Value2))

                Dim column As Array = ws.GetRange("B1", "B3").Value
                Assert.Equal("0..2,0..0", Bounds(column))
                ' Cast walks the 3-by-1 array in order, giving the column's values from top to
                ' bottom.
                Assert.Equal(New Object() {1.0, 2.0, 3.0}, column.Cast(Of Object)().ToArray())

                Assert.Null(ws.GetRange("C4").Value)
                ' Resize(2) on one cell gives a two-row, one-column range, so Count is 2.
                Assert.Equal(2, ws.GetRange("A1").Resize(2).Count)
                Assert.Equal(3, ws.UsedRange.Rows.Count)
            End Using
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub WorksheetsAreAddedAndDeleted()
        Using app = Application.CreateApplication()
            Dim sheets = app.Workbooks.Add().Worksheets
            Dim added = sheets.Add()
            Assert.Equal(2, sheets.Count)
            ' Index 1 returns the added sheet, so Add puts the new sheet before Sheet1.
            Assert.Equal(added.Name, CType(sheets(1), Worksheet).Name)
            added.Delete()
            Assert.Equal(1, sheets.Count)
            Assert.Equal("Sheet1", CType(sheets(1), Worksheet).Name)
        End Using
    End Sub

    <Fact>
    Public Sub CollectionsIndexCorrectionLetsCollectionsIndexFromZero()
        Using app = Application.CreateApplication()
            Dim first = app.Workbooks.Add()
            Dim second = app.Workbooks.Add()
            ' Setting 1 is added to each index, so index 0 reaches the first item.
            ' WrapperSettings.Default is shared, and the other tests in this class use 1-based
            ' indexes, so the Finally block restores 0.
            WrapperSettings.Default.CollectionsIndexCorrection = 1
            Try
                Assert.Equal(first.Name, CType(app.Workbooks(0), Workbook).Name)
                Assert.Equal(second.Name, CType(app.Workbooks(1), Workbook).Name)
                ' The correction applies to the Worksheets collection too, not only to Workbooks.
                Assert.Equal("Sheet1", CType(second.Worksheets(0), Worksheet).Name)
            Finally
                WrapperSettings.Default.CollectionsIndexCorrection = 0
            End Try
        End Using
    End Sub

End Class
