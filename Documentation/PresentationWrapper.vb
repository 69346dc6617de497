' Opens a PowerPoint template in a new PowerPoint instance and uses its single slide as the
' template for a generated presentation. The constructor must succeed first: it sets the
' ConnectedToPPT flag, and most members use _pres or _pptApp without checking for Nothing. Callers
' then add sections, section header slides and a key/value title table to that presentation. The
' Visible setter minimizes, restores and enables or disables the PowerPoint window through user32
' EnableWindow.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports Exceptionless

Public Class PresentationWrapper
    Private _pptOK As Boolean
    Private _pres As PowerPoint.Presentation
    Private _pptApp As PowerPoint.Application
    Private _templateSlide As PowerPoint.Slide

    Public Sub New(ByVal pptTemplateFile As String)
        Try
            _pptApp = New PowerPoint.Application
            ' The three msoTrue arguments open the file read-only, as an untitled copy, and with a
            ' window.
            _pres = _pptApp.Presentations.Open(pptTemplateFile, MsoTriState.msoTrue, MsoTriState.msoTrue, _
                                              MsoTriState.msoTrue)
            ' Any slide count other than one is treated as an open failure. The exception is
            ' caught below, which closes what was opened and leaves _pptOK False.
            If _pres.Slides.Count = 1 Then
                _templateSlide = _pres.Slides(1)
            Else
                Throw New ArgumentException
            End If
            _pptOK = True
        Catch ex As Exception
            ' If Open itself threw, _pres is still Nothing, so only Quit runs.
            If _pres IsNot Nothing Then _pres.Close()
            If _pptApp IsNot Nothing Then _pptApp.Quit()
            _pptOK = False
        End Try
    End Sub

    Public Sub InsertSection(position As Integer, text As String)
        ' The new section starts at the 1-based slide index given by position.
        _pres.SectionProperties.AddBeforeSlide(position, text)
    End Sub

    ' In a blank presentation, inserting at the 1 position generates an error - "can't use immediate window functions with blank presentations"
    Public Sub InsertSection(text As String)
        _pres.SectionProperties.AddSection(1, text)
    End Sub

    ''' <summary>
    ''' These are ribbon command ids, and each runs only when PowerPoint reports it enabled. Any
    ''' failure is sent to Exceptionless instead of reaching the caller.
    ''' </summary>
    Public Sub CollapseAllSections(collapse As Boolean)
        Try
            If collapse Then
                If _pptApp.CommandBars.GetEnabledMso("SectionCollapseAll") Then
                    _pptApp.CommandBars.ExecuteMso("SectionCollapseAll")
                End If
            Else
                If _pptApp.CommandBars.GetEnabledMso("SectionExpandAll") Then
                    _pptApp.CommandBars.ExecuteMso("SectionExpandAll")
                End If
            End If
        Catch ex As Exception
            ExceptionlessClient.Default.SubmitException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Compares every slide's Name with the VB string = operator. Returns False when no
    ''' presentation was opened.
    ''' </summary>
    Friend Function HasSlideOfName(variableName As String) As Boolean
        If _pres Is Nothing Then Return False

        Dim sls = _pres.Slides
        Dim foundSlide As Boolean = False

        For i As Integer = 1 To sls.Count
            If sls.Item(i).Name = variableName Then
                foundSlide = True
            End If
        Next

        Return foundSlide
    End Function

    Public ReadOnly Property ConnectedToPPT() As Boolean
        Get
            Return _pptOK
        End Get
    End Property

    Friend ReadOnly Property TemplateSlide() As PowerPoint.Slide
        Get
            Return _templateSlide
        End Get
    End Property

    Public Function InsertSectionSlide(SectionText As String) As PowerPoint.Slide
        ' Position 1 puts the section slide before every existing slide.
        Return InsertSectionSlide(1, SectionText)
    End Function

    Public Function InsertSectionSlide(position As Integer, SectionText As String) As PowerPoint.Slide
        ' The heading text goes into the new slide's first shape.
        Dim sld As PowerPoint.Slide = _pres.Slides.Add(position, PowerPoint.PpSlideLayout.ppLayoutSectionHeader)
        sld.Shapes(1).TextFrame.TextRange.Text = SectionText
        Return sld
    End Function

    Public Function InsertTitleSlide(titleText As Dictionary(Of String, String)) As PowerPoint.Slide
        ' Reuses whatever slide is currently first. Earlier inserts at position 1 push the
        ' template slide further down.
        Dim sld As PowerPoint.Slide = _pres.Slides(1)
        ' Deletes from the last shape down to shape 2, because each delete renumbers the shapes
        ' after it. Only shape 1 survives.
        For i As Integer = sld.Shapes.Count To 2 Step -1
            sld.Shapes(i).Delete()
        Next
        Dim shpSubTitle As PowerPoint.Shape = sld.Shapes(1)
        shpSubTitle.TextFrame.TextRange.Text = "Excel source file info"
        ' The table goes 10 points below the kept shape; for example, Top 100 and Height 50 put
        ' the table at 160.
        Dim shpTop As Single = shpSubTitle.Top + shpSubTitle.Height
        ' There is one row per dictionary entry, filled in the dictionary's enumeration order,
        ' with keys in column 1 and values in column 2.
        Dim tableShape = sld.Shapes.AddTable(titleText.Count, 2, shpSubTitle.Left, shpTop + 10, 500, 200)
        Dim currentrow As Integer = 1
        For Each kvp As KeyValuePair(Of String, String) In titleText
            tableShape.Table.Cell(currentrow, 1).Shape.TextFrame.TextRange.Text = kvp.Key
            tableShape.Table.Cell(currentrow, 2).Shape.TextFrame.TextRange.Text = kvp.Value
            currentrow += 1
        Next
        ' No header-row styling; the first column is emphasized instead, so the keys stand out.
        tableShape.Table.FirstRow = False
        tableShape.Table.FirstCol = True
        tableShape.Table.Columns(1).Width = 200
        Return sld
    End Function

    'Lifted from ModelMaker STP Library module.
    Private Sub ResizeAndCenterShape(_pres As PowerPoint.Presentation, ByVal shp As PowerPoint.Shape)
        Dim pptLeft As Single, pptRight As Single, pptTop As Single, pptBottom As Single
        With shp
            pptRight = _pres.PageSetup.SlideWidth
            pptBottom = _pres.PageSetup.SlideHeight
            ' Leaves a 25 point margin on each side; for a 720 by 540 slide the shape becomes 670
            ' by 490 at Left 25 and Top 25.
            .Height = pptBottom - 50
            .Width = pptRight - 50
            .Left = (pptRight - .Width) / 2
            .Top = (pptBottom - .Height) / 2
        End With
    End Sub

    Friend ReadOnly Property SlideCount As Integer
        Get
            ' Read from PowerPoint on every call, so it includes slides added since the
            ' constructor.
            Return _pres.Slides.Count
        End Get
    End Property

    Public ReadOnly Property Presentation As PowerPoint.Presentation
        Get
            Return _pres
        End Get
    End Property

    Public Property Visible() As Boolean
        Get
            ' The setter never changes _pptApp.Visible; it only changes the window state and
            ' whether the window accepts input.
            Return _pptApp.Visible
        End Get
        Set(ByVal value As Boolean)
            If value Then
                EnableWindow(_pptApp.HWND, True)
                _pptApp.WindowState = PowerPoint.PpWindowState.ppWindowNormal
            Else
                EnableWindow(_pptApp.HWND, True)
                ' must be set before invisible
                _pptApp.WindowState = PowerPoint.PpWindowState.ppWindowMinimized

                ' Windows dismisses Modal Form if active, after powerpoint is invisible, despite the usage of ShowDialog
                EnableWindow(_pptApp.HWND, False)
            End If
        End Set
    End Property
    ''' <summary>
    ''' EnableWindow switches mouse and keyboard input to the given window on or off.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function EnableWindow(ByVal hWnd As IntPtr, ByVal bEnable As Boolean) As Boolean
    End Function

End Class
