' Wraps an area geometry as a map shape on top of BaseMapShape, which holds the geometry, symbols,
' thresholds and tolerances. Each constructor stores the geometry. Some also add one symbol or set
' a whole symbol collection, and some set lower and upper thresholds with their unit. Each
' constructor ends by setting InfoTolerance and DragTolerance to zero. The Shape property reads
' and writes the same inherited BaseShape.
Imports MapSuite.Geometry

Public Class AreaMapShape
    Inherits BaseMapShape

    Private mTranslatable As Boolean = True
    Private mRotatable As Boolean = True
    Private mScalable As Boolean = True

    Public Sub New()
        InfoTolerance = 0
        DragTolerance = 0
    End Sub

    Public Sub New(ByVal Shape As BaseAreaShape)
        BaseShape = Shape
        InfoTolerance = 0
        DragTolerance = 0
    End Sub

    Public Sub New(ByVal Shape As BaseAreaShape, ByVal AreaSymbol As AreaSymbol)
        BaseShape = Shape
        ' Adds to the collection the base class already holds, so any symbols already in it stay.
        MyBase.Symbols.Add(AreaSymbol)
        InfoTolerance = 0
        DragTolerance = 0
    End Sub
    Public Sub New(ByVal Shape As BaseAreaShape, ByVal Symbols As SymbolCollection)
        BaseShape = Shape
        ' Replaces the inherited collection instead of adding to it.
        MyBase.Symbols = Symbols
        InfoTolerance = 0
        DragTolerance = 0
    End Sub

    Public Sub New(ByVal Shape As BaseAreaShape, ByVal LowerThreshold As Double, ByVal UpperThreshold As Double, ByVal ThresholdUnit As ThresholdUnits)
        BaseShape = Shape
        MyBase.LowerThreshold = LowerThreshold
        MyBase.UpperThreshold = UpperThreshold
        MyBase.ThresholdUnit = ThresholdUnit
        InfoTolerance = 0
        DragTolerance = 0
    End Sub
    Public Sub New(ByVal Shape As BaseAreaShape, ByVal AreaSymbol As AreaSymbol, ByVal LowerThreshold As Double, ByVal UpperThreshold As Double, ByVal ThresholdUnit As ThresholdUnits)
        BaseShape = Shape
        MyBase.Symbols.Add(AreaSymbol)
        MyBase.LowerThreshold = LowerThreshold
        MyBase.UpperThreshold = UpperThreshold
        MyBase.ThresholdUnit = ThresholdUnit
        InfoTolerance = 0
        DragTolerance = 0
    End Sub
    Public Sub New(ByVal Shape As BaseAreaShape, ByVal Symbols As SymbolCollection, ByVal LowerThreshold As Double, ByVal UpperThreshold As Double, ByVal ThresholdUnit As ThresholdUnits)
        BaseShape = Shape
        MyBase.Symbols = Symbols
        MyBase.LowerThreshold = LowerThreshold
        MyBase.UpperThreshold = UpperThreshold
        MyBase.ThresholdUnit = ThresholdUnit
        InfoTolerance = 0
        DragTolerance = 0
    End Sub

    Public Property Shape() As BaseAreaShape
        Get
            ' The setter takes only area shapes, so this is the typed way to swap the geometry
            ' after construction.
            Return MyBase.BaseShape
        End Get
        Set(ByVal Value As BaseAreaShape)
            MyBase.BaseShape = Value
        End Set
    End Property

#Region " IDisposable "

    Private mDisposed As Boolean = False
#End Region

    ''' <summary>
    ''' mDisposed makes a second call do nothing. The Finally still hands off to the base Dispose if
    ''' anything before it throws.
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
