' Turns one record's attributes into text labels, picks the display threshold for the current map
' extent, projects multipart shapes to screen points, reads attribute values, and holds a few file
' and shape-type helpers for the layer. GetTextSymbolsBasedOnRenderers walks the active label
' renderers, reads record values through GetFieldValue, and clones each template symbol with the
' label text through GetTextSymbol. GetCurrentThresholdBasedOnThresholdUnit measures the extent in
' the layer's ThresholdUnit and returns the first active threshold whose range holds that measure.
' If the layer has no thresholds, it falls back to GetDefaultThreshold, which also reassigns
' ThresholdUnit from mUnit. GetRecordValue fills mDataFields with the DBF field names on its first
' call and resolves custom fields through their link field, and UsingIndex caches its index-file
' check in the same lazy way.
Imports MapSuite.Geometry
Imports System.IO
Imports System.Drawing
Imports MapSuiteDBF
Imports MapSuiteGeoRaster2005
Imports GalriLix.Drawing

Partial Public Class Layer
    Inherits BaseLayer
    Implements IDisposable

#Region "Fields"

#End Region

#Region "Friend Methods"
    ''' <summary>
    ''' Builds the label symbols for one record by passing every renderer in order through each
    ''' renderer-type block below and collecting their output in tempList, which becomes the
    ''' returned array.
    ''' </summary>
    Friend Function GetTextSymbolsBasedOnRenderers(ByVal TextSymbolRenderers As LabelRendererBaseCollection, ByVal RecordNumber As Integer) As TextSymbol()
        Dim tempList As ArrayList = New ArrayList
        For Each tempTextSymbolRenderer As LabelRendererBase In TextSymbolRenderers
            ' Inactive renderers add nothing and cannot clear the list either.
            If tempTextSymbolRenderer.Active Then
                ' An overriding renderer discards what earlier renderers added for this record, so
                ' the result holds only its own output and that of the renderers after it.
                If tempTextSymbolRenderer.OverrideSymbology Then
                    tempList.Clear()
                End If
                ' A type matches by exact class name or by derivation. The blocks are separate Ifs
                ' rather than ElseIf, so every renderer is tested against each block in turn.
                If (GetType(LabelRenderer).Name = tempTextSymbolRenderer.GetType.Name) Or tempTextSymbolRenderer.GetType.IsSubclassOf(GetType(LabelRenderer)) Then
                    Dim tempLabelRenderer As LabelRenderer = CType(tempTextSymbolRenderer, LabelRenderer)
                    ' A missing text field stops the whole call with an exception before any value
                    ' is read.
                    If tempLabelRenderer.TextFieldName = "" Then Throw New Exception("LabelRenderer.TextFieldName is required.")
                    Dim tempLabel As String = GetFieldValue(RecordNumber, tempLabelRenderer.TextFieldName)
                    ' The renderer's symbols are cloned unchanged only when none of the per-record
                    ' style fields are set. If any style field is set, the field-based overload
                    ' builds the symbols instead.
                    If tempLabelRenderer.TextAngleFieldName = "" And tempLabelRenderer.FontSizeFieldName = "" And tempLabelRenderer.FontNameFieldName = "" And tempLabelRenderer.TextAngleFieldName = "" And tempLabelRenderer.FontColorFieldName = "" And tempLabelRenderer.FontStyleFieldName = "" Then
                        For Each tempTextSymbol As TextSymbol In tempLabelRenderer.Symbols
                            tempList.Add(GetTextSymbol(tempTextSymbol, tempLabel))
                        Next
                    Else
                        ' GetFieldBasedTextSymbols returns a new list that is added to everything
                        ' collected so far, including output from earlier renderers.
                        tempList.AddRange(GetFieldBasedTextSymbols(tempLabelRenderer, RecordNumber, tempLabel))
                    End If
                End If
                ' Labels records by value: only LabelValues whose Value equals the record's
                ' FieldName value produce symbols, and the label text comes from TextFieldName.
                If (GetType(LabelValueRenderer).Name = tempTextSymbolRenderer.GetType.Name) Or tempTextSymbolRenderer.GetType.IsSubclassOf(GetType(LabelValueRenderer)) Then
                    Dim tempLabelValueRenderer As LabelValueRenderer = CType(tempTextSymbolRenderer, LabelValueRenderer)
                    If tempLabelValueRenderer.FieldName = "" Then Throw New Exception("LabelValueRenderer.FieldName is required.")
                    Dim tempLabelValue As String = GetFieldValue(RecordNumber, tempLabelValueRenderer.FieldName)
                    If tempLabelValueRenderer.TextAngleFieldName = "" And tempLabelValueRenderer.FontSizeFieldName = "" And tempLabelValueRenderer.FontNameFieldName = "" And tempLabelValueRenderer.TextAngleFieldName = "" And tempLabelValueRenderer.FontColorFieldName = "" And tempLabelValueRenderer.FontStyleFieldName = "" Then
                        For Each tempLabelValueRendererValue As LabelValueRenderer.LabelValue In tempLabelValueRenderer.LabelValues
                            ' The record value is trimmed before the comparison but the LabelValue
                            ' is not, so a field holding "  A " matches a Value of "A". Every
                            ' matching entry adds its symbols, not only the first.
                            If tempLabelValueRendererValue.Value = tempLabelValue.Trim Then

                                ' The displayed text is read from TextFieldName, not from
                                ' FieldName, which decides only which entry applies.
                                Dim tempTextField As String = GetFieldValue(RecordNumber, tempLabelValueRenderer.TextFieldName)

                                For Each tempTextSymbol As TextSymbol In tempLabelValueRendererValue.TextSymbols
                                    tempList.Add(GetTextSymbol(tempTextSymbol, tempTextField))
                                Next
                            End If
                        Next
                    Else
                        ' Each matching value adds to the list, as in the branch above.
                        For Each tempLabelValueRendererValue As LabelValueRenderer.LabelValue In tempLabelValueRenderer.LabelValues
                            If tempLabelValueRendererValue.Value = tempLabelValue.Trim Then
                                Dim tempTextField As String = GetFieldValue(RecordNumber, tempLabelValueRenderer.TextFieldName)
                                tempList.AddRange(GetFieldBasedTextSymbols(tempLabelValueRenderer, tempLabelValueRendererValue, RecordNumber, tempTextField))
                            End If
                        Next
                    End If

                End If
                ' Labels records by numeric range. The record's FieldName value is compared with
                ' each ClassBreak's BreakValue in collection order, and the first break that
                ' applies supplies the symbols.
                If (GetType(LabelClassBreakRenderer).Name = tempTextSymbolRenderer.GetType.Name) Or tempTextSymbolRenderer.GetType.IsSubclassOf(GetType(LabelClassBreakRenderer)) Then
                    Dim tempLabelClassBreakRenderer As LabelClassBreakRenderer = CType(tempTextSymbolRenderer, LabelClassBreakRenderer)
                    If tempLabelClassBreakRenderer.FieldName = "" Then Throw New Exception("LabelClassBreakRenderer.FieldName needs a valid FieldName")
                    Dim tempValue As String = GetFieldValue(RecordNumber, tempLabelClassBreakRenderer.FieldName)
                    ' Field values are read with the invariant culture, as the file stores them.
                    ' An empty or non-numeric value throws. The error ends the whole call, not
                    ' just this renderer.
                    Dim tempValueAsDouble As Double = Double.Parse(tempValue, Globalization.CultureInfo.InvariantCulture)
                    ' Decided once per renderer so that every break below uses the same
                    ' symbol-building path.
                    Dim usingCustomField As Boolean
                    If tempLabelClassBreakRenderer.TextAngleFieldName = "" And tempLabelClassBreakRenderer.FontSizeFieldName = "" And tempLabelClassBreakRenderer.FontNameFieldName = "" And tempLabelClassBreakRenderer.TextAngleFieldName = "" And tempLabelClassBreakRenderer.FontColorFieldName = "" And tempLabelClassBreakRenderer.FontStyleFieldName = "" Then
                        usingCustomField = False
                    Else
                        usingCustomField = True
                    End If


                    ' Breaks are expected in ascending order, because the loop stops at the first
                    ' break that applies. With exclusive breaks at 10 and 20, a value of 15 fails
                    ' 10 > 15, passes 20 > 15, and takes the BelowBreakTextSymbols of the 20
                    ' break.
                    For Each tempClassBreak As LabelClassBreakRenderer.ClassBreak In tempLabelClassBreakRenderer.ClassBreaks
                        ' The cap is recognised by exact type name only, so a class derived from
                        ' ClassBreakCap is treated as an ordinary break.
                        If tempClassBreak.GetType.Name = GetType(LabelClassBreakRenderer.ClassBreakCap).Name Then
                            Dim tempLabelClassBreakCap As LabelClassBreakRenderer.ClassBreakCap = CType(tempClassBreak, LabelClassBreakRenderer.ClassBreakCap)
                            If tempLabelClassBreakRenderer.BreakValueInclusive = False Then
                                ' In exclusive mode a cap at 100 gives Below symbols for 99.5 and
                                ' Above symbols for 100 or more.
                                If tempLabelClassBreakCap.BreakValue > tempValueAsDouble Then
                                    Dim tempTextFieldValue As String = GetFieldValue(RecordNumber, tempLabelClassBreakRenderer.TextFieldName)
                                    If Not usingCustomField Then
                                        For Each tempTextSymbol As TextSymbol In tempLabelClassBreakCap.BelowBreakTextSymbols
                                            tempList.Add(GetTextSymbol(tempTextSymbol, tempTextFieldValue))
                                        Next
                                    Else
                                        tempList.AddRange(GetFieldBasedTextSymbols(tempLabelClassBreakRenderer, tempLabelClassBreakCap.BelowBreakTextSymbols, RecordNumber, tempTextFieldValue))
                                    End If
                                Else
                                    Dim tempTextFieldValue As String = GetFieldValue(RecordNumber, tempLabelClassBreakRenderer.TextFieldName)
                                    If Not usingCustomField Then

                                        For Each tempTextSymbol As TextSymbol In tempLabelClassBreakCap.AboveBreakTextSymbols
                                            tempList.Add(GetTextSymbol(tempTextSymbol, tempTextFieldValue))
                                        Next
                                    Else
                                        tempList.AddRange(GetFieldBasedTextSymbols(tempLabelClassBreakRenderer, tempLabelClassBreakCap.AboveBreakTextSymbols, RecordNumber, tempTextFieldValue))
                                    End If
                                End If
                            Else
                                ' In inclusive mode the cap's own value counts as below: a cap at
                                ' 100 gives Below symbols for 100 and Above symbols only for
                                ' values greater than 100.
                                If tempLabelClassBreakCap.BreakValue >= tempValueAsDouble Then
                                    Dim tempTextFieldValue As String = GetFieldValue(RecordNumber, tempLabelClassBreakRenderer.TextFieldName)

                                    If Not usingCustomField Then
                                        For Each tempTextSymbol As TextSymbol In tempLabelClassBreakCap.BelowBreakTextSymbols
                                            tempList.Add(GetTextSymbol(tempTextSymbol, tempTextFieldValue))
                                        Next
                                    Else
                                        tempList.AddRange(GetFieldBasedTextSymbols(tempLabelClassBreakRenderer, tempLabelClassBreakCap.BelowBreakTextSymbols, RecordNumber, tempTextFieldValue))
                                    End If
                                Else
                                    Dim tempTextFieldValue As String = GetFieldValue(RecordNumber, tempLabelClassBreakRenderer.TextFieldName)
                                    If Not usingCustomField Then
                                        For Each tempTextSymbol As TextSymbol In tempLabelClassBreakCap.AboveBreakTextSymbols
                                            tempList.Add(GetTextSymbol(tempTextSymbol, tempTextFieldValue))
                                        Next
                                    Else
                                        tempList.AddRange(GetFieldBasedTextSymbols(tempLabelClassBreakRenderer, tempLabelClassBreakCap.AboveBreakTextSymbols, RecordNumber, tempTextFieldValue))
                                    End If
                                End If
                            End If
                            ' Reaching a cap ends the search whichever side matched, so any breaks
                            ' listed after the cap are never considered.
                            Exit For
                        Else
                            If tempLabelClassBreakRenderer.BreakValueInclusive = False Then
                                ' An ordinary break only acts when the value lies below it.
                                ' Otherwise the loop moves on to the next break, and a value above
                                ' every break with no cap produces no label.
                                If tempClassBreak.BreakValue > tempValueAsDouble Then
                                    Dim tempTextFieldValue As String = GetFieldValue(RecordNumber, tempLabelClassBreakRenderer.TextFieldName)
                                    If Not usingCustomField Then
                                        For Each tempTextSymbol As TextSymbol In tempClassBreak.BelowBreakTextSymbols
                                            tempList.Add(GetTextSymbol(tempTextSymbol, tempTextFieldValue))
                                        Next
                                    Else
                                        tempList.AddRange(GetFieldBasedTextSymbols(tempLabelClassBreakRenderer, tempClassBreak.BelowBreakTextSymbols, RecordNumber, tempTextFieldValue))
                                    End If
                                    Exit For
                                End If
                            Else
                                ' Inclusive mode differs only at the boundary: a value of exactly
                                ' 20 takes the 20 break here, but in exclusive mode it passes on
                                ' to the next break.
                                If tempClassBreak.BreakValue >= tempValueAsDouble Then
                                    Dim tempTextFieldValue As String = GetFieldValue(RecordNumber, tempLabelClassBreakRenderer.TextFieldName)
                                    If Not usingCustomField Then
                                        For Each tempTextSymbol As TextSymbol In tempClassBreak.BelowBreakTextSymbols
                                            tempList.Add(GetTextSymbol(tempTextSymbol, tempTextFieldValue))
                                        Next
                                    Else
                                        tempList.AddRange(GetFieldBasedTextSymbols(tempLabelClassBreakRenderer, tempClassBreak.BelowBreakTextSymbols, RecordNumber, tempTextFieldValue))
                                    End If
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If
                ' Labels every record with the renderer's symbols and places the renderer's Icon
                ' on the first symbol produced.
                If (GetType(IconRenderer).Name = tempTextSymbolRenderer.GetType.Name) Or tempTextSymbolRenderer.GetType.IsSubclassOf(GetType(IconRenderer)) Then
                    ' tempCounter is reset on every pass of the renderer loop. The icon goes
                    ' on the first symbol of each IconRenderer handled in this call.
                    Dim tempCounter As Int32 = 0
                    Dim tempLabelIconRenderer As IconRenderer = CType(tempTextSymbolRenderer, IconRenderer)
                    ' The text field is checked before any symbol is built, so a misconfigured
                    ' renderer throws even if it has no symbols.
                    If tempLabelIconRenderer.TextFieldName = "" Then Throw New Exception("IconRenderer.TextFieldName needs a valid FieldName")
                    Dim tempLabelValue As String = GetFieldValue(RecordNumber, tempLabelIconRenderer.TextFieldName)
                    For Each tempTextSymbol As TextSymbol In tempLabelIconRenderer.Symbols
                        Dim tempnewTextsymbol As TextSymbol = GetTextSymbol(tempTextSymbol, tempLabelValue)
                        If tempCounter = 0 Then 'this condition is added for single icon to display. This line can be commented for more (same) icon
                            Dim tempSymbol As PointSymbol = New PointSymbol(tempLabelIconRenderer.Icon)
                            tempnewTextsymbol.PointSymbol = tempSymbol
                        End If
                        tempList.Add(tempnewTextsymbol)
                        tempCounter += 1

                    Next
                End If
                If (GetType(IconValueRenderer).Name = tempTextSymbolRenderer.GetType.Name) Or tempTextSymbolRenderer.GetType.IsSubclassOf(GetType(IconValueRenderer)) Then
                    ' tempCounter counts across every matching IconValue, so only the first
                    ' symbol of the first match gets the icon. It is reset on every pass of
                    ' the renderer loop.
                    Dim tempCounter As Int32 = 0
                    Dim tempLabelIconValueRenderer As IconValueRenderer = CType(tempTextSymbolRenderer, IconValueRenderer)
                    If tempLabelIconValueRenderer.FieldName = "" Then Throw New Exception("IconValueRenderer.FieldName needs a valid FieldName")
                    Dim tempValue As String = GetFieldValue(RecordNumber, tempLabelIconValueRenderer.FieldName)
                    ' A Nothing value skips this renderer quietly, whereas the class-break block
                    ' above throws on an unparsable value.
                    If tempValue IsNot Nothing Then
                        For Each tempIconValue As IconValueRenderer.IconValue In tempLabelIconValueRenderer.IconValues
                            If tempIconValue.Value = tempValue.Trim() Then
                                ' The text field is read only once a value matches. The length
                                ' filter below is inclusive at both ends: with min 1 and max 3,
                                ' "AB" passes, while "ABCD" is skipped and leaves tempCounter
                                ' unchanged, so a later match can still receive the icon.
                                Dim tempTextFieldValue As String = GetFieldValue(RecordNumber, tempLabelIconValueRenderer.TextFieldName)
                                'for condtional point label
                                If tempTextFieldValue.Length >= tempIconValue.TextFieldValueStringLengthMin And tempTextFieldValue.Length <= tempIconValue.TextFieldValueStringLengthMax Then

                                    For Each tempTextSymbol As TextSymbol In tempIconValue.TextSymbols
                                        Dim tempNewTextSymbol As TextSymbol = GetTextSymbol(tempTextSymbol, tempTextFieldValue)
                                        If tempCounter = 0 Then 'this condition is added for single icon to display. This line can be commented for more (same) icon
                                            Dim tempSymbol As PointSymbol = New PointSymbol(tempIconValue.Icon)
                                            tempNewTextSymbol.PointSymbol = tempSymbol
                                        End If
                                        tempList.Add(tempNewTextSymbol)
                                        tempCounter += 1

                                    Next
                                End If
                            End If
                        Next
                    End If

                End If
                ' Hands symbol creation to the renderer: RenderCustomRecord fills an empty
                ' collection for this record, and each symbol in it is then cloned with the text
                ' field value.
                If (GetType(LabelCustomRenderer).Name = tempTextSymbolRenderer.GetType.Name) Or tempTextSymbolRenderer.GetType.IsSubclassOf(GetType(LabelCustomRenderer)) Then
                    Dim tempLabelCustomRenderer As LabelCustomRenderer = CType(tempTextSymbolRenderer, LabelCustomRenderer)
                    Dim tempTextSymbolCollection As TextSymbolCollection = New TextSymbolCollection()

                    ' RenderCustomRecord runs before TextFieldName is validated, so it is called
                    ' even when the check below then throws.
                    tempLabelCustomRenderer.RenderCustomRecord(RecordNumber, Me, tempTextSymbolCollection)

                    If tempLabelCustomRenderer.TextFieldName = "" Then Throw New Exception("TextCustomRenderer.TextFieldName needs a valid FieldName")
                    Dim tempFieldValue As String = GetFieldValue(RecordNumber, tempLabelCustomRenderer.TextFieldName)

                    ' ModifyCustomText receives the record number, the layer and the field value
                    ' before the symbols are cloned, and the value passed to it is the one used as
                    ' label text.
                    tempLabelCustomRenderer.ModifyCustomText(RecordNumber, Me, tempFieldValue)

                    For Each tempTextSymbol As TextSymbol In tempTextSymbolCollection
                        Dim tempNewTextSymbol As TextSymbol = GetTextSymbol(tempTextSymbol, tempFieldValue)
                        tempList.Add(tempNewTextSymbol)

                    Next
                End If
            End If
        Next
        ' An upper bound of Count - 1 gives an empty array when nothing was collected, so callers
        ' receive a zero-length array rather than Nothing.
        Dim textSymbols(tempList.Count - 1) As TextSymbol
        tempList.CopyTo(textSymbols)
        Return textSymbols
    End Function

    ''' <summary>
    ''' Produces the selection label for the given text by cloning each symbol in
    ''' mSelectTextSymbolCollection in order and setting its text.
    ''' </summary>
    Friend Function GetSelecTextSymbols(ByVal LabelText As String) As TextSymbol()
        Dim tempList As ArrayList = New ArrayList
        For Each tempTextSymbol As TextSymbol In mSelectTextSymbolCollection
            tempList.Add(GetTextSymbol(tempTextSymbol, LabelText))
        Next
        Dim textSymbols(tempList.Count - 1) As TextSymbol
        tempList.CopyTo(textSymbols)
        Return textSymbols
    End Function

    ''' <summary>
    ''' Text is assigned on the object returned by Clone rather than on the TextSymbol argument, so
    ''' the renderer's template symbol is not itself given this record's text here.
    ''' </summary>
    Private Function GetTextSymbol(ByVal TextSymbol As TextSymbol, ByVal LabelText As String) As TextSymbol
        Dim tempTextSymbol As TextSymbol = CType(TextSymbol.Clone, TextSymbol)
        tempTextSymbol.Text = LabelText
        Return tempTextSymbol
    End Function

    ''' <summary>
    ''' Measures the current view in the layer's ThresholdUnit, either as a scale or as the view's
    ''' width in a length unit, and returns the threshold whose range holds that measure.
    ''' </summary>
    Friend Function GetCurrentThresholdBasedOnThresholdUnit(ByVal StraightRectangle As StraightRectangle, ByVal MapUnit As MapLengthUnits, ByVal MapWidth As Integer) As Threshold
        Dim tempCurrentValue As Double
        Dim tempMapThreshodUnit As MapLengthUnits
        If ThresholdUnit = ThresholdUnits.Scale Then
            ' Scale is computed for a fixed 96 dots per inch over the map's pixel width.
            tempCurrentValue = MapGeometry.GetScale(96, MapWidth, StraightRectangle.ToRectangleR, MapUnit)
        Else
            ' Maps each linear threshold unit to the matching map length unit so the measured
            ' width can be expressed in it.
            Select Case ThresholdUnit
                Case ThresholdUnits.feet
                    tempMapThreshodUnit = MapLengthUnits.feet
                Case ThresholdUnits.inches
                    tempMapThreshodUnit = MapLengthUnits.inches
                Case ThresholdUnits.kilometres
                    tempMapThreshodUnit = MapLengthUnits.kilometres
                Case ThresholdUnits.metres
                    tempMapThreshodUnit = MapLengthUnits.metres
                Case ThresholdUnits.miles
                    tempMapThreshodUnit = MapLengthUnits.miles
                Case ThresholdUnits.yards
                    tempMapThreshodUnit = MapLengthUnits.yards

            End Select
            ' For projected maps the width is the straight distance along the top edge, converted
            ' from the map unit to the threshold unit.
            If MapUnit <> MapLengthUnits.DecimalDegrees Then
                tempCurrentValue = Conversion.ConvertMeasureUnits(MapGeometry.GetDistanceBetweenTwoPointShapes(StraightRectangle.UpperLeftPoint, StraightRectangle.UpperRightPoint), MapUnit, tempMapThreshodUnit)
            Else
                ' For maps in degrees with a linear threshold unit, the width is measured along
                ' the horizontal line halfway up the view, because a degree spans a different
                ' distance at each latitude.
                If ThresholdUnit <> ThresholdUnits.DecimalDegrees Then
                    Dim tempPoint01 As PointShape = New PointShape()
                    Dim tempPoint02 As PointShape = New PointShape()
                    tempPoint01.X = StraightRectangle.UpperLeftPoint.X
                    ' Midpoint of the left edge: with an upper-left Y of 50 and a lower-left Y of
                    ' 40, the line runs at Y = 40 + 10 / 2 = 45.
                    tempPoint01.Y = StraightRectangle.LowerLeftPoint.Y + (StraightRectangle.UpperLeftPoint.Y - StraightRectangle.LowerLeftPoint.Y) / 2

                    tempPoint02.X = StraightRectangle.LowerRightPoint.X
                    tempPoint02.Y = StraightRectangle.LowerRightPoint.Y + (StraightRectangle.UpperRightPoint.Y - StraightRectangle.LowerRightPoint.Y) / 2

                    tempCurrentValue = DecimalDegrees.GetDistanceFromDecimalDegrees(tempPoint02, tempPoint01, tempMapThreshodUnit)
                Else
                    ' When both the map and the threshold are in degrees, the rectangle's width is
                    ' used as it stands.
                    tempCurrentValue = StraightRectangle.Width
                End If
            End If
        End If
        ' With no thresholds defined, a default threshold is built whose range runs from 0 up to
        ' exactly the current value, so it contains that value.
        If mThresholds.Count = 0 Then
            Return GetDefaultThreshold(tempCurrentValue)
        Else
            ' Ranges are inclusive at both ends, and list order decides between overlapping
            ' thresholds. If no active threshold contains the value, the function ends without a
            ' Return and yields Nothing.
            For Each tempThreshold As Threshold In mThresholds
                If (tempThreshold.UpperExtent >= tempCurrentValue And tempThreshold.LowerExtent <= tempCurrentValue) AndAlso (tempThreshold.Active) Then
                    Return tempThreshold
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Builds an active threshold named "Default" that carries one SymbolRenderer, chosen by shape
    ''' type and coloured with mDefaultRandomColor.
    ''' </summary>
    Private Function GetDefaultThreshold(ByVal CurrentValue As Double) As Threshold
        Dim tempThreshold As New Threshold
        tempThreshold.Active = True
        tempThreshold.Name = "Default"
        tempThreshold.UpperExtent = CurrentValue
        tempThreshold.LowerExtent = 0
        ' Point, line and polygon families each get a matching symbol. Any other shape type, such
        ' as MultiPatch, gets a threshold with no symbol renderer.
        Select Case ShapeFileFunctions.ShapeType
            Case ShapeTypeEnum.Point, ShapeTypeEnum.MultiPoint, ShapeTypeEnum.PointZ, ShapeTypeEnum.MultiPointZ, ShapeTypeEnum.PointM, ShapeTypeEnum.MultiPointM
                Dim tempPointSymbol As New PointSymbol(PointStyleEnum.Circle, New PenX(Color.Black, 1), New SolidBrushX(mDefaultRandomColor), 8)
                Dim tempSymbolRenderer As New SymbolRenderer
                tempSymbolRenderer.Active = True
                tempSymbolRenderer.Name = "Default"
                tempSymbolRenderer.Symbols.Add(tempPointSymbol)
                tempThreshold.SymbolRenderers.Add(tempSymbolRenderer)
            Case ShapeTypeEnum.PolyLine, ShapeTypeEnum.PolyLineZ, ShapeTypeEnum.PolyLineM
                Dim tempPen As New PenX(mDefaultRandomColor, 1)
                tempPen.EndCap = LineCapX.Round
                tempPen.StartCap = LineCapX.Round
                tempPen.LineJoin = LineJoinX.Round
                Dim tempLineSymbol As New LineSymbol(tempPen)
                Dim tempSymbolRenderer As New SymbolRenderer
                tempSymbolRenderer.Active = True
                tempSymbolRenderer.Name = "Default"
                tempSymbolRenderer.Symbols.Add(tempLineSymbol)
                tempThreshold.SymbolRenderers.Add(tempSymbolRenderer)
            Case ShapeTypeEnum.Polygon, ShapeTypeEnum.PolygonZ, ShapeTypeEnum.PolygonM
                Dim tempAreaSymbol As New AreaSymbol(New PenX(Color.Black, 1), New SolidBrushX(mDefaultRandomColor))
                Dim tempSymbolRenderer As New SymbolRenderer
                tempSymbolRenderer.Active = True
                tempSymbolRenderer.Name = "Default"
                tempSymbolRenderer.Symbols.Add(tempAreaSymbol)
                tempThreshold.SymbolRenderers.Add(tempSymbolRenderer)
        End Select
        ' Reassigns the layer's ThresholdUnit from mUnit as a side effect. The UpperExtent set
        ' above was measured in the unit in force before this line, and later calls measure in the
        ' new unit.
        ThresholdUnit = CType(mUnit, ThresholdUnits)
        Return tempThreshold
    End Function

    ''' <summary>
    ''' Builds one screen-coordinate array per part, and the last point of every part is
    ''' skipped. With Parts {0, 5} and 9 points, part 0 uses points 0 to 3 and part 1 uses
    ''' points 5 to 7. A non-zero MapRotation turns the points about the map centre.
    ''' </summary>
    Private Function BuildPointFsArrayListFromMultiObject(ByVal MultiObject As MultiObject, ByVal MapWidth As Single, ByVal MapHeight As Single, ByVal ULx As Double, ByVal ULy As Double, ByVal LRx As Double, ByVal LRy As Double, Optional ByVal MapRotation As Single = 0) As ArrayList
        Dim newPointIndex As Integer
        ' The rotation pivot is the centre of the output area in pixels, not in map coordinates.
        Dim centerVfp As New GalriLix.Drawing.PointF With {.X = MapWidth / 2.0F, .Y = MapHeight / 2.0F}
        Dim tempArrayList As New ArrayList
        For tempCounter1 As Integer = 0 To MultiObject.NumberOfParts - 1
            If tempCounter1 < MultiObject.NumberOfParts - 1 Then
                ' The upper bound is the part's point count minus 2, so the array holds one point
                ' fewer than the part. For a part running from index 5 to index 9, the bound is 9
                ' - 5 - 2 = 2, which gives three points.
                Dim tempPointFs(MultiObject.Parts(tempCounter1 + 1) - MultiObject.Parts(tempCounter1) - 2) As GalriLix.Drawing.PointF
                newPointIndex = 0
                For tempCounter2 As Integer = MultiObject.Parts(tempCounter1) To MultiObject.Parts(tempCounter1 + 1) - 2
                    ' Linear map-to-pixel scaling. With ULx 0, LRx 100 and a width of 500, x = 20
                    ' maps to 100. On Y, an ULy of 50, an LRy of 0 and a height of 200 map y = 40
                    ' to (40 - 50) * (200 / -50) = 40, so larger Y values appear higher on screen.
                    tempPointFs(newPointIndex).X = CSng(((MultiObject.Points(tempCounter2).X - ULx) * (MapWidth / (LRx - ULx))))
                    tempPointFs(newPointIndex).Y = CSng(((MultiObject.Points(tempCounter2).Y - ULy) * (MapHeight / (LRy - ULy))))
                    ' Rotation is applied after scaling, so it turns pixel coordinates about the
                    ' pixel centre.
                    If MapRotation <> 0 Then tempPointFs(newPointIndex) = RotatePointF(tempPointFs(newPointIndex), centerVfp, Conversion.DegreesToRadians(MapRotation))
                    newPointIndex = newPointIndex + 1
                Next
                tempArrayList.Add(tempPointFs)
            Else
                ' The last part has no following Parts entry, so its end comes from
                ' NumberOfPoints, and its final point is dropped in the same way.
                Dim tempPointFs(MultiObject.NumberOfPoints - MultiObject.Parts(tempCounter1) - 2) As GalriLix.Drawing.PointF
                newPointIndex = 0
                For tempCounter2 As Integer = MultiObject.Parts(tempCounter1) To MultiObject.NumberOfPoints - 2
                    tempPointFs(newPointIndex).X = CSng(((MultiObject.Points(tempCounter2).X - ULx) * (MapWidth / (LRx - ULx))))
                    tempPointFs(newPointIndex).Y = CSng(((MultiObject.Points(tempCounter2).Y - ULy) * (MapHeight / (LRy - ULy))))
                    If MapRotation <> 0 Then tempPointFs(newPointIndex) = RotatePointF(tempPointFs(newPointIndex), centerVfp, Conversion.DegreesToRadians(MapRotation))
                    newPointIndex = newPointIndex + 1
                Next
                tempArrayList.Add(tempPointFs)
            End If
        Next
        Return tempArrayList
    End Function

    ''' <summary>
    ''' Returns one attribute of a record as text: a DBF column whose name matches without regard to
    ''' case, otherwise a custom field looked up through its link field. If neither is found, the
    ''' result is Nothing.
    ''' </summary>
    Private Function GetRecordValue(ByVal RecordNumber As Integer, ByVal FieldName As String) As String
        ' This check lies outside the Try, so its exception reaches the caller without the field
        ' and record details added below.
        If Not ShapeFileFunctions.ShapeFileLoaded Then Throw New Exception("Shape file not loaded.")
        Try
            Dim recordValue As String
            ' Field names are read from the DBF once and kept in mDataFields for later calls on
            ' this layer.
            If mDataFields Is Nothing Then
                Try
                    ReDim mDataFields(DBF.nFields - 1)
                Catch ex As Exception
                    Throw New Exception("Make sure your DBF's are not ReadOnly", ex)
                End Try
                For tempCounter As Integer = 0 To DBF.nFields - 1
                    mDataFields(tempCounter) = DBF.GetFieldName(tempCounter)
                Next
            End If

            Dim tempIndex As Integer
            Dim doesDBContainField As Boolean
            Dim tempFieldType As FIELD_TYPE

            For i As Integer = 0 To mDataFields.Length - 1
                ' The comparison ignores case, so "NAME" finds a column stored as "Name". The
                ' first match wins.
                If String.Compare(mDataFields(i), FieldName, True) = 0 Then
                    tempIndex = i
                    doesDBContainField = True
                    Exit For
                End If
            Next
            If doesDBContainField Then

                ' The DBF text is trimmed before it is returned.
                recordValue = Convert.ToString(DBF.ReadAttributeInString(RecordNumber, tempIndex, tempFieldType)).Trim
            Else
                ' Custom fields are searched only when the DBF has no column of that name, so a
                ' DBF column takes precedence over a custom field with the same name.
                Dim tempCustomField As CustomField = Nothing
                For Each tempField As CustomField In mCustomFields
                    If tempField.CustomFieldName = FieldName Then
                        tempCustomField = tempField
                        Exit For
                    End If
                Next

                If Not tempCustomField Is Nothing Then
                    ' The key comes from the link field through GetFieldValue, so a link field can
                    ' itself be a custom field.
                    recordValue = GetFieldValue(RecordNumber, tempCustomField.LinkFieldName)

                    ' A link value that has no entry in CustomData yields an empty string rather
                    ' than an error.
                    If tempCustomField.CustomData.ContainsKey(recordValue) Then
                        recordValue = tempCustomField.CustomData(recordValue).ToString
                    Else
                        recordValue = ""
                    End If
                End If
            End If

            Return recordValue
        Catch ex As Exception
            ' Any failure is rethrown with the field name and record number in the message, and
            ' the original exception is kept as the inner exception.
            Throw New Exception("Layer.GetRecordValue Failed for Field " & FieldName & " And RecordNumber " & RecordNumber & " with following error: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Stores the shape file path first, then installs the default selection symbols and selection
    ''' text symbols. Any exception from them is rethrown with its original stack.
    ''' </summary>
    Private Sub Load(ByVal ShapeFile As String)
        mShapeFilePath = ShapeFile
        Try
            SetDefaultSelectSymbols()
            SetDefaultSelectTextSymbols()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether an index file with the same base name and an .idx extension exists, so
    ''' "roads.shp" is checked as "roads.idx". The check runs once, and the cached answer is
    ''' returned afterwards.
    ''' </summary>
    Private ReadOnly Property UsingIndex() As Boolean
        Get
            If mUsingIndexChecked = False Then
                Dim tempIndexFile As String = Path.ChangeExtension(mShapeFilePath, ".idx")
                mUsingIndexChecked = True
                mUsingIndex = File.Exists(tempIndexFile)
                Return mUsingIndex
            Else
                Return mUsingIndex
            End If
        End Get
    End Property

    ''' <summary>
    ''' Opens the DBF for read-write access and packs it in place. Failure to open an encrypted file
    ''' is reported with a clearer message.
    ''' </summary>
    Public Shared Sub PackDBF(ByVal DatabaseFile As String)
        Dim tempDBF As DBaseFile
        Try
            tempDBF = New DBaseFile(DatabaseFile, FILE_MODE.DEFAULT, FileAccess.ReadWrite)
        Catch ex As Exception
            ' The encrypted case is recognised only by this exact exception message text, so any
            ' other open failure is rethrown as is.
            If ex.Message = "You are trying to open an encrypted file without a password" Then
                Throw New Exception("You can not pack DBF which is encrypted")
            Else
                Throw ex
            End If
        End Try
        tempDBF.PackFile()
        tempDBF.Close()
    End Sub

    ''' <summary>
    ''' Scans records in order and sets mIsPolyLineMultiPart as soon as one is multipart. It never
    ''' sets the flag to False, so the flag keeps its earlier value when no record is multipart.
    ''' </summary>
    Private Sub IsPolyLineMultiPart()
        For tempCounter As Integer = 0 To ShapeFileFunctions.RecordCount - 1
            If ShapeFileFunctions.IsMultiPart(tempCounter) Then
                mIsPolyLineMultiPart = True
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Throws when the layer's shape type is found by a search of invalidEditType, the list of M, Z
    ''' and MultiPatch types for which editing is refused.
    ''' </summary>
    Private Sub CheckForValidEditType()

        Dim invalidEditType() As ShapeTypeEnum = {ShapeTypeEnum.PointM, ShapeTypeEnum.PolyLineM, ShapeTypeEnum.PolygonM, _
                                 ShapeTypeEnum.MultiPointM, ShapeTypeEnum.PointZ, ShapeTypeEnum.PolyLineZ, _
                                 ShapeTypeEnum.PolygonZ, ShapeTypeEnum.MultiPointZ, ShapeTypeEnum.MultiPatch}
        If Array.BinarySearch(invalidEditType, ShapeFileFunctions.ShapeType) <> -1 Then
            Throw New Exception("Editing for shape type " & ShapeFileFunctions.ShapeType.ToString & " is not supported")
        End If
    End Sub
#End Region

End Class
