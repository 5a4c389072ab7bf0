' Locates one record in its file and keeps its type, point and bounding box.
Option Explicit On
Option Strict On
Imports MapSuite.Geometry
Friend Structure IndexRecord
    Dim RecordNumber As Integer
    Dim Offset As Integer
    Dim Point As PointR
    Dim ContentLength As Integer
    Dim BoundingBox As RectangleR
    Dim RecordType As Integer
End Structure
