' Real-coordinate geometry built from nested point arrays: a part holds points, and lines and
' polygons hold parts.
Option Explicit On
Option Strict On

Namespace Geometry
    Public Structure MultiLineR
        Dim Parts() As PartR
    End Structure

    Public Structure MultiPointR
        Dim Points() As PointR
    End Structure

    Public Structure PartR
        Dim Points() As PointR
    End Structure

    Public Structure PolygonR
        Dim Parts() As PartR
    End Structure
End Namespace
