Imports System.Drawing.Drawing2D
Imports System.Data.SqlClient
Imports GalriLix.Drawing

Partial Public Class Layer
    Inherits BaseLayer
    Implements IDisposable

#Region "Fields"

#End Region ' Fields

#Region "Methods"

    ''' <summary>
    ''' Retrieve the correct symbol(s) from the specified renderer for the current record.
    ''' </summary>
    ''' <param name="SymbolRenderers">The renderer(s).</param>
    ''' <param name="RecordNumber">The record number to process.</param>
    ''' <returns>A SymbolCollection array containing the symbols to apply</returns>
    ''' <remarks></remarks>
    Friend Function GetSymbolsBasedOnRenderers(ByVal SymbolRenderers As SymbolRendererBaseCollection, ByVal RecordNumber As Integer) As SymbolCollection()
        Dim result As New ArrayList(5)
        ' Renderers are applied in collection order. A renderer with OverrideSymbology clears
        ' everything gathered so far, so only it and the renderers after it contribute.
        For n = 0 To SymbolRenderers.Count - 1
            Dim iSymbolRenderer As SymbolRendererBase = SymbolRenderers(n)
            If iSymbolRenderer.Active Then
                ' The type check compares the short type name or a subclass relation, so a
                ' renderer counts as a SymbolRenderer by Name alone, whatever its namespace.
                If _
                    GetType(SymbolRenderer).Name = iSymbolRenderer.GetType.Name _
                    Or iSymbolRenderer.GetType.IsSubclassOf(GetType(SymbolRenderer)) Then

                    'Simple renderer, just add collection
                    If iSymbolRenderer.OverrideSymbology Then
                        result.Clear()
                    End If
                    result.Add(CType(iSymbolRenderer, SymbolRenderer).Symbols)
                End If
                If _
                    GetType(SymbolValueRenderer).Name = iSymbolRenderer.GetType.Name _
                    Or iSymbolRenderer.GetType.IsSubclassOf(GetType(SymbolValueRenderer)) Then

                    Dim myValueRenderer As SymbolValueRenderer = CType(iSymbolRenderer, SymbolValueRenderer)
                    Dim sFieldValue As String = GetFieldValue(RecordNumber, myValueRenderer.FieldName)
                    Dim myValue As SymbolValueRenderer.Value
                    For Each myValue In myValueRenderer.Values
                        If myValue.Active Then
                            ' Matching is ordinal and case-sensitive, and the first active value
                            ' that matches wins. The jump skips the default symbols and the
                            ' remaining renderer-type checks for this renderer.
                            If String.CompareOrdinal(myValue.Value, sFieldValue) = 0 Then
                                If iSymbolRenderer.OverrideSymbology Then
                                    result.Clear()
                                End If
                                result.Add(myValue.Symbols)
                                GoTo EndOf_SymbolValue
                            End If
                        End If
                    Next
                    'Didn't find a match, go for the defaults
                    If myValueRenderer.DefaultSymbols IsNot Nothing Then
                        If iSymbolRenderer.OverrideSymbology Then
                            result.Clear()
                        End If
                        result.Add(myValueRenderer.DefaultSymbols)
                    End If
                End If

                If _
                    GetType(SymbolClassBreakRenderer).Name = iSymbolRenderer.GetType.Name _
                    Or iSymbolRenderer.GetType.IsSubclassOf(GetType(SymbolClassBreakRenderer)) Then

                    Dim myRenderer As SymbolClassBreakRenderer = CType(iSymbolRenderer, SymbolClassBreakRenderer)
                    Dim fieldValueString As String = GetFieldValue(RecordNumber, myRenderer.FieldName)
                    ' Field values are read with the invariant culture, as the file stores them.
                    ' An empty or non-numeric field value throws here.
                    Dim fieldValue As Double = Double.Parse(fieldValueString, Globalization.CultureInfo.InvariantCulture)
                    ' Breaks must be in ascending order. current holds the previous break value,
                    ' so a break matches when previous <= value < break (or <= break when
                    ' inclusive). With breaks 10 and 20, the value 15 fails the first and matches
                    ' the second.
                    Dim current As Double = Double.MinValue
                    For Each lBreak As SymbolClassBreakRenderer.ClassBreak In myRenderer.ClassBreaks
                        ' Cap breaks are matched by short type name, not by subclass.
                        If lBreak.GetType.Name = GetType(SymbolClassBreakRenderer.ClassBreakCap).Name Then
                            'its a cap break
                            Dim lCap As SymbolClassBreakRenderer.ClassBreakCap = CType(lBreak, SymbolClassBreakRenderer.ClassBreakCap)
                            ' In non-inclusive mode a value equal to the cap's break value falls
                            ' into the above-break range, not below.
                            If myRenderer.BreakValueInclusive = False Then
                                'Inclusive is false
                                If lCap.BreakValue > fieldValue And current <= fieldValue Then
                                    'In a value which is below the less than break value.
                                    If lCap.Active Then
                                        If iSymbolRenderer.OverrideSymbology Then
                                            result.Clear()
                                        End If
                                        result.Add(lCap.BelowBreakSymbols)
                                    End If
                                    ' When an inactive cap would have taken the value, nothing is
                                    ' added and the loop still ends.
                                    Exit For
                                ElseIf lCap.AboveBreakActive Then
                                    'Check if this value is in the cap.
                                    If lCap.BreakValue <= fieldValue Then
                                        If iSymbolRenderer.OverrideSymbology Then
                                            result.Clear()
                                        End If
                                        result.Add(lCap.AboveBreakSymbols)
                                    End If
                                End If
                            Else
                                'Inclusive is true
                                If lCap.BreakValue >= fieldValue And current <= fieldValue Then
                                    'In a value which is below the less than break value.
                                    If lCap.Active Then
                                        If iSymbolRenderer.OverrideSymbology Then
                                            result.Clear()
                                        End If
                                        result.Add(lCap.BelowBreakSymbols)
                                    End If
                                Else
                                    If lCap.AboveBreakActive Then
                                        'Check if this value is in the cap.
                                        If lCap.BreakValue <= fieldValue Then
                                            If iSymbolRenderer.OverrideSymbology Then
                                                result.Clear()
                                            End If
                                            result.Add(lCap.AboveBreakSymbols)
                                        End If
                                    End If
                                End If
                            End If
                            ' A cap always ends the search, so any breaks listed after it are
                            ' never examined.
                            Exit For
                        Else
                            'its not a cap
                            If myRenderer.BreakValueInclusive = False Then
                                If lBreak.BreakValue > fieldValue And current <= fieldValue Then
                                    'In a value which is below the less than break value.
                                    If lBreak.Active Then
                                        If iSymbolRenderer.OverrideSymbology Then
                                            result.Clear()
                                        End If
                                        result.Add(lBreak.BelowBreakSymbols)
                                        ' The loop exits only after an active break is used. An
                                        ' inactive break in range adds nothing, and once current
                                        ' moves past the value no later break can match it.
                                        Exit For
                                    End If
                                End If
                            Else
                                If lBreak.BreakValue >= fieldValue And current <= fieldValue Then
                                    'In a value which is below the less than break value.
                                    If lBreak.Active Then
                                        If iSymbolRenderer.OverrideSymbology Then
                                            result.Clear()
                                        End If
                                        result.Add(lBreak.BelowBreakSymbols)
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                        current = lBreak.BreakValue
                    Next
                End If
                If _
                    GetType(SymbolCustomRenderer).Name = iSymbolRenderer.GetType.Name _
                    Or iSymbolRenderer.GetType.IsSubclassOf(GetType(SymbolCustomRenderer)) Then

                    'SymbolCustomRenderer.  Let the custom renderer populate the collection for this record.
                    Dim myCustomRenderer As SymbolCustomRenderer = CType(iSymbolRenderer, SymbolCustomRenderer)
                    ' The custom renderer gets a fresh collection for each record and may leave it
                    ' empty. It is still added and still clears earlier results when overriding.
                    Dim mySymbols As New SymbolCollection
                    myCustomRenderer.RenderCustomRecord(RecordNumber, Me, mySymbols)
                    If iSymbolRenderer.OverrideSymbology Then
                        result.Clear()
                    End If
                    result.Add(mySymbols)
                End If
' Reached from a value match so that the default symbols are not added as well.
EndOf_SymbolValue:
            End If
        Next
        ' An empty result gives an array with upper bound -1, which is a zero-length array, not
        ' Nothing.
        Dim returnValue(result.Count - 1) As SymbolCollection
        For n As Integer = 0 To result.Count - 1
            returnValue(n) = CType(result(n), SymbolCollection)
        Next n
        Return returnValue
    End Function


    ''' <summary>
    ''' Retrieve the correct symbol(s) from the specified renderer for the current record in an array
    ''' This function is used when you call LoadFeaturesInExtent and the volatile mode is on.
    ''' </summary>
    ''' <returns></returns>
    ''' <param name="SymbolRenderers">Renderers.</param>
    ''' <param name="RecordNumber">The record number to process.</param>
    ''' <remarks></remarks>
    Friend Function GetSymbolsArrayBasedOnRenderers(ByVal SymbolRenderers As SymbolRendererBaseCollection, ByVal RecordNumber As Integer) As BaseSymbol()
        Dim result As New ArrayList()
        Dim registeredSymbols As SymbolCollection() = GetSymbolsBasedOnRenderers(SymbolRenderers, RecordNumber)
        For i = 0 To registeredSymbols.Length - 1
            For Each symbol As BaseSymbol In registeredSymbols(i)
                ' The array holds the Clone results, not the renderer's own symbol instances.
                result.Add(symbol.Clone())
            Next

        Next
        Dim returnValue(result.Count - 1) As BaseSymbol
        result.CopyTo(returnValue)
        Return returnValue
    End Function

    ''' <summary>
    ''' Get the field value using the RecordNumber and the same logic used to figure out Joins
    ''' </summary>
    ''' <param name="RecordNumber">The Record number.</param>
    ''' <param name="CompositeFieldName">The FieldName.  Support Concat Fields formated like [State] - [City] - [Zip]</param>
    ''' <returns>The Field Value</returns>
    ''' <remarks></remarks>
    Friend Function GetFieldValue(ByVal RecordNumber As Integer, ByVal CompositeFieldName As String) As String
        ' A missing field name yields Nothing, not an empty string.
        If CompositeFieldName Is Nothing Then Return Nothing
        Dim result As String = ""
        ' Text outside brackets is copied literally. Each [name] is replaced by its trimmed record
        ' value. For example "[State] - [City]" with "WA  " and "Seattle" gives "WA - Seattle".
        If CompositeFieldName.IndexOf("[") >= 0 Then
            Dim inField As Boolean = False
            Dim currentChar As String
            Dim currentFieldName As String = ""
            
            For charPointer As Integer = 0 To CompositeFieldName.Length - 1
                currentChar = CompositeFieldName.Chars(charPointer)

                If inField = False Then
                    If currentChar = "[" Then
                        inField = True
                        currentFieldName = ""
                    Else
                        result += currentChar
                    End If
                Else
                    ' A '[' inside a field becomes part of the field name. A name still open when
                    ' the string ends is dropped without a lookup.
                    If currentChar = "]" Then
                        result += GetRecordValue(RecordNumber, currentFieldName).Trim
                        inField = False

                    Else
                        currentFieldName += currentChar
                    End If
                End If
            Next charPointer
            Return result
        Else
            ' A plain field name is returned untrimmed, unlike the bracketed form.
            Return GetRecordValue(RecordNumber, CompositeFieldName)
        End If

    End Function

    ''' <summary>
    ''' This will populate an array of DataBaseColumn based on the FieldNames in the attached DBF.
    ''' </summary>
    ''' <returns>An array of database columns.  There will be one base column for each field.  The Joins variable will remain empty.</returns>
    ''' <remarks></remarks>
    Public Function GetDBFFieldInfo() As DatabaseColumns
        Dim result As New DatabaseColumns
        Dim dbRow As DatabaseColumn
        Dim lType As MapSuiteDBF.FIELD_TYPE
        ' Returns Nothing rather than an empty collection when no DBF is attached.
        If mDBF Is Nothing Then Return Nothing
        For k As Integer = 0 To DBF.nFields - 1
            lType = DBF.GetFieldInfo(k, dbRow.Name, dbRow.Length, dbRow.DecimalLength)
            Select Case lType
                Case MapSuiteDBF.FIELD_TYPE.FIELD_DOUBLE
                    dbRow.FieldType = FieldDataType.fdtDouble
                Case MapSuiteDBF.FIELD_TYPE.FIELD_INTEGER
                    dbRow.FieldType = FieldDataType.fdtInteger
                Case MapSuiteDBF.FIELD_TYPE.FIELD_LOGICAL
                    dbRow.FieldType = FieldDataType.fdtLogical
                Case MapSuiteDBF.FIELD_TYPE.FIELD_STRING
                    dbRow.FieldType = FieldDataType.fdtString
                Case MapSuiteDBF.FIELD_TYPE.FIELD_MEMO
                    dbRow.FieldType = FieldDataType.fdtMemo
                Case MapSuiteDBF.FIELD_TYPE.FIELD_DATE
                    dbRow.FieldType = FieldDataType.fdtDate
            End Select
            result.Add(dbRow)
        Next k

        Return result
    End Function

    ''' <summary>
    ''' This function will return a list of TextSymbols associated wiath the provided record number based on the provided LabelRenderer, Format string and LabelText.
    ''' </summary>
    ''' <param name="LabelRenderer">The LabelRenderer we want to base the GetRecordTextSymbols on.</param>
    ''' <param name="RecordNumber">The RecordNumber the text symbol will be based on</param>
    ''' <param name="LabelText">The Label Text to be used to populate TextSymbol.Text</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFieldBasedTextSymbols(ByVal LabelRenderer As LabelRenderer, ByVal RecordNumber As Integer, ByVal LabelText As String) As ArrayList
        Dim FontSizeFieldName As String = LabelRenderer.FontSizeFieldName
        Dim FontNameFieldName As String = LabelRenderer.FontNameFieldName
        Dim FontColorFieldName As String = LabelRenderer.FontColorFieldName
        Dim FontStyleFieldName As String = LabelRenderer.FontStyleFieldName
        Dim AngleFieldName As String = LabelRenderer.TextAngleFieldName
        Dim TextSymbolCollection As TextSymbolCollection = LabelRenderer.Symbols
        Return _
            GetTextSymbolsFromFields(RecordNumber, LabelText, FontSizeFieldName, FontNameFieldName, FontColorFieldName, _
                                     FontStyleFieldName, AngleFieldName, TextSymbolCollection)
    End Function

    ''' <summary>
    ''' This function will return a list of TextSymbols associated with the provided record number based on the provided LabelValueRenderer and value and LabelText.
    ''' </summary>
    ''' <param name="ValueLabelRenderer">The LabelValueRenderer we want to base the GetRecordTextSymbols on.</param>
    ''' <param name="RecordNumber">The RecordNumber the text symbol will be based on</param>
    ''' <param name="LabelText">The Label Text to be used to populate TextSymbol.Text</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFieldBasedTextSymbols(ByVal ValueLabelRenderer As LabelValueRenderer, ByVal Value As LabelValueRenderer.LabelValue, ByVal RecordNumber As Integer, ByVal LabelText As String) As ArrayList
        Dim FontSizeFieldName As String = ValueLabelRenderer.FontSizeFieldName
        Dim FontNameFieldName As String = ValueLabelRenderer.FontNameFieldName
        Dim FontColorFieldName As String = ValueLabelRenderer.FontColorFieldName
        Dim FontStyleFieldName As String = ValueLabelRenderer.FontStyleFieldName
        Dim AngleFieldName As String = ValueLabelRenderer.TextAngleFieldName
        Dim TextSymbolCollection As TextSymbolCollection = Value.TextSymbols
        Return _
            GetTextSymbolsFromFields(RecordNumber, LabelText, FontSizeFieldName, FontNameFieldName, FontColorFieldName, _
                                     FontStyleFieldName, AngleFieldName, TextSymbolCollection)
    End Function

    ''' <summary>
    ''' This function will return a list of TextSymbols associated with the provided record number based on the provided LabelClassBreakRenderer, Break and number format string and LabelText.
    ''' </summary>
    ''' <param name="LabelClassBreakRenderer">The LabelClassBreakRenderer we want to base the GetRecordTextSymbols on.</param>
    ''' <param name="TextSymbolCollection">the symbol collection we want to base the GetRecordTextSymbols on.</param>
    ''' <param name="RecordNumber">The RecordNumber the text symbol will be based on</param>
    ''' <param name="LabelText">The Label Text to be used to populate TextSymbol.Text</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFieldBasedTextSymbols(ByVal LabelClassBreakRenderer As LabelClassBreakRenderer, ByVal TextSymbolCollection As TextSymbolCollection, ByVal RecordNumber As Integer, ByVal LabelText As String) As ArrayList
        Dim FontSizeFieldName As String = LabelClassBreakRenderer.FontSizeFieldName
        Dim FontNameFieldName As String = LabelClassBreakRenderer.FontNameFieldName
        Dim FontColorFieldName As String = LabelClassBreakRenderer.FontColorFieldName
        Dim FontStyleFieldName As String = LabelClassBreakRenderer.FontStyleFieldName
        Dim AngleFieldName As String = LabelClassBreakRenderer.TextAngleFieldName
        Dim RendererTextSymbols As TextSymbolCollection = TextSymbolCollection
        Return _
            GetTextSymbolsFromFields(RecordNumber, LabelText, FontSizeFieldName, FontNameFieldName, FontColorFieldName, _
                                     FontStyleFieldName, AngleFieldName, RendererTextSymbols)
    End Function

    Private Function GetTextSymbolsFromFields(ByVal RecordNumber As Integer, ByVal LabelText As String, ByVal FontSizeFieldName As String, ByVal FontNameFieldName As String, ByVal FontColorFieldName As String, ByVal FontStyleFieldName As String, ByVal AngleFieldName As String, ByVal RendererTextSymbols As TextSymbolCollection) As ArrayList
        Dim result As New ArrayList
        'Determine Font Size
        Dim FontSize As Integer
        ' In Visual Basic Nothing = "" is True, so a field name of Nothing counts as not set.
        If Not FontSizeFieldName = "" Then
            ' The field text converts implicitly to Integer. A non-numeric value throws, and a
            ' fractional value is rounded.
            FontSize = GetFieldValue(RecordNumber, FontSizeFieldName)
        Else
            FontSize = 12
        End If

        'Determine Font Name
        Dim FontName As String
        If Not FontNameFieldName = "" Then
            ' Defaults (Arial, 12, black, regular, angle 0) apply only when no field name is
            ' given. They are used only when the renderer has no text symbols.
            FontName = GetFieldValue(RecordNumber, FontNameFieldName)
        Else
            FontName = "Arial"
        End If

        'Determine Font Color
        Dim FontColor As Color
        If Not FontColorFieldName = "" Then
            If IsNumeric(GetFieldValue(RecordNumber, FontColorFieldName)) Then
                ' The number is read as a full ARGB value, so the alpha byte must be included. For
                ' example 255 gives fully transparent blue, while -16776961 (0xFF0000FF) gives
                ' opaque blue.
                FontColor = Color.FromArgb(CInt(GetFieldValue(RecordNumber, FontColorFieldName)))
            Else
                Throw New Exception("Layer.GetTextSymbolsFromFields does not support Named Colors on PocketPC")
            End If
        Else
            FontColor = Color.Black
        End If

        'Determine Font Style
        Dim FontStyle As FontStyle
        If Not FontStyleFieldName = "" Then
            If IsNumeric(GetFieldValue(RecordNumber, FontStyleFieldName)) Then
                ' A numeric value is cast straight to the FontStyle flags, so combined styles such
                ' as 3 (Bold and Italic) are allowed.
                FontStyle = GetFieldValue(RecordNumber, FontStyleFieldName)
            Else
                ' Names are matched case-sensitively. An unrecognised name leaves FontStyle at its
                ' default value 0, which is Regular.
                Select Case GetFieldValue(RecordNumber, FontStyleFieldName)
                    Case "Regular"
                        FontStyle = FontStyle.Regular
                    Case "Bold"
                        FontStyle = FontStyle.Bold
                    Case "Italic"
                        FontStyle = FontStyle.Italic
                    Case "Underline"
                        FontStyle = FontStyle.Underline
                    Case "Strikeout"
                        FontStyle = FontStyle.Strikeout
                End Select
            End If
        Else
            FontStyle = FontStyle.Regular
        End If


        'Determine Angle
        Dim Angle As Double
        If Not AngleFieldName = "" Then
            ' The field text converts implicitly to Double, so a non-numeric value throws.
            Angle = GetFieldValue(RecordNumber, AngleFieldName)
        Else
            Angle = 0
        End If

        ' With no template symbols, a single symbol is built from the field values and the
        ' defaults.
        If RendererTextSymbols.Count = 0 Then
            Dim LabelTextSymbol As TextSymbol
            LabelTextSymbol = New TextSymbol(New FontX(FontName, FontSize, FontStyle), New SolidBrushX(FontColor))
            LabelTextSymbol.Text = LabelText
            LabelTextSymbol.Angle = Angle
            result.Add(LabelTextSymbol)
        Else
            For Each Symbol As TextSymbol In RendererTextSymbols
                Dim LabelTextSymbol As TextSymbol = GetTextSymbol(Symbol, LabelText)
                'Do overrides based on LabelRenderer FieldExpressions
                If FontSizeFieldName = "" Then FontSize = LabelTextSymbol.Font.Size
                If FontNameFieldName = "" Then FontName = LabelTextSymbol.Font.Name
                If Not FontColorFieldName = "" Then
                    Try
                        ' Only solid brushes take the field colour. Other brush types keep their
                        ' own colour, and any error while setting it is ignored.
                        If TypeOf LabelTextSymbol.Brush Is SolidBrushX Then
                            CType(LabelTextSymbol.Brush, SolidBrushX).Color = FontColor
                        End If
                    Catch
                    End Try

                End If
                If FontStyleFieldName = "" Then FontStyle = LabelTextSymbol.Font.Style
                If AngleFieldName = "" Then Angle = LabelTextSymbol.Angle

                ' A new FontX replaces the font on the copy returned by GetTextSymbol, combining
                ' field values with the template's own values.
                Dim FontX As New FontX(FontName, FontSize, FontStyle)
                LabelTextSymbol.Font = FontX
                LabelTextSymbol.Angle = Angle

                result.Add(LabelTextSymbol)
            Next
        End If
        Return result
    End Function

#End Region ' Methods

End Class
