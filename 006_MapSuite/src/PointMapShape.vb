''' <summary>
''' Map shape whose geometry is a point. Every constructor sets InfoTolerance and DragTolerance
''' to 10 pixels; the base class leaves both at 0.
''' </summary>
Public Class PointMapShape : Inherits BaseMapShape
    Private mDisposed As Boolean

    ''' <summary>New instance of a pointmapshape</summary>
    Public Sub New()
        ' BaseShape stays Nothing until Shape or BaseShape is assigned.
        InfoTolerance = 10
        DragTolerance = 10
    End Sub

    ''' <summary>New instance of a pointmapshape</summary>
    ''' <param name="Shape">The shape that must be used as the base shape for the mapshape</param>
    Public Sub New(ByVal Shape As Geometry.BasePointShape)
        BaseShape = Shape
        InfoTolerance = 10
        DragTolerance = 10
    End Sub

    ''' <summary>New instance of a pointmapshape</summary>
    ''' <param name="Shape">The shape that must be used as the base shape for the mapshape</param>
    ''' <param name="PointSymbol">The first symbol to add to the symbolcollection used for drawing</param>
    Public Sub New(ByVal Shape As Geometry.BasePointShape, ByVal PointSymbol As PointSymbol)
        BaseShape = Shape
        ' Adds to the empty collection created by the base class, so the shape starts with
        ' exactly this symbol.
        Symbols.Add(PointSymbol)
        InfoTolerance = 10
        DragTolerance = 10
    End Sub

    ''' <summary>New instance of a pointmapshape</summary>
    ''' <param name="Shape">The shape that must be used as the base shape for the mapshape</param>
    ''' <param name="Symbols">The symbol collection used for drawing</param>
    Public Sub New(ByVal Shape As Geometry.BasePointShape, ByVal Symbols As SymbolCollection)
        BaseShape = Shape
        ' Replaces the base collection with the caller's instance. Dispose disposes its
        ' symbols, so a collection shared between shapes is released when either shape is
        ' disposed.
        Me.Symbols = Symbols
        InfoTolerance = 10
        DragTolerance = 10
    End Sub

    ''' <summary>New instance of a pointmapshape with thresholds</summary>
    ''' <param name="Shape">The shape that must be used as the base shape for the mapshape</param>
    ''' <param name="LowerThreshold">The lowerthreshold for the shape. When switching to the next display dimension < LowerThreshold, the shapes that
    ''' are based on the previous display level are not shown. (if it is, overlapping might occur)</param>
    ''' <param name="UpperThreshold">The upperthreshold for the shape. When switching to the next display dimension > UpperThreshold, the shapes that
    ''' are based on the next display level are now shown, until the lowerthreshold of the next level is reached.</param>
    ''' <param name="ThresholdUnit">The unit used for comparing the thresholds. Measureunits (metres, kilometres, feet) use the selected mapunit. DecimalDegrees or Scale require DecimalDegrees and WorldMapUnits</param>
    Public Sub New(ByVal Shape As Geometry.BasePointShape, ByVal LowerThreshold As Double, ByVal UpperThreshold As Double, ByVal ThresholdUnit As Geometry.ThresholdUnits)
        BaseShape = Shape
        Me.LowerThreshold = LowerThreshold
        Me.UpperThreshold = UpperThreshold
        Me.ThresholdUnit = ThresholdUnit
        ' Unlike the other constructors that take no symbol, this one adds a default
        ' PointSymbol, so the shape starts with one symbol.
        Symbols.Add(New PointSymbol)
        InfoTolerance = 10
        DragTolerance = 10
    End Sub

    ''' <summary>New instance of a pointmapshape with thresholds</summary>
    ''' <param name="Shape">The shape that must be used as the base shape for the mapshape</param>
    ''' <param name="PointSymbol">The first symbol to add to the symbolcollection used for drawing</param>
    ''' <param name="LowerThreshold">The lowerthreshold for the shape. When switching to the next display dimension < LowerThreshold, the shapes that
    ''' are based on the previous display level are not shown. (if it is, overlapping might occur)</param>
    ''' <param name="UpperThreshold">The upperthreshold for the shape. When switching to the next display dimension > UpperThreshold, the shapes that
    ''' are based on the next display level are now shown, until the lowerthreshold of the next level is reached.</param>
    ''' <param name="ThresholdUnit">The unit used for comparing the thresholds. Measureunits (metres, kilometres, feet) use the selected mapunit. DecimalDegrees or Scale require DecimalDegrees and WorldMapUnits</param>
    Public Sub New(ByVal Shape As Geometry.BasePointShape, ByVal PointSymbol As PointSymbol, ByVal LowerThreshold As Double, ByVal UpperThreshold As Double, ByVal ThresholdUnit As Geometry.ThresholdUnits)
        BaseShape = Shape
        Symbols.Add(PointSymbol)
        Me.LowerThreshold = LowerThreshold
        Me.UpperThreshold = UpperThreshold
        Me.ThresholdUnit = ThresholdUnit
        InfoTolerance = 10
        DragTolerance = 10
    End Sub

    ''' <summary>New instance of a pointmapshape with thresholds</summary>
    ''' <param name="Shape">The shape that must be used as the base shape for the mapshape</param>
    ''' <param name="Symbols">The symbol collection used for drawing</param>
    ''' <param name="LowerThreshold">The lowerthreshold for the shape. When switching to the next display dimension < LowerThreshold, the shapes that
    ''' are based on the previous display level are not shown. (if it is, overlapping might occur)</param>
    ''' <param name="UpperThreshold">The upperthreshold for the shape. When switching to the next display dimension > UpperThreshold, the shapes that
    ''' are based on the next display level are now shown, until the lowerthreshold of the next level is reached.</param>
    ''' <param name="ThresholdUnit">The unit used for comparing the thresholds. Measureunits (metres, kilometres, feet) use the selected mapunit. DecimalDegrees or Scale require DecimalDegrees and WorldMapUnits</param>
    Public Sub New(ByVal Shape As Geometry.BasePointShape, ByVal Symbols As SymbolCollection, ByVal LowerThreshold As Double, ByVal UpperThreshold As Double, ByVal ThresholdUnit As Geometry.ThresholdUnits)
        BaseShape = Shape
        Me.Symbols = Symbols
        Me.LowerThreshold = LowerThreshold
        Me.UpperThreshold = UpperThreshold
        Me.ThresholdUnit = ThresholdUnit
        InfoTolerance = 10
        DragTolerance = 10
    End Sub

    ''' <summary>Gets or sets the point base shape. This represents a the delegate implementation of the BaseShape function of the basemapshape</summary>
    Public Property Shape() As Geometry.BasePointShape
        Get
            ' Raises InvalidCastException if BaseShape was set through the base property to a
            ' shape that is not a point; Nothing passes through.
            Return CType(BaseShape, Geometry.BasePointShape)
        End Get
        Set(ByVal Value As Geometry.BasePointShape)
            BaseShape = Value
        End Set
    End Property

    ''' <summary>
    ''' Keeps its own flag because the base flag is private. The flag is set before the base
    ''' call, so if the base Dispose throws, later calls from here do not retry it.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not mDisposed Then
            Try
                mDisposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub

End Class
