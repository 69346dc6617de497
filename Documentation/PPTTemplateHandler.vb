' Builds PowerPoint documentation slides for equation nodes by copying a template slide and
' filling its named text boxes and SmartArt diagram, then turns the diagram's child labels into
' hyperlinks to other slides. PopulateSlideFromTemplate handles one node: it duplicates the
' template, writes the name, equation and units, grows or trims the SmartArt tree to match the
' node's children down to MaxTreeDepth, and shrinks overlapping text. Each generated slide is
' named after its node, and AddLinks later matches diagram labels against those slide names, so it
' has to run after every slide has been generated. MaxTreeDepth and IncludeInputs are shared
' settings read on every population.
Imports ModelMakerEngine
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint

Class PPTTemplateHandler

    ''' <summary>
    ''' Shape names the template slide must contain; lookups compare them exactly with each shape's
    ''' Name, and a template missing any of the three text boxes or the diagram produces no slide.
    ''' </summary>
    Private Const UnitBoxName = "Units"
    Private Const NameBoxName = "Name"
    Private Const EquationBoxName = "Equation"
    Private Const EquationDiagramName = "EquationDiagram"

    ''' <summary>
    ''' Number of SmartArt levels filled below the root node; the default of 2 fills children and
    ''' grandchildren, and template nodes deeper than that are left as they are.
    ''' </summary>
    Private Shared _maxTreeDepth As Integer = 2
    Private Shared _includeInputs As Boolean = False

    Friend Shared Property MaxTreeDepth As Integer
        Get
            Return _maxTreeDepth
        End Get
        Set(value As Integer)
            ' Zero or negative depths are rejected, so addChildNodes processes at least the root's
            ' direct children.
            If value <= 0 Then Throw New ArgumentOutOfRangeException("Value cannot be " & value)
            _maxTreeDepth = value
        End Set
    End Property

    ''' <summary>
    ''' When False, input and placeholder nodes get no slide at all.
    ''' </summary>
    Friend Shared Property IncludeInputs As Boolean
        Get
            Return _includeInputs
        End Get
        Set(value As Boolean)
            _includeInputs = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the new slide, or Nothing when IncludeInputs skips the node or the copied template
    ''' lacks a required shape; only the copy is edited, never the template.
    ''' </summary>
    Friend Shared Function PopulateSlideFromTemplate(templateSlide As PowerPoint.Slide, pVar As IEquationNode) As PowerPoint.Slide

        If templateSlide Is Nothing Then Throw New ArgumentNullException("templateSlide")
        If pVar Is Nothing Then Throw New ArgumentNullException("pVar")

        If Not IncludeInputs Then
            If pVar.IsInput OrElse pVar.IsPlaceholder Then Return Nothing
        End If

        ' Duplicate returns a slide range, and its first item is the copy that all later edits
        ' target.
        Dim outSlide As PowerPoint.Slide = templateSlide.Duplicate()(1)

        Dim eqnTextObj As TextFrame = getTextBoxOfName(outSlide, EquationBoxName)
        Dim nameTextObj As TextFrame = getTextBoxOfName(outSlide, NameBoxName)
        Dim unitTextObj As TextFrame = getTextBoxOfName(outSlide, UnitBoxName)
        Dim eqnSmartArt As Microsoft.Office.Interop.PowerPoint.Shape = getSmartArt(outSlide, EquationDiagramName)

        ' Deleting the copy keeps a half-built slide out of the presentation when the template is
        ' incomplete.
        If eqnTextObj Is Nothing OrElse nameTextObj Is Nothing OrElse unitTextObj Is Nothing OrElse eqnSmartArt Is Nothing Then
            outSlide.Delete()
            Return Nothing
        End If

        ' Numeric equation text on a date node is read as an OLE Automation date serial, so a
        ' value such as "2.5" is shown as a short date in the current culture instead of the raw
        ' number.
        If IsNumeric(pVar.EquationDRATAREXInternal) AndAlso pVar.IsDate Then
            Dim DateFromOADate As Date = Date.FromOADate(Double.Parse(pVar.EquationDRATAREXInternal))
            eqnTextObj.TextRange.Text = DateFromOADate.ToShortDateString
        Else
            eqnTextObj.TextRange.Text = pVar.EquationDRATAREXInternal
        End If

        nameTextObj.TextRange.Text = pVar.Name
        ' Units are written only when present; otherwise the template's unit text stays in place.
        If pVar.Units Is Nothing = False Then unitTextObj.TextRange.Text = pVar.Units.ExternalRepresentation()

        ' GetSlideIDandIndex later matches diagram labels against this name, and getListOfChildren
        ' uses it to leave out the root label.
        outSlide.Name = pVar.Name

        ' A Nothing result means the tree could not be built fully; the slide is still returned.
        Dim addedArt As SmartArt = addSmartArt(eqnSmartArt, pVar)
        If addedArt Is Nothing Then
            MsgBox("There was a problem accessing PowerPoint, and the documentation may be incomplete. We recommend saving your model, then rebooting your PC.", MsgBoxStyle.OkOnly, "Openbox")
        End If

        ' The equation box is shrunk away from the diagram first, so the name box is checked
        ' against the equation box after that resizing.
        Dim EqShape As Microsoft.Office.Interop.PowerPoint.Shape = getShape(outSlide, EquationBoxName)
        ShrinkTextIfVerticalOverlap(EqShape, eqnSmartArt)
        ShrinkTextIfVerticalOverlap(getShape(outSlide, NameBoxName), EqShape)

        Return outSlide

    End Function

    ''' <summary>
    ''' Adds hyperlinks on each slide that has the named SmartArt diagram; slides without it are
    ''' skipped.
    ''' </summary>
    Public Shared Sub AddLinks(pres As PowerPoint.Presentation)
        For Each ppSlide As PowerPoint.Slide In pres.Slides
            addlinksToSlide(pres, ppSlide)
        Next
    End Sub

    Private Shared Sub addlinksToSlide(pres As PowerPoint.Presentation, pSlide As PowerPoint.Slide)

        Dim eqnSmartArt As Microsoft.Office.Interop.PowerPoint.Shape = getSmartArt(pSlide, EquationDiagramName)
        If eqnSmartArt Is Nothing Then Exit Sub '-> Nothing to work with

        Dim grpShapes As PowerPoint.GroupShapes = eqnSmartArt.GroupItems()
        If grpShapes.Count <= 1 Then Exit Sub '-> Can have only 1 item in smart art graphic - that's how it is! Probably empty node graph.

        addLinksAndConvertToShapes(pres, pSlide, grpShapes, eqnSmartArt)

    End Sub

    Private Shared Sub addLinksAndConvertToShapes(pres As PowerPoint.Presentation,
                                                  pslide As PowerPoint.Slide,
                                                  grpShapes As PowerPoint.GroupShapes,
                                                  eqnSmartArt As PowerPoint.Shape)

        ' All child labels are gathered before any link is set; the slide is then selected and the
        ' matching items linked.
        Dim lstChildren As List(Of String) = getListOfChildren(pslide, grpShapes)
        pslide.Select()
        convertSmartArtToShapes(pres, lstChildren, eqnSmartArt)

    End Sub

    ''' <summary>
    ''' Collects the non-empty text of each diagram item except the one equal to the slide's own
    ''' name, which is the root label; duplicate labels are kept.
    ''' </summary>
    Private Shared Function getListOfChildren(pSlide As Slide, grpShapes As GroupShapes) As List(Of String)

        Dim outLst As New List(Of String)

        'First, identify the list of the child shapes.
        For Each pShape As Microsoft.Office.Interop.PowerPoint.Shape In grpShapes
            If String.IsNullOrEmpty(pShape.TextFrame.TextRange.Text) = False _
                    AndAlso pSlide.Name <> pShape.TextFrame.TextRange.Text Then outLst.Add(pShape.TextFrame.TextRange.Text)
        Next

        Return outLst

    End Function

    ''' <summary>
    ''' For each diagram item whose text is a collected child label and also the name of some slide,
    ''' sets a click action on the item's text that jumps to that slide.
    ''' </summary>
    Private Shared Sub convertSmartArtToShapes(pres As PowerPoint.Presentation,
                                               lstChildren As List(Of String),
                                               eqnSmartArt As PowerPoint.Shape)

        With eqnSmartArt
            For Each pShape As PowerPoint.Shape In .GroupItems
                ' Reading through PPTTrier retries COM failures without asking the user; a failed
                ' read gives Nothing or an empty string, and both are skipped.
                Dim shapeTxt As String = PPTTrier.tryPPTFunction(Function() pShape.TextFrame.TextRange.Text, False)
                If String.IsNullOrEmpty(shapeTxt) = False AndAlso lstChildren.Contains(shapeTxt) Then
                    Dim pptID_idx As KeyValuePair(Of String, String) = GetSlideIDandIndex(pres, shapeTxt)
                    If pptID_idx.Key IsNot Nothing Then
                        Dim actionSetting As PowerPoint.ActionSetting = pShape.TextFrame.TextRange.ActionSettings(PowerPoint.PpMouseActivation.ppMouseClick)
                        actionSetting.Action = PpActionType.ppActionHyperlink
                        ' The sub-address is the slide ID and then the slide index, each followed
                        ' by a comma.
                        actionSetting.Hyperlink.SubAddress = String.Format("{0},{1},", pptID_idx.Key, pptID_idx.Value)
                    End If
                End If
            Next
        End With

    End Sub

    ''' <summary>
    ''' Returns the ID and index, as text, of the first slide whose name equals the label; when none
    ''' matches, the default pair with a Nothing key comes back, which the caller tests before
    ''' linking.
    ''' </summary>
    Private Shared Function GetSlideIDandIndex(pres As Presentation, slideName As String) As KeyValuePair(Of String, String)
        For Each PPslide As PowerPoint.Slide In pres.Slides
            If PPslide.Name = slideName Then Return New KeyValuePair(Of String, String)(PPslide.SlideID, PPslide.SlideIndex)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Lowers the font by 2 points per step while the shapes overlap vertically, for at most 7
    ''' steps, stopping once the size is 11 or less; the floor is checked after shrinking, so
    ''' 20-point text that keeps overlapping ends at 10 after five steps.
    ''' </summary>
    Private Shared Sub ShrinkTextIfVerticalOverlap(shapeToShrink As PowerPoint.Shape, shapeToCheck As PowerPoint.Shape)

        'Fine tune the text height to see if it works.
        Dim tries As Integer = 0
        Dim overlaps As Boolean = ShapesVerticalOverlap(shapeToShrink, shapeToCheck)
        Do While tries < 7 And overlaps
            shapeToShrink.TextFrame.TextRange.Font.Size = shapeToShrink.TextFrame.TextRange.Font.Size - 2
            overlaps = ShapesVerticalOverlap(shapeToShrink, shapeToCheck)
            tries += 1
            If shapeToShrink.TextFrame.TextRange.Font.Size <= 11 Then Exit Do
        Loop

    End Sub

    ''' <summary>
    ''' Only vertical extents decide: shape 1 overlaps when its top lies strictly inside shape 2, or
    ''' when it starts above shape 2 and reaches below shape 2's top. For example, tops 100 and 120
    ''' with shape 1 height 50 give bottom 150 &gt; 120, so True; equal tops give False because both
    ''' tests are strict.
    ''' </summary>
    Private Shared Function ShapesVerticalOverlap(ByVal oSh1 As PowerPoint.Shape, ByVal oSh2 As PowerPoint.Shape) As Boolean
        Dim L1, R1, W1, T1, B1 As Single
        Dim L2, R2, W2, T2, B2 As Single
        With oSh1
            L1 = .Left
            R1 = .Left + .Width
            W1 = .Width
            T1 = .Top
            B1 = .Top + .Height
        End With
        With oSh2
            L2 = .Left
            R2 = .Left + .Width
            W2 = .Width
            T2 = .Top
            B2 = .Top + .Height
        End With
        Dim verticalOverlap As Boolean
        If T1 > T2 AndAlso T1 < B2 Then verticalOverlap = True
        If T1 < T2 AndAlso B1 > T2 Then verticalOverlap = True

        Return verticalOverlap
    End Function

    ''' <summary>
    ''' Writes the node's name into the first SmartArt node and builds its children from depth 1; a
    ''' COM failure while building is shown to the user and the partly filled SmartArt is still
    ''' returned.
    ''' </summary>
    Private Shared Function addSmartArt(artLayoutShape As PowerPoint.Shape, ArtText As ISmartNode) As SmartArt
        If artLayoutShape.HasSmartArt <> MsoTriState.msoTrue Then Throw New ArgumentException()
        If artLayoutShape.HasSmartArt <> MsoTriState.msoTrue Then Return Nothing

        Dim sa As SmartArt = artLayoutShape.SmartArt

        sa.AllNodes(1).TextFrame2.TextRange.Text = ArtText.Name

        Dim depth As Integer = 1

        Try
            If Not addChildNodes(sa.AllNodes(1), ArtText, depth) Then Return Nothing
        Catch ex As System.Runtime.InteropServices.COMException
            MsgBox("There was a problem accessing PowerPoint. Please try again. If the problem persists, we recommend rebooting your PC.")
        End Try

        Return sa

    End Function

    ''' <summary>
    ''' Removes children one at a time, always taking the first, until the count reaches zero.
    ''' </summary>
    Private Shared Sub removeAllSmartArtChildren(mummyNode As SmartArtNode)
        If mummyNode.Nodes.Count Then
            Do
                deleteNodeAndChildren(mummyNode.Nodes(1))
            Loop Until mummyNode.Nodes.Count = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Deletes depth-first: the subtree below a node is emptied before the node itself is deleted.
    ''' </summary>
    Private Shared Sub deleteNodeAndChildren(nodeToDelete As SmartArtNode)
        nodeToDelete.TextFrame2.TextRange.Text = "Marked for deletion"
        If nodeToDelete.Nodes.Count > 0 Then
            Do
                deleteNodeAndChildren(nodeToDelete.Nodes(1))
            Loop Until nodeToDelete.Nodes.Count = Nothing
        End If
        nodeToDelete.Delete()
    End Sub

    ''' <summary>
    ''' Makes baseNode's SmartArt children match textTree's children in number and text, then
    ''' recurses one level deeper; above MaxTreeDepth it returns without changing anything, and a
    ''' node with no children or an empty list has all its SmartArt children removed.
    ''' </summary>
    Private Shared Function addChildNodes(baseNode As SmartArtNode, textTree As ISmartNode, currDepth As Integer) As Boolean

        If currDepth > MaxTreeDepth Then Return True

        If textTree.Children Is Nothing Then
            removeAllSmartArtChildren(baseNode)
            Return True
        End If

        Dim existingNodeCount As Integer = baseNode.Nodes.Count
        Dim requiredNodeCount As Integer = textTree.Children.Count

        If requiredNodeCount = 0 Then
            removeAllSmartArtChildren(baseNode)
            Return True
        End If

        If existingNodeCount < requiredNodeCount Then 'Add new nodes
            ' Nodes are appended until the counts match; a failed add is reported and ends adding,
            ' leaving fewer nodes than children.
            For i = 1 To requiredNodeCount - existingNodeCount
                If tryToAddNode(baseNode _
                                , MsoSmartArtNodePosition.msoSmartArtNodeBelow _
                                , MsoSmartArtNodeType.msoSmartArtNodeTypeDefault
                                ) = False Then
                    Telemetry.SubmitIssue("Could not add node to smart art, level " & currDepth & " item name " & textTree.Name, Nothing)
                    Exit For
                End If
            Next

        End If

        If existingNodeCount > requiredNodeCount Then 'Delete extra nodes
            ' Deleting from the last index down keeps lower indices valid; with 5 existing and 3
            ' required nodes, Nodes(5) and then Nodes(4) are removed.
            For i = existingNodeCount To requiredNodeCount + 1 Step -1
                deleteNodeAndChildren(baseNode.Nodes(i))
            Next
        End If

        ' After a failed add the counts can differ; the fill loop below follows the actual node
        ' count, so children without a node get no label.
        If baseNode.Nodes.Count <> textTree.Children.Count Then Telemetry.SubmitIssue("Different number of nodes for " & textTree.Name, Nothing)

        ' SmartArt nodes are 1-based while Children is 0-based, hence the i + 1 offset.
        For i = 0 To baseNode.Nodes.Count - 1
            baseNode.Nodes(i + 1).TextFrame2.TextRange.Text = textTree.Children(i).Name
            If addChildNodes(baseNode.Nodes(i + 1), textTree.Children(i), currDepth + 1) = False Then Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' An ArgumentException from AddNode is reported and turned into False instead of being thrown.
    ''' </summary>
    Private Shared Function tryToAddNode(baseNode As SmartArtNode, position As MsoSmartArtNodePosition,
                                         nodeType As MsoSmartArtNodeType) As Boolean
        Try
            baseNode.AddNode(position, nodeType)
            Return True
        Catch ex As ArgumentException
            Telemetry.SubmitIssue(ex.Message, Nothing)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the text frame of the first shape that has one and carries the given name, or
    ''' Nothing.
    ''' </summary>
    Private Shared Function getTextBoxOfName(pSlide As PowerPoint.Slide, boxName As String) As TextFrame
        For Each pShape As Microsoft.Office.Interop.PowerPoint.Shape In pSlide.Shapes
            If pShape.HasTextFrame AndAlso pShape.Name = boxName Then
                Return pShape.TextFrame
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first shape that has SmartArt and the given name, or Nothing.
    ''' </summary>
    Private Shared Function getSmartArt(pSlide As PowerPoint.Slide, artName As String) As Microsoft.Office.Interop.PowerPoint.Shape
        For Each pShape As PowerPoint.Shape In pSlide.Shapes
            If pShape.HasSmartArt AndAlso pShape.Name = artName Then Return pShape
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches any shape by name; an error while walking the shapes is reported and Nothing is
    ''' returned.
    ''' </summary>
    Private Shared Function getShape(pSlide As PowerPoint.Slide, shapeName As String) As PowerPoint.Shape

        Try
            For Each pShape As PowerPoint.Shape In pSlide.Shapes
                If pShape.Name = shapeName Then Return pShape
            Next
        Catch ex As Exception
            Telemetry.SubmitException(ex, Nothing)
        End Try

        Return Nothing

    End Function

End Class
