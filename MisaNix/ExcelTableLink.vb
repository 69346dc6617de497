Imports Microsoft.Office.Interop
Imports NetOffice.ExcelApi
Imports NetOffice.ExcelApi.Enums

Module ExcelTableLink
  ''' <summary>
  ''' State shared between the calls below. GetTableIdentifiers fills these, and InsertFormula reads
  ''' SelectedColumn and ColumnToLookupOn. ColumnToLookupOn is never assigned in this module, so it
  ''' must be set before GetTableIdentifiers runs.
  ''' </summary>
  Public WorkbookFullName, WorksheetName, TableName, ColumnToLookupOn, SelectedColumn As String
  ''' <summary>
  ''' The cell in the ColumnToLookupOn column on the same row as the cell passed to
  ''' GetTableIdentifiers. InsertFormula reads its value for data cells.
  ''' </summary>
  Public SelectedCellInColumnToLookupOn As NetOffice.ExcelApi.Range

  ' This is used to return all of the column names in the selected table
  Public Function GetTableColumns(ByVal rngCell As NetOffice.ExcelApi.Range) As String()
    Dim tbl As NetOffice.ExcelApi.ListObject
    Dim xlsApp As NetOffice.ExcelApi.Application
    Dim xlsWorksheet As NetOffice.ExcelApi.Worksheet
    Dim lstColumns As New List(Of String)

    xlsApp = rngCell.Application()
    xlsWorksheet = rngCell.Worksheet

    ' A throw here and a cell outside any table both return Nothing rather than an empty array, so
    ' callers must test for Nothing.
    Try
      tbl = rngCell.ListObject()
    Catch ex As Exception
      Return Nothing
    End Try

    If tbl Is Nothing Then
      Return Nothing
    End If

    For Each Col As NetOffice.ExcelApi.Range In tbl.HeaderRowRange
      ' Each header cell becomes one entry, in the table's left-to-right column order.
      lstColumns.Add(Col.Value.ToString)
    Next

    Return lstColumns.ToArray()
  End Function

  ' This is used to get the other information needed to allow for the TableLink to be used properly
  Public Sub GetTableIdentifiers(ByVal rngCell As NetOffice.ExcelApi.Range)
    Dim tbl As NetOffice.ExcelApi.ListObject
    Dim xlsApp As NetOffice.ExcelApi.Application
    Dim xlsWorksheet As NetOffice.ExcelApi.Worksheet
    Dim lstColumns As New List(Of String)

    xlsApp = rngCell.Application()
    xlsWorksheet = rngCell.Worksheet

    Try
      tbl = rngCell.ListObject()
    Catch ex As Exception
      Exit Sub
    End Try

    If tbl Is Nothing Then
      Exit Sub
    End If

    ' The worksheet's Parent is cast to Workbook to read its full path.
    WorkbookFullName = CType(xlsWorksheet.Parent, NetOffice.ExcelApi.Workbook).FullName
    WorksheetName = xlsWorksheet.Name
    TableName = tbl.Name
    ' Converts the sheet column to a 1-based table column. For example, a table starting in column
    ' C (3) and a clicked cell in E (5) give 5 - 3 + 1 = 3, the third header.
    SelectedColumn = tbl.HeaderRowRange.Cells(1, rngCell.Column - tbl.Range.Column + 1).Value().ToString()
    ' Finds the lookup column's sheet column through a structured reference such as Table1[Name],
    ' then takes that column on the clicked row. This fails if ColumnToLookupOn is not a column of
    ' the table.
    SelectedCellInColumnToLookupOn = xlsWorksheet.Cells(rngCell.Row, xlsWorksheet.Range(TableName & "[" & ColumnToLookupOn & "]").Column)
  End Sub

  ' This is used when the user is to select the formulae cell. It adds the formula to that cell when clicked.
  Public Sub InsertFormula(ByVal sourceCell As NetOffice.ExcelApi.Range, ByVal destCell As NetOffice.ExcelApi.Range, ByVal tblname As String, ByVal tblCellType As TableCellType)
    ' InvalidCell leaves destCell unchanged.
    Select Case tblCellType
      Case TableCellType.InvalidCell
        'do nothing...
      Case TableCellType.HeaderCell
        ' Header and total cells get a direct structured reference, such as
        ' =Table1[[#Headers],[Amount]].
        destCell.Formula = "=" & tblname & "[[#Headers],[" & SelectedColumn & "]]"
      Case TableCellType.TotalCell
        destCell.Formula = "=" & tblname & "[[#Totals],[" & SelectedColumn & "]]"
      Case TableCellType.DataCell
        ' If the lookup value is numeric, builds a SUMIFS that sums ColumnToLookupOn where
        ' SelectedColumn equals the source cell's text. Embedded quotes are doubled so the
        ' criterion stays a valid Excel string literal, for example a"b becomes "a""b".
        If IsNumeric(SelectedCellInColumnToLookupOn.Value()) Then
          destCell.Formula = "=SUMIFS(" & tblname & "[[#All],[" & ColumnToLookupOn & "]], " & tblname & "[[#All],[" & SelectedColumn & "]],""" & Replace(sourceCell.Value, """", """""") & """)"
        Else
          ' Otherwise links straight to the lookup cell with a relative A1 reference; External
          ' True qualifies it with workbook and sheet names.
          destCell.Formula = "=" & SelectedCellInColumnToLookupOn.Address(False, False, XlReferenceStyle.xlA1, True)
        End If
    End Select
  End Sub

  ' This is used to work out the type of cell the user has clicked on.
  Public Function GetTableCellType(ByVal rngCell As NetOffice.ExcelApi.Range) As TableCellType
    Dim xlsApp As NetOffice.ExcelApi.Application
    Dim xlsWorksheet As NetOffice.ExcelApi.Worksheet
    Dim tbl As NetOffice.ExcelApi.ListObject = Nothing

    xlsApp = rngCell.Application
    xlsWorksheet = rngCell.Worksheet

    Try
      tbl = rngCell.ListObject
    Catch ex As Exception
      Return TableCellType.InvalidCell
    End Try

    If tbl Is Nothing Then
      Return TableCellType.InvalidCell
    End If

    ' Regions are tested in order: data body, then header row, then totals row. The first one the
    ' range touches decides the type, so a range spanning header and data rows counts as DataCell.
    If xlsApp.Intersect(rngCell, tbl.DataBodyRange) Is Nothing Then
      If xlsApp.Intersect(rngCell, tbl.HeaderRowRange) Is Nothing Then
        If xlsApp.Intersect(rngCell, tbl.TotalsRowRange) Is Nothing Then
          Return TableCellType.InvalidCell
        Else
          Return TableCellType.TotalCell
        End If
      Else
        Return TableCellType.HeaderCell
      End If
    Else
      Return TableCellType.DataCell
    End If

  End Function


End Module
