' Scans the label column of the chosen worksheets for two problems: labels found on more than one
' row across those sheets, and labels ending in " POS" whose next row holds a different label. The
' constructor only stores settings. ProcessBook fills both result maps, so the properties and
' IssuesFound stay empty until it runs. Rows and columns are passed one-based and converted to
' zero-based cell indexes.
Imports System.Collections.Generic
Imports System.Linq
Imports SpreadsheetGear

Class WorkbookLabelChecker
    ' inputs
    Private importedBook As IWorkbook
    Private ReadOnly selectedSheetNames As List(Of String)
    ''' <summary>
    ''' Both are one-based and are decremented before cells are indexed; stored row references add
    ''' one back.
    ''' </summary>
    Private ReadOnly labelColumn As Integer
    Private ReadOnly firstTimeRow As Integer
    ' outputs
    Private _duplicateLabels As New MultiValueDictionary(Of String, SheetRowRef)
    Private _posMismatches As New MultiValueDictionary(Of String, SheetRowRef)

    Public Sub New(importedBook As IWorkbook, selectedSheetNames As List(Of String), labelColumn As Integer, firstTimeRow As Integer)
        Me.importedBook = importedBook
        Me.selectedSheetNames = selectedSheetNames
        Me.labelColumn = labelColumn
        Me.firstTimeRow = firstTimeRow
    End Sub

    Public Sub ProcessBook()
        Dim allLabels As New MultiValueDictionary(Of String, SheetRowRef)

        For Each tSheet As IWorksheet In importedBook.Worksheets
            If selectedSheetNames.Contains(tSheet.Name) Then
                addLabelsOneSheet(allLabels, tSheet, labelColumn, firstTimeRow)
            End If
        Next

        ' Only labels gathered at two or more places count as duplicates, for example the same
        ' text on rows 5 and 9 of one sheet.
        For Each kvp In allLabels
            If kvp.Value.Count > 1 Then
                _duplicateLabels.Add(kvp.Key, kvp.Value)
            End If
        Next


    End Sub

    Private Sub addLabelsOneSheet(allLabels As MultiValueDictionary(Of String, SheetRowRef), tSheet As IWorksheet, labelColumn As Integer, firstTimeRow As Integer)
        ' UsedRange.Row is zero-based, so this is the index just past the last used row, and the
        ' loop bound is inclusive.
        Dim rowCount = tSheet.UsedRange.RowCount + tSheet.UsedRange.Row
        Dim sheetName = tSheet.Name


        Dim posSuffix = " POS"

        For rowNum = firstTimeRow - 1 To rowCount
            Dim labelCellText = tSheet.Cells(rowNum, labelColumn - 1).Text.Trim
            ' Formula-driven labels are ignored by both checks.
            If Not tSheet.Cells(rowNum, labelColumn - 1).HasFormula Then


                If labelCellText <> "" Then
                    allLabels.Add(labelCellText, New SheetRowRef(sheetName, rowNum + 1))
                End If


                If labelCellText.EndsWith(posSuffix) Then
                    Dim associatedLabelText = tSheet.Cells(rowNum + 1, labelColumn - 1).Text.Trim
                    ' For "Sales POS", the row below must read "Sales". A blank row below is not
                    ' reported, but any other text is.
                    If Not String.IsNullOrEmpty(associatedLabelText) AndAlso associatedLabelText <> labelCellText.Substring(0, Len(labelCellText) - Len(posSuffix)) Then
                        _posMismatches.Add(labelCellText, New SheetRowRef(sheetName, rowNum + 1))
                    End If
                End If

            End If
        Next

    End Sub

    Public ReadOnly Property IssuesFound As Boolean
        Get
            Return PosMismatches.Any OrElse DuplicateLabels.Any
        End Get
    End Property

    Public ReadOnly Property PosMismatches As MultiValueDictionary(Of String, SheetRowRef)
        Get
            Return _posMismatches
        End Get
    End Property

    Public ReadOnly Property DuplicateLabels As MultiValueDictionary(Of String, SheetRowRef)
        Get
            Return _duplicateLabels
        End Get
    End Property
End Class
