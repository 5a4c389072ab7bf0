''' <summary>
''' Abstract base for a map shape: it holds the geometry in BaseShape, display and editing flags,
''' click and drag tolerances, symbol and label collections, and a list of scale thresholds.
''' Renderer collections that callers pass in are resolved against the first row of a DataTable.
''' GetFieldFromDataTable reads the field values, GetSymbolsBasedOnRenderers turns symbol renderers
''' into an ordered array of SymbolCollections, and GetTextSymbolsBasedOnRenderers turns label
''' renderers into cloned TextSymbols that carry the label text.
''' GetCurrentThresholdBasedOnThresholdUnit measures the current view extent in ThresholdUnit and
''' returns the first active threshold that contains it. Dispose releases the symbols, thresholds,
''' renderers and data table that the shape holds at that moment.
''' </summary>
Public MustInherit Class BaseMapShape
    Inherits GeneralBase
    Implements IDisposable

#Region "Features"
    ''' <summary>
    ''' Starts near the top of the Double range, so until it is set no realistic value exceeds it;
    ''' LowerThreshold starts at zero.
    ''' </summary>
    Private mUpperThreshold As Double = 1.7976931348623158E+307
    Private mLowerThreshold As Double
    Private mThresholdUnit As Geometry.ThresholdUnits
    ''' <summary>
    ''' Selected, Active, ActiveLabel, Dragable and the translatable flag all default to True, so a
    ''' new shape is drawn, labeled and editable unless turned off.
    ''' </summary>
    Private mSelected As Boolean = True
    Private mActive As Boolean = True
    Private mActiveLabel As Boolean = True
    Private mShowInlegend As Boolean
    Private mName As String
    Private mDrageable As Boolean = True
    Private mTranslatable As Boolean = True
    ''' <summary>
    ''' Created with the instance so Symbols and TextSymbols can be filled at once, as the derived
    ''' constructors do with Symbols.Add.
    ''' </summary>
    Private mSymbols As New SymbolCollection
    Private mTextSymbols As New TextSymbolCollection
    Private mBaseShape As Geometry.BaseShape
    Private mDataTable As System.Data.DataTable
    Private mInfoTolerance As Integer
    Private mDragTolerance As Integer
    Private mCanDelete As Boolean
    ''' <summary>
    ''' Renderer lists the shape keeps; Dispose disposes each entry in them.
    ''' </summary>
    Private mSymbolRenderers As New SymbolRendererBaseCollection
    Private mLabelRenderers As New LabelRendererBaseCollection
    Private mThresholds As New ThresholdCollection
    ''' <summary>
    ''' Guards Dispose so the owned collections are released at most once per successful pass.
    ''' </summary>
    Private mDisposed As Boolean
    Private mTooltipText As String
    ''' <summary>
    ''' Created eagerly, and the read-only DefaultLabeler property hands out this same instance for
    ''' the life of the shape.
    ''' </summary>
    Private mLabeler As DefaultLabeler = New DefaultLabeler
    Private mLabelingPlugin As ILabeler
    ''' <summary>
    ''' Backs both the public read-only IsVisible and the Friend read/write IsDisplayed, so drawing
    ''' code inside the assembly updates what callers see.
    ''' </summary>
    Private mIsDisplayed As Boolean
    Private mAlwaysRender As Boolean = False

    ''' <summary>This table will be filled out by the labeler class and holds the labeling info</summary>
    Public Property DataTable() As System.Data.DataTable
        Get
            ' Created lazily on first read, so a shape whose table is never touched has none, and
            ' Dispose skips it.
            If mDataTable Is Nothing Then mDataTable = New System.Data.DataTable
            Return mDataTable
        End Get
        Set(ByVal Value As System.Data.DataTable)
            ' Stores the reference as given; Dispose later disposes whatever table is held,
            ' including one assigned here by a caller.
            mDataTable = Value
        End Set
    End Property

    ''' <summary>Provides a default labeler for the map shape. If this is set, this class overrules.</summary>
    Public ReadOnly Property DefaultLabeler() As DefaultLabeler
        Get
            Return mLabeler
        End Get
    End Property

    ''' <summary>When set implement a labeler interface. If set, this class will be used instead of the labelrenderers.</summary>
    Public Property LabelerPlugin() As ILabeler
        Get
            Return mLabelingPlugin
        End Get
        Set(ByVal value As ILabeler)
            mLabelingPlugin = value
        End Set
    End Property

    ''' <summary>Provides a low cost way to display a tooltip. Use ShowToolTip to show it.</summary>
    Public Property ToolTipText() As String
        Get
            Return mTooltipText
        End Get
        Set(ByVal value As String)
            mTooltipText = value
        End Set
    End Property

    ''' <summary>Thresholds determine when to show a layer. If it is not in range of the threshold, the layer is not shown.</summary>
    Public Property Thresholds() As ThresholdCollection
        Get
            Return mThresholds
        End Get
        Set(ByVal Value As ThresholdCollection)
            mThresholds = Value
        End Set
    End Property

    ''' <summary>Gets or sets the pixel based distance of an extra clickable zone of around the shape.</summary>
    Public Property InfoTolerance() As Integer
        Get
            Return mInfoTolerance
        End Get
        Set(ByVal Value As Integer)
            mInfoTolerance = Value
        End Set
    End Property

    ''' <summary>Gets or sets a value indicating if the shape can be deleted via tools or programatically.</summary>
    Public Property CanDelete() As Boolean
        Get
            Return mCanDelete
        End Get
        Set(ByVal Value As Boolean)
            mCanDelete = Value
        End Set
    End Property

    ''' <summary>Gets or sets the pixel based distance of an extra clickable zone of around the shape where dragging can start.</summary>
    Public Property DragTolerance() As Integer
        Get
            Return mDragTolerance
        End Get
        Set(ByVal Value As Integer)
            mDragTolerance = Value
        End Set
    End Property

    ''' <summary>Gets or sets the underlying shape for this map shape. All geometries are based on a specific shape.</summary>
    Public Property BaseShape() As Geometry.BaseShape
        Get
            Return mBaseShape
        End Get
        Set(ByVal Value As Geometry.BaseShape)
            mBaseShape = Value
        End Set
    End Property

    ''' <summary>Gets or sets the upper threshold of the layer. After the threshold is achieved layer is no longer displayed.</summary>
    Public Property UpperThreshold() As Double
        Get
            Return mUpperThreshold
        End Get
        Set(ByVal Value As Double)
            mUpperThreshold = Value
        End Set
    End Property

    ''' <summary>Gets or sets the lower threshold of the layer. Before the threshold is achieved layer is no longer displayed.</summary>
    Public Property LowerThreshold() As Double
        Get
            Return mLowerThreshold
        End Get
        Set(ByVal Value As Double)
            mLowerThreshold = Value
        End Set
    End Property
    ''' <summary>Get or sets the unit type of the threshold settings.</summary>
    Public Property ThresholdUnit() As Geometry.ThresholdUnits
        Get
            Return mThresholdUnit
        End Get
        Set(ByVal Value As Global.MapSuite.Geometry.ThresholdUnits)
            mThresholdUnit = Value
        End Set
    End Property
    ''' <summary>Gets or sets a value that indicates that the current shape will be selected for actions in the map.</summary>
    Public Property Selected() As Boolean
        Get
            Return mSelected
        End Get
        Set(ByVal Value As Boolean)
            mSelected = Value
        End Set
    End Property
    ''' <summary>Gets or sets a value that indicates that this shape will be drawn.</summary>
    Public Property Active() As Boolean
        Get
            Return mActive
        End Get
        Set(ByVal Value As Boolean)
            mActive = Value
        End Set
    End Property
    ''' <summary>Gets or sets a value that indicates that this shape will get labeled.</summary>
    Public Property ActiveLabel() As Boolean
        Get
            Return mActiveLabel
        End Get
        Set(ByVal Value As Boolean)
            mActiveLabel = Value
        End Set
    End Property
    ''' <summary>Gets or sets a value that indicates that the shape is shown in the legend.</summary>
    Public Property ShowInLegend() As Boolean
        Get
            Return mShowInlegend
        End Get
        Set(ByVal Value As Boolean)
            mShowInlegend = Value
        End Set
    End Property
    ''' <summary>Gets or sets the name of the shape.</summary>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    ''' <summary>Gets or sets a value if the shape can be dragged.</summary>
    Public Property Dragable() As Boolean
        Get
            Return mDrageable
        End Get
        Set(ByVal Value As Boolean)
            mDrageable = Value
        End Set
    End Property

    ''' <summary>Gets or sets the available symbols for this certain shape.</summary>
    Public Property Symbols() As SymbolCollection
        Get
            Return mSymbols
        End Get
        Set(ByVal Value As SymbolCollection)
            mSymbols = Value
        End Set
    End Property

    ''' <summary>A read-only property used to see if a shape is being displayed</summary>
    Public ReadOnly Property IsVisible() As Boolean
        Get
            ' Reads the same field that IsDisplayed writes.
            Return mIsDisplayed
        End Get
    End Property

    ''' <summary>If true, bypasses all renderers and always draws the borders and selection
    ''' symbolization (used for optimization and to show busy areas at a glance).
    ''' Is False by default</summary>
    Public Property AlwaysRender() As Boolean
        Get
            Return mAlwaysRender
        End Get
        Set(ByVal value As Boolean)
            mAlwaysRender = value
        End Set
    End Property

    ''' <summary>
    ''' Friend setter: only code in this assembly records whether the shape was drawn; outside
    ''' callers see it through IsVisible.
    ''' </summary>
    Friend Property IsDisplayed() As Boolean
        Get
            Return mIsDisplayed
        End Get
        Set(ByVal value As Boolean)
            mIsDisplayed = value
        End Set
    End Property

    ''' <summary>Gets or sets the available text symbols for this certain shape.</summary>
    Public Property TextSymbols() As TextSymbolCollection
        Get
            Return mTextSymbols
        End Get
        Set(ByVal Value As TextSymbolCollection)
            mTextSymbols = Value
        End Set
    End Property
#End Region

#Region "Functions to parse values from DataTables and Type conversion"
    ''' <summary>
    ''' Builds a string from the first row of DataTable. A name with no '[' is one column name whose
    ''' value is returned trimmed. Otherwise each [Column] token is replaced by that column's
    ''' trimmed value and every other character is copied as it is. Example: "[Street] no. [Num]"
    ''' with Street="Main " and Num="5" gives "Main no. 5".
    ''' </summary>
    Friend Function GetFieldFromDataTable(ByVal CompositeFieldName As String, ByVal DataTable As System.Data.DataTable) As String
        ' A missing table or empty name yields an empty string without looking at any row.
        If DataTable Is Nothing Then Return ""
        If CompositeFieldName = "" Then Return ""
        Dim IsField As Boolean
        Dim CurrentChar As String
        Dim CurrentField As String
        Dim CurrentString As String
        Dim LengthVar As Integer

        ' Any '[' switches to token parsing; a ']' alone leaves the whole text to be read as a
        ' plain column name.
        If CompositeFieldName.IndexOf("[") >= 0 Then
            For LengthVar = 0 To CompositeFieldName.Length - 1
                CurrentChar = CompositeFieldName.Chars(LengthVar)

                ' Two-state scan: outside a token characters are copied, and inside a token they
                ' build the column name until ']' closes it.
                If Not IsField Then 'not a field part or this is the first char in a filed identifier
                    If CurrentChar = "[" Then
                        IsField = True
                        CurrentField = ""
                    Else 'This is a sting part
                        ' CurrentString starts as Nothing; VB string concatenation treats that as
                        ' empty, so the first append works.
                        CurrentString = CurrentString + CurrentChar
                    End If
                Else 'we are within a field part
                    ' A '[' met inside a token becomes part of the column name, and a token with
                    ' no closing ']' is dropped from the result.
                    If CurrentChar = "]" Then
                        ' With no rows the token contributes nothing, but the literal text around
                        ' it is still kept, e.g. "Id: [Id]" gives "Id: ".
                        If DataTable.Rows.Count > 0 Then CurrentString = CurrentString + DataTable.Rows(0).Item(CurrentField).ToString.Trim
                        IsField = False
                        'this is part of the field
                    Else
                        CurrentField = CurrentField + CurrentChar
                    End If
                End If
            Next LengthVar
            ' If no literal character was copied and no token resolved (for example "[A]" on an
            ' empty table), CurrentString was never assigned and Nothing is returned rather than
            ' "".
            Return CurrentString
        Else
            ' Plain-name path: an empty table gives "", otherwise the named column of row 0 must
            ' exist for the lookup to succeed.
            If DataTable.Rows.Count > 0 Then
                Return DataTable.Rows(0).Item(CompositeFieldName).ToString.Trim
            Else
                Return ""
            End If
        End If
    End Function

    ''' <summary>
    ''' Walks the label renderers in collection order and gathers cloned TextSymbols whose Text is
    ''' read from DataTable. Later renderers append to earlier results, unless one has
    ''' OverrideSymbology, which first discards everything gathered so far.
    ''' </summary>
    Friend Function GetTextSymbolsBasedOnRenderers(ByVal TextSymbolRenderers As LabelRendererBaseCollection, ByVal DataTable As System.Data.DataTable) As TextSymbol()
        Dim ReturnSymbols As New System.Collections.ArrayList

        For Each LabelRendererBase As LabelRendererBase In TextSymbolRenderers
            If LabelRendererBase.Active Then
                ' The clear happens before the type test, so an overriding renderer wipes earlier
                ' results even when it then matches nothing.
                If LabelRendererBase.OverrideSymbology Then ReturnSymbols.Clear()

                ' Dispatch is on the runtime type's short name, so only these exact type names are
                ' handled and any other renderer type contributes nothing.
                Select Case LabelRendererBase.GetType().Name
                    Case GetType(LabelRenderer).Name
                        'Create a TextSymbolCollection and add that to the returnobject
                        Dim TextSymbolRenderer As LabelRenderer = CType(LabelRendererBase, LabelRenderer)
                        ' Every symbol of a plain LabelRenderer is used, each cloned with the text
                        ' from TextFieldName.
                        GetTextSymbols(TextSymbolRenderer.TextFieldName, TextSymbolRenderer.Symbols, DataTable, ReturnSymbols)
                    Case GetType(LabelValueRenderer).Name
                        'Get the matching collection.
                        Dim LabelValueRenderer As LabelValueRenderer = CType(LabelRendererBase, LabelValueRenderer)
                        ' The field value is compared after Trim, since literal parts of a
                        ' composite name are copied untrimmed.
                        Dim CurrentValue As String = GetFieldFromDataTable(LabelValueRenderer.FieldName, DataTable)
                        ' There is no exit on a match: every LabelValue equal to the field value
                        ' adds its symbols, so duplicate values add duplicate labels.
                        For Each LabelValue As LabelValueRenderer.LabelValue In LabelValueRenderer.LabelValues
                            If LabelValue.Value = CurrentValue.Trim Then
                                'Create a TextSymbolCollection and add that to the returnobjecta
                                GetTextSymbols(LabelValueRenderer.TextFieldName, LabelValue.TextSymbols, DataTable, ReturnSymbols)
                            End If
                        Next
                    Case GetType(LabelClassBreakRenderer).Name
                        'Get the matching collection.
                        Dim LabelClassBreakRenderer As LabelClassBreakRenderer = CType(LabelRendererBase, LabelClassBreakRenderer)
                        Dim FieldValueString As String = GetFieldFromDataTable(LabelClassBreakRenderer.FieldName, DataTable)
                        ' The field text must be numeric for CDbl; an empty string from a missing
                        ' row or field cannot be converted.
                        Dim FieldValue As Double = CDbl(FieldValueString)

                        ' Breaks are taken in list order and ordinary breaks do not stop the loop.
                        ' Example, exclusive, breaks 10, 20 and cap 30 with value 15: break 10
                        ' adds nothing, break 20 adds its below symbols, and the cap adds its
                        ' below symbols and ends the loop.
                        For Each ClassBreak As LabelClassBreakRenderer.ClassBreak In LabelClassBreakRenderer.ClassBreaks
                            If ClassBreak.GetType().Name = GetType(LabelClassBreakRenderer.ClassBreakCap).Name Then
                                Dim ClassBreakCap As LabelClassBreakRenderer.ClassBreakCap _
                                    = CType(ClassBreak, LabelClassBreakRenderer.ClassBreakCap)
                                ' Exclusive mode puts a value equal to the break on the above
                                ' side; inclusive mode (>=) puts it below.
                                If LabelClassBreakRenderer.BreakValueInclusive = False Then
                                    If ClassBreakCap.BreakValue > FieldValue Then
                                        GetTextSymbols(LabelClassBreakRenderer.TextFieldName, ClassBreakCap.BelowBreakTextSymbols, DataTable, ReturnSymbols)
                                    Else
                                        GetTextSymbols(LabelClassBreakRenderer.TextFieldName, ClassBreakCap.AboveBreakTextSymbols, DataTable, ReturnSymbols)
                                    End If
                                Else
                                    If ClassBreakCap.BreakValue >= FieldValue Then
                                        GetTextSymbols(LabelClassBreakRenderer.TextFieldName, ClassBreakCap.BelowBreakTextSymbols, DataTable, ReturnSymbols)
                                    Else
                                        GetTextSymbols(LabelClassBreakRenderer.TextFieldName, ClassBreakCap.AboveBreakTextSymbols, DataTable, ReturnSymbols)
                                    End If
                                End If
                                ' A ClassBreakCap always ends the scan, whichever side was chosen.
                                Exit For
                            Else
                                ' Ordinary breaks only ever add below-break symbols; they have no
                                ' above side here.
                                If LabelClassBreakRenderer.BreakValueInclusive = False Then
                                    If ClassBreak.BreakValue > FieldValue Then
                                        GetTextSymbols(LabelClassBreakRenderer.TextFieldName, ClassBreak.BelowBreakTextSymbols, DataTable, ReturnSymbols)
                                    End If
                                Else
                                    If ClassBreak.BreakValue >= FieldValue Then
                                        GetTextSymbols(LabelClassBreakRenderer.TextFieldName, ClassBreak.BelowBreakTextSymbols, DataTable, ReturnSymbols)
                                    End If
                                End If
                            End If
                        Next
                    ' The custom renderer fills TextSymbolCollection itself via
                    ' RenderCustomRecord, with record index 0 and Nothing as the second argument.
                    Case GetType(LabelCustomRenderer).Name
                        Dim LabelCustomRenderer As LabelCustomRenderer = CType(LabelRendererBase, LabelCustomRenderer)
                        Dim TextSymbolCollection As New TextSymbolCollection
                        LabelCustomRenderer.RenderCustomRecord(0, Nothing, TextSymbolCollection)
                        Dim TextString As String = GetFieldFromDataTable(LabelCustomRenderer.TextFieldName, DataTable)
                        ' The text is read from the table first and then handed to
                        ' ModifyCustomText before it is copied into each symbol.
                        LabelCustomRenderer.ModifyCustomText(0, Nothing, TextString)
                        'Loop through the TextSymbols
                        For Each TextSymbol As TextSymbol In TextSymbolCollection
                            ' Each symbol the custom renderer produced is cloned with the same
                            ' TextString.
                            ReturnSymbols.Add(GetTextSymbol(TextSymbol, TextString))
                        Next
                End Select
            End If
        Next

        'return the returnobject
        Dim ReturnValue(ReturnSymbols.Count - 1) As TextSymbol
        ' When nothing was gathered, the array declared with upper bound -1 is empty, so callers
        ' get a zero-length array and never Nothing.
        ReturnSymbols.CopyTo(ReturnValue)
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Reads the label text once and appends a clone of every symbol in BreakSymbols, with that
    ''' text, to the caller's accumulating list.
    ''' </summary>
    Private Sub GetTextSymbols(ByVal TextFieldName As String, ByVal BreakSymbols As TextSymbolCollection, ByVal DataTable As System.Data.DataTable, ByVal TextSymbols As System.Collections.ArrayList)
        Dim LabelText As String = GetFieldFromDataTable(TextFieldName, DataTable)
        For Each OriginalTextSymbol As TextSymbol In BreakSymbols
            TextSymbols.Add(GetTextSymbol(OriginalTextSymbol, LabelText))
        Next
    End Sub

    Private Function GetTextSymbol(ByVal TextSymbol As TextSymbol, ByVal LabelText As String) As TextSymbol
        ' Text is set on the object returned by Clone, not on the passed symbol, so the renderer's
        ' template keeps its own Text across records.
        Dim NewTextSymbol As TextSymbol = CType(TextSymbol.Clone, TextSymbol)
        NewTextSymbol.Text = LabelText
        Return NewTextSymbol
    End Function

    ''' <summary>
    ''' Resolves symbol renderers in order into an array of SymbolCollections, one entry per
    ''' renderer that contributed. Unlike the label version, OverrideSymbology clears earlier
    ''' entries only at the moment this renderer actually adds one.
    ''' </summary>
    Friend Function GetSymbolsBasedOnRenderers(ByVal SymbolRenderers As SymbolRendererBaseCollection, ByVal DataTable As System.Data.DataTable) As SymbolCollection()
        ' The 5 is only the starting capacity; the list grows as needed.
        Dim ReturnSymbolRenderers As New System.Collections.ArrayList(5)
        For Each SymbolRendererBase As SymbolRendererBase In SymbolRenderers
            If SymbolRendererBase.Active Then
                Select Case SymbolRendererBase.GetType().Name
                    Case GetType(SymbolRenderer).Name
                        'Get the defaults symbols and add them
                        If SymbolRendererBase.OverrideSymbology Then ReturnSymbolRenderers.Clear()
                        ReturnSymbolRenderers.Add(CType(SymbolRendererBase, SymbolRenderer).Symbols)
                    Case GetType(SymbolValueRenderer).Name
                        'Get the matching collection.
                        Dim SymbolValueRenderer As SymbolValueRenderer = CType(SymbolRendererBase, SymbolValueRenderer)
                        ' Value matching is ordinal and exact: case-sensitive, with no trimming
                        ' beyond what GetFieldFromDataTable already did.
                        Dim CurrentValue As String = GetFieldFromDataTable(SymbolValueRenderer.FieldName, DataTable)
                        For Each Value As SymbolValueRenderer.Value In SymbolValueRenderer.Values
                            ' Inactive values are skipped even when they match; the first active
                            ' match wins.
                            If Value.Active AndAlso String.CompareOrdinal(Value.Value, CurrentValue) = 0 Then
                                If SymbolRendererBase.OverrideSymbology Then ReturnSymbolRenderers.Clear()
                                ReturnSymbolRenderers.Add(Value.Symbols)
                                ' Jumps past the DefaultSymbols step to the next renderer, so
                                ' defaults are used only when no active value matched.
                                GoTo ValueFound
                            End If
                        Next
                        'Add default shapes
                        If SymbolValueRenderer.DefaultSymbols IsNot Nothing Then
                            If SymbolRendererBase.OverrideSymbology Then ReturnSymbolRenderers.Clear()
                            ReturnSymbolRenderers.Add(SymbolValueRenderer.DefaultSymbols)
                        End If

                    Case GetType(SymbolClassBreakRenderer).Name
                        'Get the matching collection.
                        Dim SymbolClassBreakRenderer As SymbolClassBreakRenderer = CType(SymbolRendererBase, SymbolClassBreakRenderer)
                        Dim FieldValueString As String = GetFieldFromDataTable(SymbolClassBreakRenderer.FieldName, DataTable)
                        ' As with labels, the field must hold numeric text for CDbl to succeed.
                        Dim FieldValue As Double = CDbl(FieldValueString)
                        ' Holds the previous break value, so an ordinary break matches only values
                        ' in the band from the last break up to its own. It starts at the lowest
                        ' Double so the first band is open below.
                        Dim LastValue As Double = Double.MinValue

                        ' Example, exclusive, breaks 10, 20 and cap 30: value 15 matches break 20
                        ' (10 <= 15 < 20); value 35 passes both, and then the cap adds its above
                        ' symbols if AboveBreakActive.
                        For Each ClassBreak As SymbolClassBreakRenderer.ClassBreak In SymbolClassBreakRenderer.ClassBreaks
                            If ClassBreak.GetType().Name = GetType(SymbolClassBreakRenderer.ClassBreakCap).Name Then
                                Dim ClassBreakCap As SymbolClassBreakRenderer.ClassBreakCap _
                                    = CType(ClassBreak, SymbolClassBreakRenderer.ClassBreakCap)
                                If SymbolClassBreakRenderer.BreakValueInclusive = False Then
                                    ' And is not short-circuit, but both sides are plain
                                    ' comparisons, so evaluating both has no side effects.
                                    If ClassBreakCap.BreakValue > FieldValue And LastValue <= FieldValue Then
                                        ' If the cap's band matches but the cap is inactive,
                                        ' nothing is added and the above side is not tried,
                                        ' because ElseIf is skipped.
                                        If ClassBreakCap.Active Then
                                            If SymbolRendererBase.OverrideSymbology Then ReturnSymbolRenderers.Clear()
                                            ReturnSymbolRenderers.Add(ClassBreakCap.BelowBreakSymbols)
                                        End If
                                    ElseIf ClassBreakCap.AboveBreakActive AndAlso ClassBreakCap.BreakValue <= FieldValue Then
                                        If SymbolRendererBase.OverrideSymbology Then ReturnSymbolRenderers.Clear()
                                        ReturnSymbolRenderers.Add(ClassBreakCap.AboveBreakSymbols)
                                    End If
                                Else
                                    If ClassBreakCap.BreakValue >= FieldValue And LastValue <= FieldValue Then
                                        If ClassBreakCap.Active Then
                                            If SymbolRendererBase.OverrideSymbology Then ReturnSymbolRenderers.Clear()
                                            ReturnSymbolRenderers.Add(ClassBreakCap.BelowBreakSymbols)
                                        End If
                                    ElseIf ClassBreakCap.AboveBreakActive AndAlso ClassBreakCap.BreakValue <= FieldValue Then
                                        If SymbolRendererBase.OverrideSymbology Then ReturnSymbolRenderers.Clear()
                                        ReturnSymbolRenderers.Add(ClassBreakCap.AboveBreakSymbols)
                                    End If
                                End If
                                ' The cap ends the scan whether or not it added anything.
                                Exit For
                            Else
                                If SymbolClassBreakRenderer.BreakValueInclusive = False Then
                                    If ClassBreak.BreakValue > FieldValue And LastValue <= FieldValue Then
                                        ' An inactive matching break neither adds nor stops the
                                        ' scan, so a later break whose band also holds the value
                                        ' can still match.
                                        If ClassBreak.Active Then
                                            If SymbolRendererBase.OverrideSymbology Then ReturnSymbolRenderers.Clear()
                                            ReturnSymbolRenderers.Add(ClassBreak.BelowBreakSymbols)
                                            Exit For
                                        End If
                                    End If
                                Else
                                    ' Inclusive mode lets a value equal to the break fall into
                                    ' that break's band; AndAlso folds the Active test into the
                                    ' same condition.
                                    If ClassBreak.BreakValue >= FieldValue And LastValue <= FieldValue AndAlso ClassBreak.Active Then
                                        If SymbolRendererBase.OverrideSymbology Then ReturnSymbolRenderers.Clear()
                                        ReturnSymbolRenderers.Add(ClassBreak.BelowBreakSymbols)
                                        Exit For
                                    End If
                                End If
                            End If
                            ' Updated after every ordinary break, matched or not, so each band
                            ' starts at the previous break in list order; the breaks are expected
                            ' to be listed in ascending order.
                            LastValue = ClassBreak.BreakValue
                        Next
                    Case GetType(SymbolCustomRenderer).Name
                        Dim SymbolCustomRenderer As SymbolCustomRenderer = CType(SymbolRendererBase, SymbolCustomRenderer)
                        Dim SymbolCollection As New SymbolCollection
                        ' Index 0 and Nothing are passed, and whatever the renderer places in
                        ' SymbolCollection is added, even if it is empty.
                        SymbolCustomRenderer.RenderCustomRecord(0, Nothing, SymbolCollection)
                        'Add the collection to the return results
                        If SymbolRendererBase.OverrideSymbology Then ReturnSymbolRenderers.Clear()
                        ReturnSymbolRenderers.Add(SymbolCollection)
                End Select
            End If
' Target of the GoTo in the value renderer; it sits inside the loop, so the scan resumes with the
' next renderer.
ValueFound:
        Next

        'return an array
        Dim ReturnValue(ReturnSymbolRenderers.Count - 1) As SymbolCollection
        ' Copies into a typed array; with no entries the upper bound is -1 and the result is
        ' empty.
        For LengthVar As Integer = 0 To ReturnSymbolRenderers.Count - 1
            ReturnValue(LengthVar) = CType(ReturnSymbolRenderers(LengthVar), SymbolCollection)
        Next
        Return ReturnValue
    End Function
#End Region

#Region "Internal functions"

    ''' <summary>
    ''' Measures the view extent StraightRectangle in ThresholdUnit, then returns the first active
    ''' threshold whose range holds that measure. It returns Nothing when none does. MapWidth
    ''' (pixels) is used only when the unit is Scale.
    ''' </summary>
    Friend Function GetCurrentThresholdBasedOnThresholdUnit(ByVal StraightRectangle As Geometry.StraightRectangle, ByVal MapUnit As Geometry.MapLengthUnits, ByVal MapWidth As Integer) As Threshold
        Dim ReturnValue As Threshold
        Dim CurrentScale As Double
        ' Enum values are compared through their names.
        If ThresholdUnit.ToString <> Geometry.ThresholdUnits.Scale.ToString Then
            Dim MeasureUnits As Geometry.MapLengthUnits
            ' For threshold units not listed here, MeasureUnits keeps the enum's default value.
            Select Case ThresholdUnit.ToString()
                Case Geometry.ThresholdUnits.Feet.ToString : MeasureUnits = Geometry.MapLengthUnits.Feet
                Case Geometry.ThresholdUnits.Inches.ToString : MeasureUnits = Geometry.MapLengthUnits.Inches
                Case Geometry.ThresholdUnits.Kilometres.ToString : MeasureUnits = Geometry.MapLengthUnits.Kilometres
                Case Geometry.ThresholdUnits.Metres.ToString : MeasureUnits = Geometry.MapLengthUnits.Metres
                Case Geometry.ThresholdUnits.Miles.ToString : MeasureUnits = Geometry.MapLengthUnits.Miles
                Case Geometry.ThresholdUnits.Yards.ToString : MeasureUnits = Geometry.MapLengthUnits.Yards
            End Select
            If MapUnit <> Geometry.MapLengthUnits.DecimalDegrees Then
                ' Projected map units: the measure is the length of the top edge, converted from
                ' MapUnit into the threshold unit.
                CurrentScale = Geometry.Conversion.ConvertMeasureUnits(Geometry.MapGeometry.GetDistanceBetweenTwoPointShapes(StraightRectangle.UpperLeftPoint, StraightRectangle.UpperRightPoint), MapUnit, MeasureUnits)
            Else
                ' Geographic map with a length unit: the distance is measured between the
                ' midpoints of the left and right edges, at mid-height. For example, a view from
                ' latitude 40 to 50 is measured at 45, which in degree coordinates usually differs
                ' from the top-edge distance.
                If ThresholdUnit <> Geometry.ThresholdUnits.DecimalDegrees Then
                    Dim Point1 As New Geometry.PointShape
                    Dim Point2 As New Geometry.PointShape
                    Point1.X = StraightRectangle.UpperLeftPoint.X
                    Point1.Y = StraightRectangle.LowerLeftPoint.Y + ((StraightRectangle.UpperLeftPoint.Y - StraightRectangle.LowerLeftPoint.Y) / 2)
                    Point2.X = StraightRectangle.LowerRightPoint.X
                    Point2.Y = StraightRectangle.LowerRightPoint.Y + ((StraightRectangle.UpperRightPoint.Y - StraightRectangle.LowerRightPoint.Y) / 2)
                    CurrentScale = Geometry.DecimalDegrees.GetDistanceFromDecimalDegrees(Point2, Point1, MeasureUnits)
                Else
                    ' Degrees on both sides: the rectangle width in degrees is used as is, without
                    ' conversion.
                    CurrentScale = StraightRectangle.Width
                End If
            End If

        Else
            ' Scale unit: derived from the extent, the pixel width of the map and the map unit,
            ' with 96 passed as the first argument.
            CurrentScale = Geometry.MapGeometry.GetScale(96, MapWidth, StraightRectangle.ToRectangleR(), MapUnit)
        End If


        'Loop if for each settings object
        For Each Threshold As Threshold In mThresholds
            ' Both ends of the range are inclusive, and selection rests on the Thresholds
            ' collection alone. When ranges overlap, list order decides: with [0,1000] and
            ' [500,5000] and a measure of 800, the first one wins.
            If Threshold.UpperExtent >= CurrentScale And Threshold.LowerExtent <= CurrentScale AndAlso Threshold.Active Then
                Return Threshold
            End If
        Next
    End Function

#End Region

    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        ' The managed cleanup runs first, then the GC is told this object needs no finalization.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With Disposing True, every item in the collections the shape currently holds is disposed, so
    ''' collections given in through setters are owned by the shape from then on. With False, only
    ''' the disposed flag is set.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal Disposing As Boolean)
        If Not Me.mDisposed Then
            If Disposing Then
                ' Any failure while disposing is rethrown wrapped with the method name, and the
                ' inner exception keeps the original cause.
                Try
                    For LengthVar As Integer = 0 To mSymbols.Count - 1
                        mSymbols(LengthVar).Dispose()
                    Next

                    For LengthVar As Integer = 0 To mTextSymbols.Count - 1
                        mTextSymbols(LengthVar).Dispose()
                    Next

                    For LengthVar As Integer = 0 To mThresholds.Count - 1
                        mThresholds(LengthVar).Dispose()
                    Next

                    For LengthVar As Integer = 0 To mSymbolRenderers.Count - 1
                        mSymbolRenderers(LengthVar).Dispose()
                    Next

                    For LengthVar As Integer = 0 To mLabelRenderers.Count - 1
                        mLabelRenderers(LengthVar).Dispose()
                    Next

                    ' The data table exists only if DataTable was read or assigned, hence the null
                    ' check.
                    If mDataTable IsNot Nothing Then mDataTable.Dispose()

                Catch exception As Exception
                    Throw New Exception("BaseMapShape.Dispose(boolean) failed.", exception)
                End Try
            End If
        End If
        ' Reached only when nothing was thrown, so after a failed pass the flag stays False and a
        ' later Dispose starts again from the first collection.
        Me.mDisposed = True
    End Sub
End Class
