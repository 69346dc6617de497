Imports ModelMakerEngine

''' <summary>
''' Documents a small model in Excel, Word and PowerPoint, then prints what Excel and Word hold.
''' </summary>
Module Program

    Sub Main(args As String())
        ' FilePath holds a plain title here, not a path on disk.
        Dim model As New Project With {.FilePath = "Example model"}
        Dim revenue = model.AddGroup("Revenue")
        Dim costs = model.AddGroup("Costs")
        Dim balance = model.AddGroup("Balance sheet")
        AddItem(model, costs, "Wages", "12000", "$")
        AddItem(model, revenue, "Price", "12.5", "$/unit")
        AddItem(model, revenue, "Volume", "1000", "units")
        AddItem(model, revenue, "Sales", "[Price] * [Volume]", "$")
        AddItem(model, costs, "Profit", "[Sales] - [Wages]", "$")
        ' The terms multiplied by 0 leave the value unchanged and only add references to every
        ' other item. With Sales 12500 and Wages 12000 the margin is 500 / 12500 * 100 = 4.
        AddItem(model, costs, "Margin", "IF([Sales] > 0, ([Sales] - [Wages]) / [Sales], 0) * 100 + 0 * ([Price] + [Volume] + [Wages] + [Sales] - [Wages]) + 0 * ([Sales] - [Profit] - [Price])", "%")
        ' The number is stored as the formula, and IsDate flags the item as a date.
        AddItem(model, revenue, "Launch date", "43831", Nothing).IsDate = True
        Dim cash = model.AddNewBalance()
        ' The opening balance sits in its own Balance sheet group.
        cash.Name = "Cash opening" : cash.Group = balance : cash.EquationLocal = "500" : cash.IsOpeningBalance = True

        Dim xl As New NetOffice.ExcelApi.Application
        ' A workbook is opened first so Excel has an active workbook, which is read back after the
        ' Word step.
        xl.Workbooks.Add()

        Dim sheet = Documenter.DocumentInXL(xl, model, False)
        Console.WriteLine("DocumentInXL wrote sheet '" & sheet.Name & "':")
        ' Prints every used row with its cells' shown text, and marks bold cells with *.
        For Each row As NetOffice.ExcelApi.Range In sheet.UsedRange.Rows
            Console.WriteLine("  " & String.Join(" | ", row.Cells.Cast(Of NetOffice.ExcelApi.Range)().Select(Function(c) c.Text & If(CBool(c.Font.Bold), "*", ""))))
        Next
        ' Reads the widths of the first four columns.
        Console.WriteLine("  column widths: " & String.Join(", ", Enumerable.Range(1, 4).Select(Function(c) CDbl(sheet.Cells(1, c).ColumnWidth).ToString("0.#"))))

        Console.WriteLine("DocumentInWD: " & Documenter.DocumentInWD(xl, model, False))
        Console.WriteLine("Excel now holds sheets: " & String.Join(", ", xl.ActiveWorkbook.Worksheets.Cast(Of NetOffice.ExcelApi.Worksheet)().Select(Function(s) s.Name)))

        ' Word keeps running with what it was left showing, so a new Application attaches to it.
        Dim word As New NetOffice.WordApi.Application
        Console.WriteLine("Word (visible " & word.Visible & ") holds " & word.Documents.Count & " document(s)")
        For Each doc As NetOffice.WordApi.Document In word.Documents
            ' Reads the first table of each document, so a document without a table would stop the
            ' loop.
            Dim tab = doc.Tables(1)
            Console.WriteLine("  " & doc.Name & ": " & doc.PageSetup.Orientation.ToString & ", space after " & doc.Range.ParagraphFormat.SpaceAfter &
                              ", table " & tab.Rows.Count & "x" & tab.Columns.Count & " at " & tab.PreferredWidth & "% width, top border " &
                              tab.Borders(NetOffice.WordApi.Enums.WdBorderType.wdBorderTop).LineStyle.ToString)
            For r = 1 To tab.Rows.Count
                Console.WriteLine("    " & String.Join(" | ", Enumerable.Range(1, tab.Columns.Count).Select(Function(c) tab.Cell(r, c).Range.Text)))
            Next
        Next

        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        For Each template In {"OneSlideTemplate.pptx", "TwoSlideTemplate.pptx"}
            ' Runs once per template. An empty message means the slides were written, and any
            ' other text is printed as it comes.
            Dim message = Documenter.DocumentInPowerPoint(model, IO.Path.Combine(folder, template), New ModelMaker.DiagramValidator, False)
            Console.WriteLine("DocumentInPowerPoint(" & template & "): " & If(message = "", "done", message))
        Next
        ' Word and Excel are quit at the end.
        word.Quit()
        xl.Quit()
    End Sub

    ''' <summary>
    ''' Adds a variable with its name, group and formula. Units stay unset when Nothing is passed.
    ''' </summary>
    Private Function AddItem(model As Project, group As IGroupNode, name As String, formula As String, units As String) As IEquationNode
        Dim item = model.AddNewVariable()
        item.Name = name
        item.Group = group
        item.EquationLocal = formula
        If units IsNot Nothing Then item.Units = New Unit(units)
        Return item
    End Function

End Module
