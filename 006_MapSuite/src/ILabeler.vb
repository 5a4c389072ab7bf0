' Contract for drawing labels on a GraphicsX surface for four geometry kinds: polygons,
' multi-lines, multi-points and points. Every overload takes the same text-symbol and symbol
' arrays and the canvas size, and only the geometry array differs. LabeledAreas is passed by
' reference, so an implementation can replace the caller's array of labelled areas.
Imports System.Drawing
Imports MapSuite.Geometry

Public Interface ILabeler
    Overloads Sub DrawLabels(ByVal g As GalriLix.Drawing.GraphicsX, ByVal TextSymbolArrays() As Array, ByVal SymbolArrays() As Array, ByVal Polygons As PolygonF(), ByRef LabeledAreas As SimplePolygonF(), ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer)
    Overloads Sub DrawLabels(ByVal g As GalriLix.Drawing.GraphicsX, ByVal TextSymbolArrays() As Array, ByVal SymbolArrays() As Array, ByVal MultiLines As MultiLineF(), ByRef LabeledAreas As SimplePolygonF(), ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer)
    Overloads Sub DrawLabels(ByVal g As GalriLix.Drawing.GraphicsX, ByVal TextSymbolArrays() As Array, ByVal SymbolArrays() As Array, ByVal MultiPoints As MultiPointF(), ByRef LabeledAreas As SimplePolygonF(), ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer)
    Overloads Sub DrawLabels(ByVal g As GalriLix.Drawing.GraphicsX, ByVal TextSymbolArrays() As Array, ByVal SymbolArrays() As Array, ByVal Points As GalriLix.Drawing.PointF(), ByRef LabeledAreas As SimplePolygonF(), ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer)
End Interface
