Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports SelteRenCommons_NPOI

''' <summary>The spreadsheet rules that the reports rest on.</summary>
Public Class NPOI_ToolsTests
    ''' <summary>
    ''' Each test gets its own empty workbook.
    ''' </summary>
    Private ReadOnly book As New XSSFWorkbook()

    <Fact>
    Public Sub GetCellNumericValue_EvaluatesFormulasAcrossSheets_NaNWhenItCannot()
        Dim points = book.CreateSheet("Points"), results = book.CreateSheet("Results")
        ' Row 12, column 8 (zero-based) is cell I13. I14 stays empty, so the formula gives (21 +
        ' 0)*2 = 42.
        NPOI_Tools.SetCellNumeric(points, 12, 8, 21, False)
        NPOI_Tools.SetCellFormula(results, 14, 1, "SUM(Points!$I$13:$I$14)*2")
        ' A division by zero, a text cell and a row that does not exist each give NaN rather than
        ' an exception.
        NPOI_Tools.SetCellFormula(results, 14, 2, "1/0")
        NPOI_Tools.SetCellText(results, 14, 3, "text", True)
        Assert.Equal(42, NPOI_Tools.GetCellNumericValue(results, 14, 1))
        Assert.True(Double.IsNaN(NPOI_Tools.GetCellNumericValue(results, 14, 2)))
        Assert.True(Double.IsNaN(NPOI_Tools.GetCellNumericValue(results, 14, 3)))
        Assert.True(Double.IsNaN(NPOI_Tools.GetCellNumericValue(results, 30, 0)))
    End Sub

    <Fact>
    Public Sub CloneSheet_CopiesTheSource_OrMakesAnEmptySheetWithoutIt()
        ' The Nothing entry leaves column A without a cell, and "{0}" in the second entry takes
        ' the unit "mm".
        NPOI_Tools.FillRow(book.CreateSheet("Results").CreateRow(7), New List(Of String)({Nothing, "Xg ({0})"}), "mm", True)
        Dim copy = NPOI_Tools.CloneSheet(book, "Results", "S001_Results", SheetState.Visible)
        Assert.Equal("S001_Results", copy.SheetName)
        Assert.Null(copy.GetRow(7).GetCell(0))
        Assert.Equal("Xg (mm)", copy.GetRow(7).GetCell(1).StringCellValue)
        ' When the source sheet is missing, a new empty sheet with the target name is returned.
        Dim fresh = NPOI_Tools.CloneSheet(book, "Missing", "S001_Missing", SheetState.Visible)
        Assert.Equal("S001_Missing", fresh.SheetName)
        Assert.Equal(0, fresh.PhysicalNumberOfRows)
    End Sub

    <Fact>
    Public Sub GetNamedRangeInfo_FindsTheFirstCell_FalseForAMissingName()
        book.CreateSheet("Points")
        Dim name = book.CreateName()
        name.NameName = "TitleRowPoints"
        ' For B5:P5 the first cell is at row 4, column 1, both zero-based.
        name.RefersToFormula = "Points!$B$5:$P$5"
        Dim info As New NPOI_Tools.NamedRangeinfo
        Assert.True(NPOI_Tools.GetNamedRangeInfo(book, "TitleRowPoints", info, ""))
        Assert.Equal(4, info.FirstRow.RowNum)
        Assert.Equal(1, info.FirstCell.ColumnIndex)
        Assert.False(NPOI_Tools.GetNamedRangeInfo(book, "PartialResults", New NPOI_Tools.NamedRangeinfo, ""))
    End Sub
End Class
