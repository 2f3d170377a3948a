Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace SelteRenCommons_NPOI
    Public NotInheritable Class NPOI_Tools

        ''' <summary>The sheet row and first cell a named range starts at.</summary>
        Public Class NamedRangeinfo
            Public Property FirstRow As IRow
            Public Property FirstCell As ICell
        End Class

        Private Shared Function GetOrCreateCell(sheet As ISheet, rowIndex As Integer, columnIndex As Integer) As ICell
            Dim row = If(sheet.GetRow(rowIndex), sheet.CreateRow(rowIndex))
            Return If(row.GetCell(columnIndex), row.CreateCell(columnIndex))
        End Function

        Private Shared Sub SetBold(cell As ICell, bold As Boolean)
            If Not bold Then Return
            Dim style = cell.Sheet.Workbook.CreateCellStyle()
            Dim font = cell.Sheet.Workbook.CreateFont()
            font.IsBold = True
            style.SetFont(font)
            cell.CellStyle = style
        End Sub

        ''' <summary>
        ''' Writes the titles from the row's first column on; each is a String.Format pattern filled
        ''' with unit ("Xg ({0})" gives "Xg (mm)"). A Nothing entry leaves its cell alone.
        ''' </summary>
        Public Shared Sub FillRow(row As IRow, titles As List(Of String), unit As String, bold As Boolean)
            For i = 0 To titles.Count - 1
                If titles(i) Is Nothing Then Continue For
                SetCellText(row.Sheet, row.RowNum, i, String.Format(titles(i), unit), bold)
            Next
        End Sub

        Public Shared Function SetCellText(sheet As ISheet, rowIndex As Integer, columnIndex As Integer, text As String, bold As Boolean) As ICell
            Dim cell = GetOrCreateCell(sheet, rowIndex, columnIndex)
            cell.SetCellValue(text)
            SetBold(cell, bold)
            Return cell
        End Function

        Public Shared Function SetCellNumeric(sheet As ISheet, rowIndex As Integer, columnIndex As Integer, value As Double, bold As Boolean) As ICell
            Dim cell = GetOrCreateCell(sheet, rowIndex, columnIndex)
            cell.SetCellValue(value)
            SetBold(cell, bold)
            Return cell
        End Function

        Public Shared Function SetCellFormula(sheet As ISheet, rowIndex As Integer, columnIndex As Integer, formula As String) As ICell
            Dim cell = GetOrCreateCell(sheet, rowIndex, columnIndex)
            cell.SetCellFormula(formula)
            Return cell
        End Function

        ''' <summary>The cell's number, a formula evaluated first; NaN when there is none or it cannot be evaluated.</summary>
        Public Shared Function GetCellNumericValue(sheet As ISheet, rowIndex As Integer, columnIndex As Integer) As Double
            Dim cell = sheet.GetRow(rowIndex)?.GetCell(columnIndex)
            If cell Is Nothing Then Return Double.NaN
            Try
                If cell.CellType = CellType.Numeric Then Return cell.NumericCellValue
                Dim value = sheet.Workbook.GetCreationHelper().CreateFormulaEvaluator().Evaluate(cell)
                Return If(value IsNot Nothing AndAlso value.CellType = CellType.Numeric, value.NumberValue, Double.NaN)
            Catch ex As Exception
                Return Double.NaN
            End Try
        End Function

        ''' <summary>A copy of the source sheet under a new name; a new empty sheet when the source is missing.</summary>
        Public Shared Function CloneSheet(workbook As IWorkbook, sourceSheetName As String, newSheetName As String, state As SheetState) As ISheet
            Dim sourceIndex = workbook.GetSheetIndex(sourceSheetName)
            Dim sheet As ISheet
            If sourceIndex < 0 Then
                sheet = workbook.CreateSheet(newSheetName)
            Else
                sheet = workbook.CloneSheet(sourceIndex)
                workbook.SetSheetName(workbook.GetSheetIndex(sheet), newSheetName)
            End If
            workbook.SetSheetHidden(workbook.GetSheetIndex(sheet), state)
            Return sheet
        End Function

        ''' <summary>
        ''' Finds a named range; a reference without a sheet is taken on defaultSheetName. False when
        ''' the name is missing or does not point to a cell of an existing sheet.
        ''' </summary>
        Public Shared Function GetNamedRangeInfo(workbook As IWorkbook, name As String, ByRef info As NamedRangeinfo, defaultSheetName As String) As Boolean
            Dim namedRange = workbook.GetName(name)
            If namedRange Is Nothing Then Return False
            Try
                Dim first = New AreaReference(namedRange.RefersToFormula, workbook.SpreadsheetVersion).FirstCell
                Dim sheet = workbook.GetSheet(If(first.SheetName, defaultSheetName))
                If sheet Is Nothing Then Return False
                info.FirstRow = If(sheet.GetRow(first.Row), sheet.CreateRow(first.Row))
                info.FirstCell = If(info.FirstRow.GetCell(first.Col), info.FirstRow.CreateCell(first.Col))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
