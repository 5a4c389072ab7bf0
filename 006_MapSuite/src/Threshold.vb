Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System
Imports MapSuite.Geometry

''' <summary>Represents the threshold class that is used to label and show data within specified extents.</summary>
''' <remarks></remarks>
Public Class Threshold
    Inherits GeneralBase
    Implements IDisposable

#Region "Private variables"
    ''' <summary>
    ''' Both collections are disposed with the threshold, so renderers placed here are owned by
    ''' it.
    ''' </summary>
    Private mSymbolRenderers As New SymbolRendererBaseCollection
    Private mLabelRenderers As New LabelRendererBaseCollection
    ''' <summary>
    ''' The default upper bound is far above any extent width, so a threshold built with no
    ''' bounds is unlimited above.
    ''' </summary>
    Private mUpperThreshold As Double = 1.7976931348623158E+307
    ''' <summary>
    ''' The lower bound starts at 0, so with the defaults every extent width qualifies from
    ''' below.
    ''' </summary>
    Private mLowerThreshold As Double
    Private mActive As Boolean = True
    Private mName As String
    Private mLabelingPlugin As ILabeler
    Private mLabeler As New DefaultLabeler
    Private mDisposed As Boolean
    Private mClipPolygonForLabeling As Boolean
    Private mGeneralizedPolygonForLabeling As Integer = 10
#End Region

#Region "Constructors"
    'Constructors
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The upper bound comes first. Nothing checks that LowerThreshold is at most
    ''' UpperThreshold; if it is larger and the threshold is in map units, no width can pass.
    ''' </summary>
    Public Sub New(ByVal UpperThreshold As Double, ByVal LowerThreshold As Double)
        mUpperThreshold = UpperThreshold
        mLowerThreshold = LowerThreshold
    End Sub

    Public Sub New(ByVal UpperThreshold As Double, ByVal LowerThreshold As Double, ByVal SymbolRenderers As SymbolRendererBaseCollection)
        mUpperThreshold = UpperThreshold
        mLowerThreshold = LowerThreshold
        ' The collection is stored, not copied. Disposing this threshold disposes its
        ' renderers, so a collection shared between thresholds is released by whichever one is
        ' disposed first.
        mSymbolRenderers = SymbolRenderers
    End Sub

    Public Sub New(ByVal UpperThreshold As Double, ByVal LowerThreshold As Double, ByVal SymbolRenderers As SymbolRendererBaseCollection, ByVal LabelRenderers As LabelRendererBaseCollection)
        mUpperThreshold = UpperThreshold
        mLowerThreshold = LowerThreshold
        mSymbolRenderers = SymbolRenderers
        mLabelRenderers = LabelRenderers
    End Sub
#End Region

#Region "Public properties"
    ''' <summary>Gets or sets the default labeler</summary>
    ''' <value>DefaultLabeler that represents the default labeler of the layer</value>
    ''' <remarks></remarks>
    Public Property DefaultLabeler() As DefaultLabeler
        Get
            Return mLabeler
        End Get
        Set(ByVal value As DefaultLabeler)
            mLabeler = value
        End Set
    End Property

    ''' <summary>Gets or sets the current labeler plugin.</summary>
    ''' <value>An object that implements ILabeler interface.</value>
    ''' <remarks></remarks>
    Public Property LabelerPlugin() As ILabeler
        Get
            Return mLabelingPlugin
        End Get
        Set(ByVal value As ILabeler)
            mLabelingPlugin = value
        End Set
    End Property

    ''' <summary> Gets or sets a value that indicates whether polygon shapes should be clipped for labeling features.</summary>
    ''' <remarks>When labeling polygon shapes that are smaller than the current viewing extent, this label is centered on the visible polygon shape if the ClipPolygonsForLabeling property is set to True. </remarks>
    Public Property ClipPolygonForLabeling() As Boolean
        Get
            Return mClipPolygonForLabeling
        End Get
        Set(ByVal value As Boolean)
            mClipPolygonForLabeling = value
        End Set
    End Property

    ''' <summary> Gets or sets a value that indicates whether polygon shapes should be generalized before labeling features.</summary>
    ''' <remarks>When labeling polygon shapes that are larger than the current viewing extent, this label is centered on the visible portion of the polygon shape if the GeneralizePolygonsForLabeling property is set to true and the current polygon is eligible for generalization. See the GeneralizedPolygonForLabeling property for more information.</remarks>
    Public Property GeneralizedPolygonForLabeling() As Integer
        Get
            Return mGeneralizedPolygonForLabeling
        End Get
        Set(ByVal value As Integer)
            mGeneralizedPolygonForLabeling = value
        End Set
    End Property

    ''' <summary> Gets or sets the symbol renderer for each threshold.</summary>
    ''' <remarks></remarks>
    Public Property SymbolRenderers() As SymbolRendererBaseCollection
        Get
            Return mSymbolRenderers
        End Get
        Set(ByVal value As SymbolRendererBaseCollection)
            mSymbolRenderers = value
        End Set
    End Property

    ''' <summary> Gets or sets the lable renderer for each threshold.</summary>
    ''' <remarks></remarks>
    Public Property LabelRenderers() As LabelRendererBaseCollection
        Get
            Return mLabelRenderers
        End Get
        Set(ByVal value As LabelRendererBaseCollection)
            mLabelRenderers = value
        End Set
    End Property

    ''' <summary> Gets or sets the name of the threshold. </summary>
    ''' <remarks></remarks>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    ''' <summary>Gets or sets the maximum map units for when the threshold is used. </summary>
    ''' <remarks></remarks>
    Public Property UpperExtent() As Double
        Get
            Return mUpperThreshold
        End Get
        Set(ByVal value As Double)
            mUpperThreshold = value
        End Set
    End Property

    ''' <summary>Gets or sets the minimum map units for when the threshold is used. </summary>
    ''' <remarks>Defaults to 0.</remarks>
    Public Property LowerExtent() As Double
        Get
            Return mLowerThreshold
        End Get
        Set(ByVal value As Double)
            mLowerThreshold = value
        End Set
    End Property

    ''' <summary>Gets or sets a value indicated whether the Threshold is being used. </summary>
    ''' <remarks></remarks>
    Public Property Active() As Boolean
        Get
            Return mActive
        End Get
        Set(ByVal value As Boolean)
            mActive = value
        End Set
    End Property
#End Region

#Region "Public methods"
    ''' <summary>Determines whether the threhold is in effect with the specified extent.</summary>
    ''' <param name="MapUnit">Lenght unit of current map. </param>
    ''' <param name="CurrentExtent">Current embedded rectangle. </param>
    ''' <param name="PixelPerInch">Dots per inch value. </param>
    ''' <param name="Width">Width of the screen. </param>
    ''' <param name="ThresholdExtentUnit">Threshold unit type.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsWithinCurrentExtent(ByVal MapUnit As MapLengthUnits, ByVal CurrentExtent As RectangleR, ByVal PixelPerInch As Single, ByVal Width As Integer, ByVal ThresholdExtentUnit As ThresholdUnits) As Boolean
        ' Both bounds are converted to map units for the current view, since scale and
        ' latitude change them from one view to the next.
        Dim lowerExtentInMapUnits As Double = GetLowerExtentInMapUnit(MapUnit, CurrentExtent, PixelPerInch, Width, ThresholdExtentUnit)
        Dim upperExtentInMapUnits As Double = GetUpperExtentInMapUnit(MapUnit, CurrentExtent, PixelPerInch, Width, ThresholdExtentUnit)
        ' Only the view width is tested, and both ends are inclusive. For example, bounds 0 to
        ' 1000 in map units pass a width of 1000 and reject 1000.1.
        If CurrentExtent.Width >= lowerExtentInMapUnits And CurrentExtent.Width <= upperExtentInMapUnits Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>Gets the lower Extent in map units.</summary>
    ''' <param name="MapUnit">Lenght unit of current map. </param>
    ''' <param name="CurrentExtent">Current embedded rectangle. </param>
    ''' <param name="PixelPerInch">Dots per inch value. </param>
    ''' <param name="Width">Width of the screen. </param>
    ''' <param name="ThresholdExtentUnit">Threshold unit type. </param>
    ''' <returns>Lower extent in map unit</returns>
    ''' <remarks></remarks>
    Public Function GetLowerExtentInMapUnit(ByVal MapUnit As MapLengthUnits, ByVal CurrentExtent As RectangleR, ByVal PixelPerInch As Single, ByVal Width As Integer, ByVal ThresholdExtentUnit As ThresholdUnits) As Double
        Dim result As Double
        ' This compares values of two enum types, so length units must have the same numeric
        ' values in ThresholdUnits and MapLengthUnits. The CType below relies on the same
        ' rule.
        If ThresholdExtentUnit = MapUnit Then
            result = Me.LowerExtent
        ElseIf MapUnit <> MapLengthUnits.DecimalDegrees Then
            If ThresholdExtentUnit <> ThresholdUnits.Scale Then
                result = Conversion.ConvertMeasureUnits(Me.LowerExtent, CType(ThresholdExtentUnit, MapLengthUnits), MapUnit)
            Else
                ' A Scale bound depends on the view, so it is turned into an extent width from
                ' the screen Width in pixels and PixelPerInch.
                result = MapGeometry.GetExtentWidthBasedOnScale(PixelPerInch, Width, CurrentExtent, Me.LowerExtent, MapUnit)
            End If
        Else
            If ThresholdExtentUnit <> ThresholdUnits.Scale Then
                ' A distance spans a different number of degrees of longitude at each
                ' latitude, so the centre latitude of the view is used. A view from latitude
                ' 30 with height 20 gives 40.
                Dim currentLat As Double = CurrentExtent.LowerLeftPoint.Y + CurrentExtent.Height / 2
                result = DecimalDegrees.GetLongitudeDifferenceFromDistance(Me.LowerExtent, CType(ThresholdExtentUnit, MapLengthUnits), currentLat)
            Else
                result = MapGeometry.GetExtentWidthBasedOnScale(PixelPerInch, Width, CurrentExtent, Me.LowerExtent, MapUnit)
            End If
        End If

        Return result
    End Function

    ''' <summary>Gets the upper extent in map units</summary>
    ''' <param name="MapUnit">Length unit of current map.</param>
    ''' <param name="CurrentExtent">Current rectangle. </param>
    ''' <param name="PixelPerInch">Dots per inch value.</param>
    ''' <param name="Width">Width of the screen.</param>
    ''' <param name="ThresholdExtentUnit">Threshold unit type.</param>
    ''' <returns>Upper extent in map unit</returns>
    ''' <remarks></remarks>
    Public Function GetUpperExtentInMapUnit(ByVal MapUnit As MapLengthUnits, ByVal CurrentExtent As RectangleR, ByVal PixelPerInch As Single, ByVal Width As Integer, ByVal ThresholdExtentUnit As ThresholdUnits) As Double
        Dim result As Double
        If ThresholdExtentUnit = MapUnit Then
            result = Me.UpperExtent
        ElseIf MapUnit <> MapLengthUnits.DecimalDegrees Then
            If ThresholdExtentUnit <> ThresholdUnits.Scale Then
                result = Conversion.ConvertMeasureUnits(Me.UpperExtent, CType(ThresholdExtentUnit, MapLengthUnits), MapUnit)
            Else
                result = MapGeometry.GetExtentWidthBasedOnScale(PixelPerInch, Width, CurrentExtent, Me.UpperExtent, MapUnit)
            End If
        Else
            If ThresholdExtentUnit <> ThresholdUnits.Scale Then
                Dim currentLat As Double = CurrentExtent.LowerLeftPoint.Y + CurrentExtent.Height / 2
                ' 720 degrees is twice the full longitude range, so any view width passes the
                ' upper check, and Double.MaxValue is never converted.
                If Me.UpperExtent <> Double.MaxValue Then
                    result = DecimalDegrees.GetLongitudeDifferenceFromDistance(Me.UpperExtent, CType(ThresholdExtentUnit, MapLengthUnits), currentLat)
                Else
                    result = 720
                End If
            Else
                result = MapGeometry.GetExtentWidthBasedOnScale(PixelPerInch, Width, CurrentExtent, Me.UpperExtent, MapUnit)
            End If
        End If

        Return result
    End Function
#End Region

#Region "IDisposable Members"

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal Disposing As Boolean)
        ' Only the first call does work, because mDisposed is set on every path, including
        ' Disposing False.
        If Not Me.mDisposed Then
            If Disposing Then
                ' Exceptions from renderer disposal are swallowed, so Dispose does not throw
                ' from here.
                Try
                    Dim i As Integer
                    For i = 0 To SymbolRenderers.Count - 1
                        SymbolRenderers(i).Dispose()
                    Next i

                    For i = 0 To LabelRenderers.Count - 1
                        LabelRenderers(i).Dispose()
                    Next i
                Catch
                End Try
            End If
        End If
        Me.mDisposed = True
    End Sub
#End Region

End Class
