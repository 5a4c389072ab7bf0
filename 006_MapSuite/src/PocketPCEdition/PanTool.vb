' Holds the state of one pan gesture: whether panning is under way, pixel start and current
' positions, world points, an icon and a new extent.
Option Strict On
Option Explicit On
Imports MapSuite.Geometry

Namespace PocketPCEdition
    Friend Structure PanTool
        Dim IsPanning As Boolean
        Dim InitX As Integer
        Dim InitY As Integer
        Dim CurrentX As Integer
        Dim CurrentY As Integer
        Dim InitPointC As PointR
        Dim FinishPointC As PointR
        Dim InitCenterPointC As PointR
        Dim Icon As GalriLix.Drawing.BitmapX
        Dim NewExtent As RectangleR
    End Structure

End Namespace
