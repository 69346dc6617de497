' Exports the equation variables of a project as documentation to Excel, Word or PowerPoint
' through shared functions. The Excel export writes one row per documented variable to a new
' worksheet, sorts the rows by group and caps column widths. Screen updating and calculation are
' suspended during that export and restored in a Finally block. The Word export builds that same
' worksheet first and passes it on. The PowerPoint export walks the variables group by group, adds
' a slide per variable and a section per group, then adds a title slide and links.
Imports ModelMakerEngine
Imports NetOffice.ExcelApi
Imports NetOffice.ExcelApi.Enums
Imports System.IO
Imports System.Text
Imports Excel = NetOffice.ExcelApi
Public Class Documenter
    Const _maxColumnWidth As Double = 100

   ''' <summary>
   ''' On switching on, the saved calculation mode is put back. On switching off, the third argument
   ''' is ignored and calculation is forced to manual, so callers pass Nothing there.
   ''' </summary>
   Private Shared Sub screenUpdatingAndCalculationOn(_xlApp As Excel.Application, turnOn As Boolean, oldCalcState As XlCalculation)
        _xlApp.ScreenUpdating = turnOn
        If turnOn Then
            _xlApp.Calculation = oldCalcState

        Else
            _xlApp.Calculation = XlCalculation.xlCalculationManual

        End If

    End Sub


    ''' <summary>
    ''' Returns an empty string on success, or a message for the user when PowerPoint cannot be
    ''' reached or stops responding. The presentation is hidden while slides are built and shown
    ''' again afterwards.
    ''' </summary>
    Public Shared Function DocumentInPowerPoint(myVariables As IProject, pptTemplateFile As String, val As IDiagramValidator, testMode As Boolean) As String
        Dim ppPres As New PresentationWrapper(pptTemplateFile)
        If Not ppPres.ConnectedToPPT Then
            Return "Could not connect to PowerPoint. Please check your MS Office installation."
        Else
            Try
                ppPres.Visible = False
            Catch ex As Exception
                Return "PowerPoint is not responding. It might be waiting for you to click a button."
            End Try
            tryToSendToPPT(ppPres, myVariables, val)
            Try
                ppPres.Visible = True
                Return ""
            Catch ex As Exception
                Return "PowerPoint is not responding. It might be waiting for you to click a button."
            End Try
        End If
    End Function


    ''' <summary>
    ''' Slides for a group are created before that group's section is inserted. When the deck
    ''' already has at least two slides, the section is inserted at position 2; otherwise the
    ''' overload without a position is used. The title section is created first, and the title slide
    ''' is added only after all groups are done.
    ''' </summary>
    Private Shared Function tryToSendToPPT(pptMaker As PresentationWrapper, myVariables As IProject, val As IDiagramValidator) As Microsoft.Office.Interop.PowerPoint.Presentation
        Dim allMyVariables As IEnumerable(Of IEquationNode) = myVariables.EquationNodes
        ' Distinct uses the groups' default equality, so each group is visited once however many
        ' variables it holds.
        Dim listOfGroups As List(Of IGroupNode) = (From i In allMyVariables Select i.Group).Distinct.ToList

        pptMaker.InsertSection(1, "Title")

        For Each variableGroup In listOfGroups

            For Each tVariable In From it In allMyVariables Where it.Group Is variableGroup

                ' A variable gets a slide only if it is not an opening balance, no slide of the
                ' same name exists yet, and the validator finds its equation consistent with the
                ' diagram. A later variable with a duplicate name is therefore skipped.
                If variableShouldBeDocumented(tVariable) AndAlso Not pptMaker.HasSlideOfName(tVariable.Name) AndAlso val.EquationConsistentWithDiagram(tVariable) Then
                    PPTTemplateHandler.PopulateSlideFromTemplate(pptMaker.TemplateSlide, tVariable)
                End If

            Next

            If pptMaker.SlideCount < 2 Then
                pptMaker.InsertSection(variableGroup.FullyQualifiedName)
            Else
                pptMaker.InsertSection(2, variableGroup.FullyQualifiedName)
            End If

        Next

        Dim titleSlideInfo = getInfoActiveProject(myVariables)

        pptMaker.InsertTitleSlide(titleSlideInfo)

        PPTTemplateHandler.AddLinks(pptMaker.Presentation)

        pptMaker.CollapseAllSections(True)
        pptMaker.Presentation.Slides(1).Select()

        Return pptMaker.Presentation
    End Function


    ''' <summary>
    ''' Size and author are fixed to "unknown" here. Only the file path and the current time come
    ''' from live values.
    ''' </summary>
    Private Shared Function getInfoActiveProject(proj As IProject) As Dictionary(Of String, String)
        Dim info As New Dictionary(Of String, String)

        info.Add("File name", proj.FilePath)

        info.Add("File size", "unknown")
        info.Add("Last modified by", "unknown")
        info.Add("PPT generation time", DateTime.Now.ToString("HH:mm dd MMM, yyyy"))
        Return info
    End Function


    ''' <summary>
    ''' Returns Nothing when no workbook is active or the workbook has never been saved, because an
    ''' empty Path means there is no file on disk to measure.
    ''' </summary>
    Private Shared Function getInfoActiveWorkbook(_xlApp As Excel.Application) As Dictionary(Of String, String)
        If _xlApp.ActiveWorkbook Is Nothing Then Return Nothing
        Dim activeWB = _xlApp.ActiveWorkbook
        If activeWB.Path = "" Then Return Nothing

        Dim info As New Dictionary(Of String, String)

        info.Add("File name", activeWB.Name)
        info.Add("File size", tryGetFileSize(activeWB))

        ' The save time is added only when the property text parses as a date. A missing property
        ' comes back as an empty string and fails IsDate.
        Dim rawLastSaveTime = GetProperty(activeWB, "Last Save Time")
        If IsDate(rawLastSaveTime) Then
            Dim lastSaveTime = DateTime.Parse(rawLastSaveTime)
            info.Add("Last save time", lastSaveTime.ToString("HH:mm MMM dd, yyyy"))

        End If

        info.Add("Last modified by", GetProperty(activeWB, "Last Author"))

        info.Add("PPT generation time", DateTime.Now.ToString("HH:mm MMM dd, yyyy"))
        Return info
    End Function


    ''' <summary>
    ''' Converts the byte length to megabytes with two decimals; for example, 1,572,864 bytes gives
    ''' "1.50 MB". Only a missing file is caught, so other IO errors propagate.
    ''' </summary>
    Private Shared Function tryGetFileSize(bk As Workbook) As String
        Try
            Return (FileLen(bk.FullName) / 1024 / 1024).ToString("0.00") & " MB"

        Catch fne As FileNotFoundException
            Return "unknown"
        End Try

    End Function


    ''' <summary>
    ''' Opening-balance variables are left out of both the Excel and the PowerPoint output.
    ''' </summary>
    Private Shared Function variableShouldBeDocumented(tVar As IEquationNode) As Boolean

        If tVar.IsOpeningBalance Then
            Return False
        Else
            Return True
        End If

    End Function


    ''' <summary>
    ''' Input variables show their values, sum-of-above rows show a fixed phrase, and every other
    ''' variable shows its source formula.
    ''' </summary>
    Private Shared Function formulaOrValue(pVar As ISourceModelVariable, axis As TimeAxis) As String

        If pVar.IsInput Then
            Return listOfSubscriptsAndValues(pVar, axis)
        ElseIf pVar.IsSumOfAbove Then
            Return "Sum of the items above it"
        Else
            Return pVar.SourceFormula
        End If

    End Function


    ''' <summary>
    ''' Each subscript combination is written as "name( values ) ,". The final two characters " ,"
    ''' are then cut, so the text ends with ")".
    ''' </summary>
    Private Shared Function listOfSubscriptsAndValues(pVar As ISourceModelVariable, axis As TimeAxis) As String

        If pVar.HasDimensions Then

            Dim values As New StringBuilder

            For Each tComb In pVar.Dimensions.AllCombinations

                values.Append(tComb.ToString).Append("( ").Append(getValuesOneSubscript(pVar, axis, tComb)).Append(" ) ,")

            Next

            Dim valueString As String = values.ToString

            Return Left(valueString, Len(valueString) - 2)

        Else

            Return getValuesOneSubscript(pVar, axis, Nothing)

        End If

    End Function


    ''' <summary>
    ''' Trailing Nothing entries are dropped, but interior ones remain as empty slots. For example,
    ''' {5, Nothing, 7, Nothing} stops at index 2 and becomes "5 , ,7" once the last " ," is
    ''' trimmed. A list that is entirely Nothing yields index 0, which becomes "" after trimming.
    ''' </summary>
    Private Shared Function getValuesOneSubscript(pVar As ISourceModelVariable, axis As TimeAxis, tComb As MMElements) As String

        If pVar.IsMultiValueInput Then

            Dim values As New StringBuilder

            Dim multiVars As List(Of Object) = pVar.GetMultiValueInputs(tComb)

            For ind As Integer = 0 To whereLastNonBlank(multiVars)
                values.Append(tryAsString(multiVars(ind))).Append(" ,")
            Next

            Dim valuesAsString As String = values.ToString

            Return Left(valuesAsString, Len(valuesAsString) - 2)

        Else
            Return pVar.ConstantValue(axis, tComb)
        End If

    End Function


    ''' <summary>
    ''' Searches backwards for the last non-Nothing index. It returns 0 both when only the first
    ''' item is set and when none are.
    ''' </summary>
    Private Shared Function whereLastNonBlank(multiVars As List(Of Object)) As Integer
        For ind As Integer = multiVars.Count - 1 To 0 Step -1
            If multiVars(ind) IsNot Nothing Then Return ind
        Next
        Return 0
    End Function


    ''' <summary>
    ''' CStr throws for objects with no string conversion, and those show as "??".
    ''' </summary>
    Private Shared Function tryAsString(tItem As Object) As String
        Try
            Return CStr(tItem)
        Catch ex As Exception
            Return "??"
        End Try
    End Function


    ''' <summary>
    ''' Returns False when no worksheet could be produced, for example because the project is
    ''' Nothing.
    ''' </summary>
    Public Shared Function DocumentInWD(_xlApp As Excel.Application, myProject As IProject, testMode As Boolean) As Boolean
        Dim xlSheet = DocumentInXL(_xlApp, myProject, False)

        If xlSheet Is Nothing Then Return False

        Return WordLateBinding.ExcelRangeToWord(xlSheet)

    End Function


    ''' <summary>
    ''' Row 1 holds bold headers, and data starts at row 2. After the loop, tRow is one past the
    ''' last data row.
    ''' </summary>
    Public Shared Function DocumentInXL(_xlApp As Excel.Application, myVariables As IProject, testMode As Boolean) As Excel.Worksheet
        If myVariables Is Nothing Then Return Nothing
        Dim tRow As Integer = 2

        ' The calculation mode is read before it is switched to manual, so the user's setting can
        ' be restored at the end, also when the export fails.
        Dim oldCalcState As XlCalculation = _xlApp.Calculation
        screenUpdatingAndCalculationOn(_xlApp, False, Nothing)
        Try
            Dim activeXLS As Excel.Worksheet

            ' Sheets cannot be added to a workbook with a protected structure, so a new workbook
            ' is opened instead.
            If _xlApp.ActiveWorkbook.ProtectStructure Then
                activeXLS = _xlApp.Workbooks.Add.ActiveSheet
            Else
                activeXLS = _xlApp.ActiveWorkbook.Worksheets.Add
            End If


            With activeXLS

                ' Passes the sheet's own workbook, which may be the newly created one.
                .Name = getUnusedWorksheetName("Documentation", activeXLS.Parent)

                With .Cells(1, 1)
                    .Value = "Group"
                    .Font.Bold = True
                End With

                With .Cells(1, 2)
                    .Value = "Variable name"
                    .Font.Bold = True
                End With

                With .Cells(1, 3)
                    .Value = "Formula/ Value"
                    .Font.Bold = True
                End With

                With .Cells(1, 4)
                    .Value = "Units"
                    .Font.Bold = True
                End With

                Dim shortFormat As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern

                Dim tUnit As IUnit

                For Each tVariable In myVariables.EquationNodes

                    If variableShouldBeDocumented(tVariable) Then

                        .Cells(tRow, 1).Value = tVariable.Group.Name
                        .Cells(tRow, 2).Value = tVariable.Name

                        .Cells(tRow, 3).Value = tVariable.EquationDRATAREXInternal

                        ' Date variables use the current culture's short date pattern, so the date
                        ' in column 3 displays in the user's locale.
                        If tVariable.IsDate Then
                            .Cells(tRow, 3).NumberFormat = shortFormat
                        End If

                        tUnit = tVariable.Units

                        If tUnit Is Nothing Then
                            .Cells(tRow, 4).Value = ""
                        Else
                            .Cells(tRow, 4).Value = tUnit.ExternalRepresentation
                        End If

                        tRow += 1

                    End If

                Next

                With .Cells(1, 1)
                    ' With 3 documented variables, tRow is 5, so the range A1:D5 covers the
                    ' header, the 3 data rows and one empty row after them.
                    .Resize(tRow, 4).EntireColumn.AutoFit()
                    ' Rows below the header row are sorted by the Group column.
                    .Resize(tRow, 4).Sort(.Resize(tRow, 1), XlSortOrder.xlAscending, Header:=XlYesNoGuess.xlYes)
                End With

                Dim tCol As Integer

                ' AutoFit can make a column very wide for long formulas, so each of the four
                ' columns is cut back to 100. All four columns are also left-aligned.
                For tCol = 1 To 4
                    If CDbl(.Cells(1, tCol).ColumnWidth) > _maxColumnWidth Then
                        .Cells(1, tCol).EntireColumn.ColumnWidth = _maxColumnWidth
                    End If
                    .Cells(1, tCol).EntireColumn.HorizontalAlignment = XlHAlign.xlHAlignLeft
                Next

            End With

            Return activeXLS
        Finally
            ' Runs even when the export throws, so the user's screen updating and calculation mode
            ' are always restored.
            screenUpdatingAndCalculationOn(_xlApp, True, oldCalcState)
        End Try

    End Function


    ''' <summary>
    ''' Tries "Documentation", then "Documentation_1", "Documentation_2" and so on. A lookup of a
    ''' missing sheet throws, which marks the name as free. Any other exception also counts as free.
    ''' </summary>
    Private Shared Function getUnusedWorksheetName(baseName As String, parent As Workbook) As String

        Dim sheetNameIsUnused As Boolean
        Dim iName As Integer = 0
        Dim worksheetName As String

        Do
            If iName = 0 Then
                worksheetName = baseName
            Else
                worksheetName = baseName & "_" & iName
            End If

            Try
                Dim dummy As Worksheet = parent.Worksheets(worksheetName)
                sheetNameIsUnused = False
            Catch ex As Exception
                sheetNameIsUnused = True
            End Try

            iName += 1
        Loop While Not sheetNameIsUnused

        Return worksheetName
    End Function


    ''' <summary>
    ''' Returns an empty string when the property is missing, its value is Nothing, or any step
    ''' throws. Only a Nothing workbook raises an exception to the caller.
    ''' </summary>
    Private Shared Function GetProperty(xlFile As Workbook, propertyName As String) As String

        If xlFile Is Nothing Then Throw New ArgumentNullException(NameOf(xlFile))

        Try

            Dim fileProperties As Object = xlFile.BuiltinDocumentProperties
            If fileProperties Is Nothing Then
                'We should never get here unless changes in our file format or changes to Excel breaks something.
                Telemetry.SubmitIssue("Could not create properties of Excel", Nothing)
                Return String.Empty
            End If

            'This fix allows us to write (most) doubles the way we want.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")

            Dim docProperty As Object = ExistsDocProp(propertyName, fileProperties)

            If docProperty IsNot Nothing Then
                ' The COM property object is read through late-bound reflection, and Value is
                ' fetched by name.
                Dim propertyValue As Object = docProperty.GetType().InvokeMember("Value", Reflection.BindingFlags.GetProperty, Nothing, docProperty, Array.Empty(Of Object))
                Dim returnValue As String = String.Empty
                If propertyValue IsNot Nothing Then returnValue = propertyValue.ToString
                Return returnValue
            Else
                'The property does not exist. We should however always be able to put it there.
                'Issue needs investigation
                Telemetry.SubmitIssue("Could not find the " & propertyName & " property in Excel", Nothing)
                Return String.Empty
            End If

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function


    ''' <summary>
    ''' Walks the collection from 1 to Count, as COM collections are 1-based. Names are compared
    ''' case-insensitively, the first match is returned, and Nothing is returned when no name
    ''' matches.
    ''' </summary>
    Private Shared Function ExistsDocProp(ByVal propName As String, ByVal props As Object) As Object

        'This fix allows us to write (most) doubles the way we want.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")

        'This is an unfortunate way to deal with document properties, but we don't control the excel api
        'in this project
        Dim propsType As Type = props.GetType

        Dim propertyObject As Object = Nothing

        Dim propertyCount As Integer = CType(propsType.InvokeMember("Count", Reflection.BindingFlags.GetProperty, Nothing, props, Array.Empty(Of Object)), Integer)
        For i As Integer = 1 To propertyCount
            propertyObject = propsType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, props, New Object() {i})

            Dim propertyName As Object = propsType.InvokeMember("Name", Reflection.BindingFlags.GetProperty, Nothing, propertyObject, Array.Empty(Of Object))
            If propName.ToLower() = propertyName.ToString().ToLower Then Return propertyObject
        Next

        Return Nothing

    End Function


End Class
