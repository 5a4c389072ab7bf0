Option Explicit On
Option Strict Off

Imports System.Collections
Imports GalriLix
Imports MapSuite.Geometry
Imports GalriLix.DrawingFP

Namespace Geometry
''' <summary>
''' Shared geometry helpers with no state of their own. World coordinates have Y pointing up, so an
''' extent's upper-left corner holds the smallest X and the largest Y. Canvas coordinates are pixels
''' with Y pointing down. The Y flip in the conversions below comes from that ordering of the
''' corners.
''' </summary>
Friend Class MapGeometry

#Region "Screen Coordinates - World Coordinates"

    ''' <summary>
    ''' Rotates a PointR around a pivot PointR
    ''' </summary>
    Friend Shared Function RotatePointR(ByVal PointR As PointR, ByVal PivotPointR As PointR, ByVal RadiantAngle As Double) As PointR
        ' Rotates counterclockwise by RadiantAngle radians in a Y-up frame; on a Y-down canvas the
        ' same call turns clockwise. Example: (10,0) rotated about (0,0) by PI/2 gives about
        ' (0,10).
        Dim PointAngle, Distance As Double
        Dim RotatedPointR As New PointR()

        Distance = Math.Sqrt(Math.Pow((PointR.X - PivotPointR.X), 2) + Math.Pow((PointR.Y - PivotPointR.Y), 2))

        ' A point on the pivot has no angle. Its tangent would be 0/0 and the result NaN, so it is
        ' returned unchanged.
        If Distance <> 0 Then
            Dim Tangent As Double = (PointR.Y - PivotPointR.Y) / (PointR.X - PivotPointR.X)
            PointAngle = Math.Atan(Tangent)

            ' Atan only covers -PI/2 to PI/2, so every point left of the pivot needs PI added.
            ' Below the pivot its tangent is positive; at or above the pivot its angle is zero or
            ' negative. Together the two tests catch all of these cases. Points right of the pivot
            ' keep the Atan value.
            If (PointAngle <= 0 Or PointR.Y < PivotPointR.Y) AndAlso PointR.X < PivotPointR.X Then
                PointAngle = Math.PI + PointAngle
            End If

            Dim X As Double = (Distance * Math.Cos(RadiantAngle + PointAngle)) + PivotPointR.X
            Dim Y As Double = (Distance * Math.Sin(RadiantAngle + PointAngle)) + PivotPointR.Y

            RotatedPointR.X = CType(X, Single)
            RotatedPointR.Y = CType(Y, Single)
        Else
            RotatedPointR.X = PointR.X
            RotatedPointR.Y = PointR.Y
        End If

        Return RotatedPointR
    End Function
    ''' <summary>
    ''' Returns PointR from Screen Coordinates
    ''' on a Map and View extent
    ''' </summary>
    Friend Shared Function ToWorldCoordinates(ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer, ByVal X As Integer, ByVal Y As Integer, Optional ByVal MapRotation As Single = 0.0F) As PointR

        ' Linear map from pixels into the extent. Example: extent (0,100)-(200,0) on a 200x100
        ' map, pixel (50,25) gives X = 0 + 1*50 = 50 and Y = 100 + (-1)*25 = 75. The negative step
        ' is what flips the canvas Y axis. A MapWidth or MapHeight of zero gives an infinite or
        ' NaN coordinate rather than an exception.
        Dim xWorld As Double = Extent.UpperLeftPoint.X + (((Extent.LowerRightPoint.X - Extent.UpperLeftPoint.X) / MapWidth) * X)
        Dim yWorld As Double = Extent.UpperLeftPoint.Y + (((Extent.LowerRightPoint.Y - Extent.UpperLeftPoint.Y) / MapHeight) * Y)

        Dim PointShape As New PointR
        PointShape.X = xWorld
        PointShape.Y = yWorld

        ' Rotation is applied after the linear map, about the extent's centroid, with MapRotation
        ' given in degrees. ToCanvasCoordinates applies no rotation, so the two are inverses only
        ' when MapRotation is 0.
        If MapRotation <> 0.0F Then PointShape = RotatePointR(PointShape, Extent.Centroid, DegreesToRadians(MapRotation))

        Return PointShape
    End Function
    ''' <summary>
    ''' Returns PointR from System PointF
    ''' on a "Canvas" Coordinate System based
    ''' on a Map and View extent
    ''' </summary>
    Friend Shared Function ToWorldCoordinates(ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer, ByVal ControlPointF As GalriLix.Drawing.PointF, Optional ByVal MapRotation As Single = 0.0F) As PointR

        ' Same mapping as the Integer overload, but it keeps sub-pixel canvas positions.
        Dim xWorld As Double = Extent.UpperLeftPoint.X + (((Extent.LowerRightPoint.X - Extent.UpperLeftPoint.X) / MapWidth) * ControlPointF.X)
        Dim yWorld As Double = Extent.UpperLeftPoint.Y + (((Extent.LowerRightPoint.Y - Extent.UpperLeftPoint.Y) / MapHeight) * ControlPointF.Y)

        Dim PointShape As New PointR
        PointShape.X = xWorld
        PointShape.Y = yWorld

        If MapRotation <> 0.0F Then PointShape = RotatePointR(PointShape, Extent.Centroid, DegreesToRadians(MapRotation))
        Return PointShape
    End Function
    ''' <summary>
    ''' Returns the distance between two canvas coordinates based on the current Map extent and view extent
    ''' </summary>
    ''' <param name="Extent">Extent of the current view</param>
    ''' <param name="MapWidth">Width of the Map</param>
    ''' <param name="MapHeight">Height of the Map</param>
    ''' <param name="CanvasPointF1">First Canvas Coordinates of type Point Structure</param>
    ''' <param name="CanvasPointF2">Second Canvas Coordinates of type Point Structure</param>
    ''' <returns>The distance between the two canvas coordinates passed in</returns>
    Friend Shared Function GetDistanceWorldCoordinates(ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer, ByVal CanvasPointF1 As GalriLix.Drawing.PointF, ByVal CanvasPointF2 As GalriLix.Drawing.PointF, Optional ByVal MapRotation As Single = 0.0F) As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        ' Both canvas points go through the linear map used by ToWorldCoordinates, and the result
        ' is a planar distance in map units. MapRotation is not applied; a rotation about a shared
        ' pivot would not change the distance anyway.
        x1 = Extent.UpperLeftPoint.X + (((Extent.LowerRightPoint.X - Extent.UpperLeftPoint.X) / MapWidth) * CanvasPointF1.X)
        y1 = Extent.UpperLeftPoint.Y + (((Extent.LowerRightPoint.Y - Extent.UpperLeftPoint.Y) / MapHeight) * CanvasPointF1.Y)
        x2 = Extent.UpperLeftPoint.X + (((Extent.LowerRightPoint.X - Extent.UpperLeftPoint.X) / MapWidth) * CanvasPointF2.X)
        y2 = Extent.UpperLeftPoint.Y + (((Extent.LowerRightPoint.Y - Extent.UpperLeftPoint.Y) / MapHeight) * CanvasPointF2.Y)
        Dim PointShape1 As New PointR(x1, y1)
        Dim PointShape2 As New PointR(x2, y2)
        Return GetDistanceBetweenTwoPointRs(PointShape1, PointShape2)
    End Function
    ''' <summary>
    ''' Returns the distance between two canvas coordinates based on the current Map extent and view extent
    ''' </summary>
    ''' <returns>The distance between the two canvas coordinates passed in</returns>
    Friend Shared Function GetDistanceWorldCoordinates(ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer, ByVal CanvasPointF1 As GalriLix.Drawing.PointF, ByVal x2 As Single, ByVal y2 As Single, Optional ByVal MapRotation As Single = 0.0F) As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim x2_calc As Double
        Dim y2_calc As Double
        ' Same as the overload above, with the second point given as separate coordinates.
        x1 = Extent.UpperLeftPoint.X + (((Extent.LowerRightPoint.X - Extent.UpperLeftPoint.X) / MapWidth) * CanvasPointF1.X)
        y1 = Extent.UpperLeftPoint.Y + (((Extent.LowerRightPoint.Y - Extent.UpperLeftPoint.Y) / MapHeight) * CanvasPointF1.Y)
        x2_calc = Extent.UpperLeftPoint.X + (((Extent.LowerRightPoint.X - Extent.UpperLeftPoint.X) / MapWidth) * x2)
        y2_calc = Extent.UpperLeftPoint.Y + (((Extent.LowerRightPoint.Y - Extent.UpperLeftPoint.Y) / MapHeight) * y2)
        Dim PointShape1 As New PointR(x1, y1)
        Dim PointShape2 As New PointR(x2_calc, y2_calc)
        Return GetDistanceBetweenTwoPointRs(PointShape1, PointShape2)
    End Function
    ''' <summary>
    ''' Returns System PointF from World Coordinates
    ''' on a Map and View extent
    ''' </summary>
    Friend Shared Function ToCanvasCoordinates(ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer, ByVal X As Double, ByVal Y As Double) As GalriLix.Drawing.PointF
        Dim xMap As Single
        Dim yMap As Single
        ' Inverse of the linear map in ToWorldCoordinates. Example: extent (0,100)-(200,0) on a
        ' 200x100 map, world point (50,75) gives X = 50*1 = 50 and Y = (-25)*(-1) = 25. A
        ' zero-width or zero-height extent divides by zero.
        xMap = (X - Extent.UpperLeftPoint.X) * (MapWidth / (Extent.LowerRightPoint.X - Extent.UpperLeftPoint.X))
        yMap = (Y - Extent.UpperLeftPoint.Y) * (MapHeight / (Extent.LowerRightPoint.Y - Extent.UpperLeftPoint.Y))
        Return New GalriLix.Drawing.PointF(xMap, yMap)
    End Function
    ''' <summary>
    ''' Returns System PointF from World Coordinates
    ''' on a Map and View extent
    ''' </summary>
    Friend Shared Function ToCanvasCoordinates(ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer, ByVal MapPointR As PointR) As GalriLix.Drawing.PointF

        Dim xMap As Double = (MapPointR.X - Extent.UpperLeftPoint.X) * (MapWidth / (Extent.LowerRightPoint.X - Extent.UpperLeftPoint.X))
        Dim yMap As Double = (MapPointR.Y - Extent.UpperLeftPoint.Y) * (MapHeight / (Extent.LowerRightPoint.Y - Extent.UpperLeftPoint.Y))

        Return New GalriLix.Drawing.PointF(CType(xMap, Single), CType(yMap, Single))
    End Function
    ''' <summary>
    ''' Returns the distance between two world coordinates based on the current Map extent and view extent
    ''' </summary>
    ''' <param name="Extent">Extent of the current view</param>
    ''' <param name="MapWidth">Width of the Map</param>
    ''' <param name="MapHeight">Height of the Map</param>
    ''' <param name="WorldPointR1">First World Canvas Coordinates of type PointR</param>
    ''' <param name="WorldPointR2">Second World Coordinates of type PointR</param>
    ''' <returns>The distance between the two world coordinates passed in</returns>
    Friend Shared Function GetDistanceCanvasCoordinates(ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer, ByVal WorldPointR1 As PointR, ByVal WorldPointR2 As PointR) As Single
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        ' Returns the distance in pixels between the two projected points, with no rotation
        ' applied.
        x1 = (WorldPointR1.X - Extent.UpperLeftPoint.X) * (MapWidth / (Extent.LowerRightPoint.X - Extent.UpperLeftPoint.X))
        y1 = (WorldPointR1.Y - Extent.UpperLeftPoint.Y) * (MapHeight / (Extent.LowerRightPoint.Y - Extent.UpperLeftPoint.Y))
        x2 = (WorldPointR2.X - Extent.UpperLeftPoint.X) * (MapWidth / (Extent.LowerRightPoint.X - Extent.UpperLeftPoint.X))
        y2 = (WorldPointR2.Y - Extent.UpperLeftPoint.Y) * (MapHeight / (Extent.LowerRightPoint.Y - Extent.UpperLeftPoint.Y))
        Dim PointShape1 As New PointR(x1, y1)
        Dim PointShape2 As New PointR(x2, y2)
        Return CType(GetDistanceBetweenTwoPointRs(PointShape1, PointShape2), Single)
    End Function
#End Region

#Region "Intersections Methods"

    ''' <summary>
    ''' Tests if two geographic shapes are within a tolerance distance based on two canvas coordinates
    ''' </summary>
    ''' <param name="BaseShape">Geographic shape that should be tested (BaseShape-PointShape-LineShape-Polygon-MultiPoint)</param>
    ''' <param name="PointF">Point of type PointF structure that represent a canvas coordinate</param>
    ''' <param name="Tolerance">Tolerance to use</param>
    ''' <returns>True if the shape is within the tolerance of the canvas coordinate</returns>
    Friend Shared Function IsShapeWithinTolerance(ByVal BaseShape As BaseShape, ByVal PointF As GalriLix.Drawing.PointF, ByVal Tolerance As Integer, ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer) As Boolean
        ' Tolerance is in pixels. Shapes of any type not listed here return False.
        Dim result As Boolean = False

        If TypeOf BaseShape Is PointShape Then
            result = IsPointShapeWithinTolerance(CType(BaseShape, PointShape), PointF, Tolerance, Extent, MapWidth, MapHeight)
        ElseIf TypeOf BaseShape Is MultiPoint Then
            result = IsMultiPointWithinTolerance(CType(BaseShape, MultiPoint), PointF, Tolerance, Extent, MapWidth, MapHeight)
        ElseIf TypeOf BaseShape Is LineShape Then
            result = IsLineShapeWithinTolerance(CType(BaseShape, LineShape), PointF, Tolerance, Extent, MapWidth, MapHeight)
        ElseIf TypeOf BaseShape Is MultiLine Then
            result = IsMultiLineWithinTolerance(CType(BaseShape, MultiLine), PointF, Tolerance, Extent, MapWidth, MapHeight)
        ElseIf TypeOf BaseShape Is BaseAreaShape Then
            result = IsBaseAreaShapeWithinTolerance(CType(BaseShape, BaseAreaShape), PointF, Tolerance, Extent, MapWidth, MapHeight)
        End If
        Return result
    End Function
    Private Shared Function IsPointShapeWithinTolerance(ByVal PointShape As PointShape, ByVal MousePointF As GalriLix.Drawing.PointF, ByVal Tolerance As Integer, ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer) As Boolean

        Dim StraightRectangle As New StraightRectangle()
        Dim UpperLeftPointF As New GalriLix.Drawing.PointF
        Dim LowerRightPointF As New GalriLix.Drawing.PointF
        Dim IsContained As Boolean = False

        'Canvas Coordinates
        Dim CanvasPointF As GalriLix.Drawing.PointF = ToCanvasCoordinates(Extent, MapWidth, MapHeight, PointShape.X, PointShape.Y)

        ' The tolerance is a square 2*Tolerance pixels on a side around the point, built on the
        ' canvas and then taken back to world coordinates so containment is tested in map units.
        ' Example: Tolerance 5 gives a 10x10 pixel square.
        UpperLeftPointF.X = CanvasPointF.X - Tolerance
        UpperLeftPointF.Y = CanvasPointF.Y - Tolerance
        LowerRightPointF.X = CanvasPointF.X + Tolerance
        LowerRightPointF.Y = CanvasPointF.Y + Tolerance

        StraightRectangle.UpperLeftPoint = New PointShape(ToWorldCoordinates(Extent, MapWidth, MapHeight, UpperLeftPointF.X, UpperLeftPointF.Y))
        StraightRectangle.LowerRightPoint = New PointShape(ToWorldCoordinates(Extent, MapWidth, MapHeight, LowerRightPointF.X, LowerRightPointF.Y))

        'World Coordinates
        Dim PointR As PointR = ToWorldCoordinates(Extent, MapWidth, MapHeight, MousePointF)

        ' None of these conversions pass a rotation, so the square and the tap stay in the same
        ' frame.
        If StraightRectangle.Contains(New PointShape(PointR)) Then IsContained = True
        Return IsContained
    End Function
    Private Shared Function IsMultiPointWithinTolerance(ByVal MultiPoint As MultiPoint, ByVal MousePointF As GalriLix.Drawing.PointF, ByVal Tolerance As Integer, ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer) As Boolean
        Dim i As Integer
        ' The array is sized to the point count before the loop. An empty MultiPoint gives an
        ' empty array, and the method returns False.
        Dim MultiPointRectangles(MultiPoint.Points.Count - 1) As Polygon
        Dim UpperLeftPointF, LowerRightPointF As GalriLix.Drawing.PointF

        Dim IsContained As Boolean = False

        For Each PointShape As PointShape In MultiPoint.Points

            Dim MultiPointRectangle As New StraightRectangle
            Dim MultiPointRectanglePoints As New MultiPoint

            MultiPointRectangles(i) = New Polygon()

            Dim CanvasPointF As GalriLix.Drawing.PointF

            'Canvas Coordinates
            CanvasPointF = ToCanvasCoordinates(Extent, MapWidth, MapHeight, PointShape.X, PointShape.Y)

            ' Same tolerance square as IsPointShapeWithinTolerance, 2*Tolerance pixels on a side,
            ' turned into a four-corner polygon.
            UpperLeftPointF.X = CanvasPointF.X - Tolerance
            UpperLeftPointF.Y = CanvasPointF.Y - Tolerance

            Dim UpperLeftPointShape As New PointShape(ToWorldCoordinates(Extent, MapWidth, MapHeight, UpperLeftPointF))

            MultiPointRectangle.UpperLeftPoint = UpperLeftPointShape

            LowerRightPointF.X = CanvasPointF.X + Tolerance
            LowerRightPointF.Y = CanvasPointF.Y + Tolerance

            Dim LowerRightPointShape As New PointShape(ToWorldCoordinates(Extent, MapWidth, MapHeight, LowerRightPointF))

            MultiPointRectangle.LowerRightPoint = LowerRightPointShape

            ' Corners are added in ring order (upper-left, upper-right, lower-right, lower-left)
            ' so the polygon does not cross itself.
            MultiPointRectanglePoints.Points.Add(MultiPointRectangle.UpperLeftPoint)
            MultiPointRectanglePoints.Points.Add(MultiPointRectangle.UpperRightPoint)

            MultiPointRectanglePoints.Points.Add(MultiPointRectangle.LowerRightPoint)
            MultiPointRectanglePoints.Points.Add(MultiPointRectangle.LowerLeftPoint)

            MultiPointRectangles(i).Parts.Add(MultiPointRectanglePoints)

            i += 1
        Next

        'World Coordinates
        Dim PointR As PointR = ToWorldCoordinates(Extent, MapWidth, MapHeight, MousePointF)
        Dim j As Integer

        ' Stops at the first square that holds the tap.
        For j = 0 To MultiPointRectangles.GetLength(0) - 1
            If MultiPointRectangles(j).Contains(New PointShape(PointR)) Then
                IsContained = True
                Exit For
            End If
        Next
        Return IsContained
    End Function
    Private Shared Function IsLineShapeWithinTolerance(ByVal LineShape As LineShape, ByVal MousePointF As GalriLix.Drawing.PointF, ByVal Tolerance As Integer, ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer) As Boolean
        Dim i As Integer
        Dim PointShape1, PointShape2 As PointShape
        Dim UpperLeftPointF As New GalriLix.Drawing.PointF
        Dim Distance As Double
        Dim IsContained As Boolean = False

        Dim BaseAreaShapes As New ArrayList

        ' Builds a buffer for each segment from a circle at each end plus the quadrilateral
        ' between them. A line with fewer than two points builds nothing and returns False.
        For i = 0 To LineShape.Points.Count - 2

            PointShape1 = LineShape.Points(i)

            'Canvas Coordinates
            Dim CanvasPointF As GalriLix.Drawing.PointF = ToCanvasCoordinates(Extent, MapWidth, MapHeight, PointShape1.X, PointShape1.Y)

            ' The radius is the world distance from the vertex to a canvas point offset by
            ' Tolerance in both X and Y. It is therefore the diagonal: when X and Y share a scale,
            ' Tolerance 5 gives a radius of about 7.07 pixels expressed in map units.
            UpperLeftPointF.X = CanvasPointF.X - Tolerance
            UpperLeftPointF.Y = CanvasPointF.Y - Tolerance

            PointShape2 = New PointShape(ToWorldCoordinates(Extent, MapWidth, MapHeight, UpperLeftPointF))
            Distance = GetDistanceBetweenTwoPointShapes(PointShape1, PointShape2)

            'Circle 1
            Dim Ellipse1 As New Ellipse(LineShape.Points(i), Distance, Distance)

            'Circle 2
            Dim Ellipse2 As New Ellipse(LineShape.Points(i + 1), Distance, Distance)

            BaseAreaShapes.Add(Ellipse1)

            ' Each segment adds the circle at its start, and only the last segment adds the circle
            ' at its end, so every vertex gets exactly one circle.
            If i = LineShape.Points.Count - 2 Then BaseAreaShapes.Add(Ellipse2)

            'Tangents from two Circles
            Dim Tangents As Points

            ' The four tangent points come back in ring order, so they can serve directly as the
            ' polygon's single part.
            Tangents = GetTangentsFromTwoCircles(Ellipse1, Ellipse2)

            'Regions from two Lines
            Dim Polygon As New Polygon()
            Dim MultiPoint As MultiPoint

            MultiPoint = New MultiPoint(Tangents)
            Polygon.Parts.Add(MultiPoint)
            BaseAreaShapes.Add(Polygon)
        Next

        Dim PointR As PointR = ToWorldCoordinates(Extent, MapWidth, MapHeight, MousePointF)
        Dim PointShape As New PointShape(PointR)

        ' The tap is inside the buffer when any circle or quadrilateral holds it.
        For Each BaseAreaShape As BaseAreaShape In BaseAreaShapes
            If BaseAreaShape.Contains(PointShape) Then
                IsContained = True
                Exit For
            End If
        Next
        Return IsContained
    End Function
    Private Shared Function IsMultiLineWithinTolerance(ByVal MultiLine As MultiLine, ByVal MousePointF As GalriLix.Drawing.PointF, ByVal Tolerance As Integer, ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer) As Boolean
        ' Returns True as soon as any line is hit; an empty MultiLine returns False.
        For Each LineShape As LineShape In MultiLine.Lines
            If IsLineShapeWithinTolerance(LineShape, MousePointF, Tolerance, Extent, MapWidth, MapHeight) Then Return True
        Next
        Return False
    End Function
    Private Shared Function IsBaseAreaShapeWithinTolerance(ByVal BaseAreaShape As BaseAreaShape, ByVal MousePointF As GalriLix.Drawing.PointF, ByVal Tolerance As Integer, ByVal Extent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer) As Boolean

        Dim StraightRectangle As New StraightRectangle()
        Dim UpperLeftCanvasPointF As New GalriLix.Drawing.PointF
        Dim LowerRightCanvasPointF As New GalriLix.Drawing.PointF
        Dim IsContained As Boolean = False

        'World Coordinates of clicked point
        Dim CanvasPointF As GalriLix.Drawing.PointF = New GalriLix.Drawing.PointF(MousePointF.X, MousePointF.Y)
        ' The tap counts as a hit when the area contains it, when the tolerance square around it
        ' crosses the area, or when that square encloses the whole area (an area smaller than the
        ' square). The final test uses Or, so all three checks run even after a hit.
        Dim PointR As PointR = ToWorldCoordinates(Extent, MapWidth, MapHeight, CanvasPointF)

        'Create RectangleR with tolerance distance
        UpperLeftCanvasPointF.X = MousePointF.X - Tolerance
        UpperLeftCanvasPointF.Y = MousePointF.Y - Tolerance

        LowerRightCanvasPointF.X = MousePointF.X + Tolerance
        LowerRightCanvasPointF.Y = MousePointF.Y + Tolerance

        ' Here the tolerance square is built around the tap, since an area has no single anchor
        ' point to build it around.
        StraightRectangle.UpperLeftPoint = New PointShape(ToWorldCoordinates(Extent, MapWidth, MapHeight, UpperLeftCanvasPointF.X, UpperLeftCanvasPointF.Y))
        StraightRectangle.LowerRightPoint = New PointShape(ToWorldCoordinates(Extent, MapWidth, MapHeight, LowerRightCanvasPointF.X, LowerRightCanvasPointF.Y))

        'Test if clicked PointR is within Tolerance 
        If BaseAreaShape.Contains(New PointShape(PointR)) Or BaseAreaShape.Intersects(StraightRectangle) Or StraightRectangle.Contains(BaseAreaShape) Then IsContained = True

        Return IsContained
    End Function
#End Region

#Region "Distance and Angle"

    Friend Shared Function GetDistanceBetweenTwoPointRs(ByVal PointR1 As PointR, ByVal PointR2 As PointR) As Double
        Return Math.Sqrt(Math.Pow((PointR1.X - PointR2.X), 2) + Math.Pow((PointR1.Y - PointR2.Y), 2))
    End Function
    ''' <summary>
    ''' Bearing of PointR2 as seen from PointR1, with Y up. 0 points toward +Y, 90 toward +X, and
    ''' values grow clockwise, ranging from 0 to just under 360. Examples from (0,0): (1,1) gives
    ''' 45, (1,-1) gives 135, (-1,-1) gives 225.
    ''' </summary>
    Friend Shared Function GetAngleFromTwoPointRs(ByVal PointR1 As PointR, ByVal PointR2 As PointR) As Double
        Dim dAngleR As Double
        Dim dAngleD As Double

        If PointR2.X <> PointR1.X Then
            Dim Slope As Double = (PointR2.Y - PointR1.Y) / (PointR2.X - PointR1.X)
            dAngleR = Math.Atan(Slope)

            dAngleD = dAngleR * (180 / Math.PI)
            ' Atan measures counterclockwise from +X; 90 minus that value measures clockwise from
            ' +Y.
            dAngleD = 90 - dAngleD

            ' Atan returns the same value for a direction and its opposite, so leftward directions
            ' get the half turn added.
            If PointR2.X - PointR1.X < 0 Then dAngleD += 180

        Else
            'ordonnees egales
            If PointR1.Y < PointR2.Y Then
                ' With equal X, straight up gives 0 and anything else gives 180, including two
                ' identical points.
                dAngleD = 0

            Else
                dAngleD = 180
            End If
        End If
        Return dAngleD
    End Function
    Friend Shared Function GetDistanceBetweenTwoPointShapes(ByVal PointShape1 As PointShape, ByVal PointShape2 As PointShape) As Double
        Return Math.Sqrt(Math.Pow((PointShape1.X - PointShape2.X), 2) + Math.Pow((PointShape1.Y - PointShape2.Y), 2))
    End Function
    ''' <summary>
    ''' Returns the distance between a pointshape and a line defined by 2 point shapes
    ''' </summary>
    Friend Shared Function GetDistanceFromPointShapeToLineSegment(ByVal PointShape1Line As PointShape, ByVal PointShape2Line As PointShape, ByVal PointShape As PointShape) As Double
        'Construct a perpendicular line from PointShape to the line formed from PointShape1Line and PointShape2Line
        Return GetDistanceBetweenTwoPointShapes(PointShape, GetNearestPointShapeFromPointShapeToLineSegment(PointShape1Line, PointShape2Line, PointShape))
    End Function
    ''' <summary>
    ''' Returns the nearest PointShape from a LineSegment
    ''' </summary>
    Friend Shared Function GetNearestPointShapeFromPointShapeToLineSegment(ByVal PointShape1Line As PointShape, ByVal PointShape2Line As PointShape, ByVal PointShape As PointShape) As PointShape
        'Construct a perpendicular line from PointShape to the line formed from PointShape1Line and PointShape2Line

        Dim Y1Line As Double
        Dim X1Line As Double
        Dim Y2Line As Double
        Dim X2Line As Double
        Dim ActualX As Double
        Dim ActualY As Double

        ' The endpoints are reordered so that X1Line <= X2Line; the clamping below relies on that
        ' order.
        If PointShape1Line.X > PointShape2Line.X Then
            X1Line = PointShape2Line.X
            Y1Line = PointShape2Line.Y
            X2Line = PointShape1Line.X
            Y2Line = PointShape1Line.Y
        Else
            X1Line = PointShape1Line.X
            Y1Line = PointShape1Line.Y
            X2Line = PointShape2Line.X
            Y2Line = PointShape2Line.Y
        End If

        Dim XPoint As Double = PointShape.X
        Dim YPoint As Double = PointShape.Y

        Dim y_intercept_line As Double
        Dim slope_line As Double
        Dim y_intercept As Double
        Dim slope As Double
        Dim NearestPointShape As New PointShape()

        ' The general case uses slope-intercept form. Vertical and horizontal segments are handled
        ' separately, because one of the two slopes would be infinite.
        If (X2Line <> X1Line) And (Y2Line <> Y1Line) Then
            slope_line = (Y2Line - Y1Line) / (X2Line - X1Line)
            y_intercept_line = Y1Line - (slope_line * X1Line)
            slope = -1 / slope_line
            y_intercept = YPoint - (slope * XPoint)
            ' Foot of the perpendicular. Example: segment (0,0)-(10,10) and point (0,10) give
            ' slope 1 and intercept 0, and a perpendicular with slope -1 and intercept 10. So
            ' ActualX = (10-0)/(1+1) = 5 and the foot is (5,5).
            ActualX = (y_intercept - y_intercept_line) / (slope_line - slope)
            ActualY = (slope_line * ActualX) + y_intercept_line

            ' A foot outside the X range snaps to the endpoint on that side.
            If ActualX > X1Line And ActualX < X2Line Then 'Si le point se situe sur la ligne, alors c'est bon.
                NearestPointShape.X = ActualX
                NearestPointShape.Y = ActualY
            ElseIf ActualX <= X1Line Then
                NearestPointShape.X = X1Line
                NearestPointShape.Y = Y1Line
            Else
                NearestPointShape.X = X2Line
                NearestPointShape.Y = Y2Line
            End If

        ElseIf (X1Line = X2Line) Then
            ' Vertical segment: the perpendicular is horizontal, so the foot keeps the point's Y
            ' when that Y lies strictly between the ends. A zero-length segment also arrives here
            ' and returns its endpoint.
            If (YPoint > Y1Line And YPoint < Y2Line) Or _
                (YPoint > Y2Line And YPoint < Y1Line) Then
                NearestPointShape.X = X1Line
                NearestPointShape.Y = YPoint
            ElseIf (Y2Line < Y1Line And YPoint >= Y1Line) Or _
                    (Y1Line < Y2Line And YPoint <= Y1Line) Then
                NearestPointShape.X = X1Line
                NearestPointShape.Y = Y1Line
            Else
                NearestPointShape.X = X2Line
                NearestPointShape.Y = Y2Line
            End If
        ElseIf (XPoint > X1Line And XPoint < X2Line) Then
            ' Horizontal segment: the foot keeps the point's X when that X lies strictly between
            ' the ends.
            NearestPointShape.X = XPoint
            NearestPointShape.Y = Y1Line
        ElseIf (XPoint <= X1Line) Then
            NearestPointShape.X = X1Line
            NearestPointShape.Y = Y1Line
        Else
            NearestPointShape.X = X2Line
            NearestPointShape.Y = Y2Line
        End If
        Return NearestPointShape
    End Function
#End Region

#Region "PointShape"
    Friend Shared Function GetMidPointShapeFromTwoPointShapes(ByVal PointShape1 As PointShape, ByVal PointShape2 As PointShape) As PointShape
        Dim PointR As New PointShape
        PointR.X = (PointShape1.X + PointShape2.X) / 2
        PointR.Y = (PointShape1.Y + PointShape2.Y) / 2
        Return PointR
    End Function
    Friend Shared Function GetPointShapeFromTwoPointShapesBasedOnPourcentage(ByVal PointShape1 As PointShape, ByVal PointShape2 As PointShape, ByVal Pourcentage As Double) As PointShape
        Dim PointR As New PointShape
        Return PointR
    End Function
#End Region

#Region "PointR"
    Friend Shared Function GetMidPointRFromTwoPointRs(ByVal PointR1 As PointR, ByVal PointR2 As PointR) As PointR
        Return New PointR With {.X = (PointR1.X + PointR2.X) / 2, .Y = (PointR1.Y + PointR2.Y) / 2}
    End Function
    ''' <summary>
    ''' Returns a point on the perpendicular bisector of PointR1-PointR2, at Distance from the
    ''' midpoint.
    ''' </summary>
    Friend Shared Function GetOffsetPointR(ByVal PointR1 As PointR, ByVal PointR2 As PointR, ByVal FromPointR As PointR, ByVal Distance As Double) As PointR
        Dim MPointR As New PointR

        Dim M As Double
        M = (PointR2.Y - PointR1.Y) / (PointR2.X - PointR1.X)

        Dim MidPointRX As Double
        Dim MidPointRY As Double
        MidPointRX = ((PointR1.X + PointR2.X) / 2)
        MidPointRY = ((PointR1.Y + PointR2.Y) / 2)

        'Slope of the perpendicular line
        Dim PM As Double
        ' For axis-aligned segments PM is zero or infinite; those cases skip the quadratic below.
        PM = -1 / M

        'Intercept of the perpendicular line
        Dim PB As Double
        PB = MidPointRY - (PM * MidPointRX)

        'Find the intersection of the line and a circle
        ' (x-p)^2 + (y-q)^2 = r^2
        ' (x^2-2px+p^2]+[y^2-2qy+q^2) = r^2
        ' m = (y2-y1) / (x2-x1)
        ' o = y1 - (m * x1)
        ' y = mx+o
        ' x = (y-o) / m
        ' 1: (x^2-2px+p^2]+[y^2-2qy+q^2) = r^2
        ' 2: y = PMx+PB
        ' 1: (x^2-2px+p^2]+[((mx+o)^2-2q(mx+o)+q^2] = r^2
        ' x^2 - 2px + p^2 + (PM^2x^2 + 2PMx(o-q) + ((o-q)^2) = r^2
        ' (1+(PM^2))x^2 + (2px-2PMx(o-q)) + ((p^2+((o-q)^2)) - r^2) = 0
        '  Ax^2 + Bx + C = 0
        ' Quadratic formula to solve for x:
        ' b2-4ac
        ' x = (-b+-(((b^2)-4ac)^0.5))/(2*a)
        ' x = (-b+(((b^2)-4ac)^0.5))/(2*a)  
        Dim A As Double
        Dim B As Double
        Dim C As Double
        Dim X As Double
        Dim Y As Double
        Dim Raiz As Double

        ' Coefficients for a circle of radius Distance around the midpoint, intersected with y =
        ' PM*x + PB. Only Distance squared enters, so a negative Distance gives the same circle.
        A = (1 + System.Math.Pow(PM, 2))
        B = (2 * (PM * PB - PM * MidPointRY - MidPointRX))
        C = System.Math.Pow(PB, 2) + System.Math.Pow(MidPointRY, 2) + System.Math.Pow(MidPointRX, 2) - (2 * PB * MidPointRY) - System.Math.Pow(Distance, 2)
        Raiz = System.Math.Pow(B, 2) - (4 * A * C)

        'Test if it's horizontal or vertical
        If Distance > 0 Then
            ' General case: a positive Distance takes the + root, which is the point with the
            ' larger X because A is always positive.
            If (PointR1.X <> PointR2.X) And (PointR1.Y <> PointR2.Y) Then
                'Quadratic formula
                X = (-B + System.Math.Sqrt(Raiz)) / (2 * A)

                'Solve for y
                Y = (PM * X) + PB

                MPointR.X = X
                MPointR.Y = Y
            ElseIf PointR1.X = PointR2.X Then
                MPointR.X = PointR1.X - Distance
                MPointR.Y = MidPointRY
            ElseIf PointR1.Y = PointR2.Y Then
                MPointR.X = MidPointRX
                MPointR.Y = PointR1.Y - Distance
            End If
        Else
            ' General case: a zero or negative Distance takes the - root, the point with the
            ' smaller X. A Distance of 0 collapses both roots onto the midpoint.
            If (PointR1.X <> PointR2.X) And (PointR1.Y <> PointR2.Y) Then
                'Quadratic formula
                X = (-B - System.Math.Sqrt(Raiz)) / (2 * A)

                'Solve for y
                Y = (PM * X) + PB

                MPointR.X = X
                MPointR.Y = Y
            ElseIf PointR1.X = PointR2.X Then
                MPointR.X = PointR1.X + Distance
                MPointR.Y = MidPointRY
            ElseIf PointR1.Y = PointR2.Y Then
                MPointR.X = MidPointRX
                MPointR.Y = PointR1.Y + Distance
            End If
        End If
        Return MPointR
    End Function
#End Region

#Region "Points"
    ''' <summary>
    ''' Builds a new collection from the new PointShape objects returned by RotatePointShape; the
    ''' input collection is not modified.
    ''' </summary>
    Friend Shared Function RotatePoints(ByVal Points As Points, ByVal PivotPointShape As PointShape, ByVal RadiantAngle As Double) As Points
        Dim RotatedPoints As New Points
        'Create new Point objects and put them in the Points collection
        Dim RotatedPointShape As PointShape
        For Each PointShape As PointShape In Points
            RotatedPointShape = RotatePointShape(PointShape, PivotPointShape, RadiantAngle)
            RotatedPoints.Add(RotatedPointShape)
        Next
        Return RotatedPoints
    End Function
#End Region

#Region "PointShape"
    ''' <summary>
    ''' Same rotation as RotatePointR, with the results kept as Double.
    ''' </summary>
    Friend Shared Function RotatePointShape(ByVal PointShape As PointShape, ByVal PivotPointShape As PointShape, ByVal RadiantAngle As Double) As PointShape

        Dim Distance, PointAngle As Double
        Distance = GetDistanceBetweenTwoPointShapes(PointShape, PivotPointShape)
        Dim RotatedPointShape As New PointShape

        ' A point on the pivot stays put, which avoids a 0/0 tangent.
        If Distance <> 0.0R Then
            Dim Tangent As Double = (PointShape.Y - PivotPointShape.Y) / (PointShape.X - PivotPointShape.X)
            PointAngle = Math.Atan(Tangent)

            If (PointAngle <= 0 Or PointShape.Y < PivotPointShape.Y) AndAlso PointShape.X < PivotPointShape.X Then
                PointAngle = Math.PI + PointAngle
            End If

            Dim X As Double = (Distance * Math.Cos(RadiantAngle + PointAngle)) + PivotPointShape.X
            Dim Y As Double = (Distance * Math.Sin(RadiantAngle + PointAngle)) + PivotPointShape.Y

            RotatedPointShape.X = X
            RotatedPointShape.Y = Y
        Else
            RotatedPointShape.X = PointShape.X
            RotatedPointShape.Y = PointShape.Y
        End If

        Return RotatedPointShape
    End Function
    ''' <summary>
    ''' Tests if a point lies on a line segment
    ''' </summary>
    ''' <param name="x1">X of the point to test</param>
    ''' <param name="y1">Y of the point to test</param>
    ''' <param name="xp1">X of the start of the line segment</param>
    ''' <param name="yp1">Y of the start of the line segment</param>
    ''' <param name="xp2">X of the end of the line segment</param>
    ''' <param name="yp2">Y of the end of the line segment</param>
    ''' <returns>True if the point belongs to the line segment</returns>
    Friend Shared Function DoesPointBelongToLineSegment(ByVal x1 As Double, ByVal y1 As Double, ByVal xp1 As Double, ByVal yp1 As Double, ByVal xp2 As Double, ByVal yp2 As Double) As Boolean
        ' Exact endpoint matches return True before any slope is computed, which also covers a
        ' zero-length segment at the tested point.
        Dim m As Double
        Dim b As Double
        Dim result As Boolean = False

        'Test if it's a match with PointShape1Line or PointShape2Line
        If (x1 = xp1 And y1 = yp1) Or (x1 = xp2 And y1 = yp2) Then
            result = True
        ElseIf xp1 <> xp2 Then
            m = (yp2 - yp1) / (xp2 - xp1)
            b = yp1 - (m * xp1)

            ' Collinearity is checked on Y values rounded to 8 decimals. That is an absolute
            ' tolerance along Y in map units, not a perpendicular distance. X must lie within the
            ' segment's range, ends included.
            If Math.Round(y1, 8) = Math.Round(m * x1 + b, 8) And x1 >= System.Math.Min(xp1, xp2) And x1 <= System.Math.Max(xp1, xp2) Then
                result = True
            Else
                result = False
            End If
        ElseIf x1 = xp1 And (y1 >= System.Math.Min(yp1, yp2) And y1 <= System.Math.Max(yp1, yp2)) Then
            ' Vertical segment: X must match exactly and Y must lie within the range, ends
            ' included.
            result = True
        Else
            result = False
        End If
        Return result
    End Function
    ''' <summary>
    ''' Returns a boolean determining if a line segment intersects with another.
    ''' </summary>
    ''' <param name="InPt1">Reference to the start of the line segment.</param>
    ''' <param name="InPt2">Reference to the end of the line segment.</param>
    ''' <param name="InCompPt1">Reference to the start of the line segment being compared.</param>
    ''' <param name="InCompPt2">Reference to the end of the line segment being compared.</param>
    Friend Shared Function DoesLineSegmentIntersectLineSegment(ByVal InPt1 As PointShape, ByVal InPt2 As PointShape, ByVal InCompPt1 As PointShape, ByVal InCompPt2 As PointShape) As Boolean


        Dim y_intercept As Double
        Dim y_intercept_line As Double
        Dim slope As Double
        Dim slope_line As Double
        Dim ActualX As Double
        Dim ActualY As Double

        'x and y points from point 1
        Dim X1 As Double = InPt1.X
        Dim X2 As Double = InPt2.X
        Dim X1_line As Double
        Dim X2_line As Double
        Dim Y1 As Double = InPt1.Y
        Dim Y2 As Double = InPt2.Y
        Dim Y1_line As Double
        Dim Y2_line As Double

        X1_line = InCompPt1.X
        X2_line = InCompPt2.X
        Y1_line = InCompPt1.Y
        Y2_line = InCompPt2.Y

        'Important to set it to false in case nothing intersects.
        Dim result As Boolean = False

        'Test if any point is equal to other line segment point
        'If they are, Then result should be true Else result should be false (We are testing if line segment intersects)
        If (DoesPointBelongToLineSegment(X1, Y1, X1_line, Y1_line, X2_line, Y2_line)) Or (DoesPointBelongToLineSegment(X2, Y2, X1_line, Y1_line, X2_line, Y2_line)) Or (DoesPointBelongToLineSegment(X1_line, Y1_line, X1, Y1, X2, Y2)) Or (DoesPointBelongToLineSegment(X2_line, Y2_line, X1, Y1, X2, Y2)) Then
            ' Any endpoint lying on the other segment counts as an intersection. This is the only
            ' way collinear overlapping segments, or two vertical segments, can return True,
            ' because the slope tests below report both as not intersecting.
            result = True
        End If

        If result = False Then

            'Test if Line Segment intersects with the other line segment
            If (X2 - X1 <> 0) And (X2_line - X1_line <> 0) Then

                ' Both segments are non-vertical here, so their slope-intercept lines are
                ' intersected.
                slope = (Y2 - Y1) / (X2 - X1)
                y_intercept = Y1 - (slope * X1)

                'Calculate the slope and y-intercept of the line from the POINT1 and POINT2
                slope_line = (Y2_line - Y1_line) / (X2_line - X1_line)
                y_intercept_line = Y1_line - (slope_line * X1_line)

                ' Equal slopes mean the lines are parallel or collinear, and this branch reports
                ' them as not intersecting.
                If slope - slope_line <> 0 Then
                    'Calculate the actual intersections between the two lines
                    ActualX = (y_intercept_line - y_intercept) / (slope - slope_line)

                    ' x predicts where the lines will intersect. In reality, the two
                    ' lines will intersect at the actual x and Y that are calculated below.
                    If Y1 - Y2 = 0 Then
                        ' For a horizontal segment the exact Y is used instead of
                        ' slope*x+intercept, so rounding cannot push ActualY just outside the
                        ' inclusive range checks.
                        ActualY = Y1
                    ElseIf Y1_line - Y2_line = 0 Then
                        ActualY = Y1_line
                    Else
                        ActualY = slope * ActualX + y_intercept
                    End If
                    'Check if the intersection point is between the given points (x and y and x1_line and y1_line)
                    If IsBetweenInclusive(ActualY, Y1, Y2) And _
                    IsBetweenInclusive(ActualY, Y1_line, Y2_line) And _
                   IsBetweenInclusive(ActualX, X1, X2) And IsBetweenInclusive(ActualX, X1_line, X2_line) Then
                        result = True
                    End If
                Else
                    result = False
                End If

            ElseIf (X2 - X1 = 0) And (X2_line - X1_line = 0) Then

                'Line segments are parallel to y-axis
                result = False

            ElseIf (X2 - X1 = 0) And (X2_line - X1_line <> 0) Then

                'Calculate the slope and y-intercept of the line from the POINT1 AND POINT2
                slope_line = (Y2_line - Y1_line) / (X2_line - X1_line)
                y_intercept_line = Y1_line - (slope_line * X1_line)

                'Line segment 1 is parallel to y-axis
                ActualX = X1

                'Calculate the actual intersections between the two lines
                ActualY = slope_line * ActualX + y_intercept_line

                If IsBetweenInclusive(ActualY, Y1, Y2) And _
                   IsBetweenInclusive(ActualY, Y1_line, Y2_line) And _
                   IsBetweenInclusive(ActualX, X1, X2) And IsBetweenInclusive(ActualX, X1_line, X2_line) Then
                    result = True
                End If
            ElseIf (X2_line - X1_line = 0) And (X2 - X1 <> 0) Then

                'Calculate the slope and y-intercept of the line from the POINT1 AND POINT2
                slope = (Y2 - Y1) / (X2 - X1)
                y_intercept = Y1 - (slope * X1)

                'Line segment 2 is parallel to y-axis
                ActualX = X1_line

                'Calculate the actual intersections between the two lines
                ActualY = slope * ActualX + y_intercept

                If IsBetweenInclusive(ActualY, Y1, Y2) And _
                   IsBetweenInclusive(ActualY, Y1_line, Y2_line) And _
                   IsBetweenInclusive(ActualX, X1, X2) And IsBetweenInclusive(ActualX, X1_line, X2_line) Then
                    result = True
                End If
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Returns a boolean determining if a line segment intersects with another based on an exlcusive comparison.
    ''' </summary>
    ''' <param name="InPt1">Reference to the start of the line segment.</param>
    ''' <param name="InPt2">Reference to the end of the line segment.</param>
    ''' <param name="InCompPt1">Reference to the start of the line segment being compared.</param>
    ''' <param name="InCompPt2">Reference to the end of the line segment being compared.</param>
    Friend Shared Function DoesLineSegmentIntersectLineSegmentExclusive(ByVal InPt1 As PointShape, ByVal InPt2 As PointShape, ByVal InCompPt1 As PointShape, ByVal InCompPt2 As PointShape) As Boolean


        Dim y_intercept As Double
        Dim y_intercept_line As Double
        Dim slope As Double
        Dim slope_line As Double
        Dim ActualX As Double
        Dim ActualY As Double

        'x and y points from point 1
        Dim X1 As Double = InPt1.X
        Dim X2 As Double = InPt2.X
        Dim X1_line As Double
        Dim X2_line As Double
        Dim Y1 As Double = InPt1.Y
        Dim Y2 As Double = InPt2.Y
        Dim Y1_line As Double
        Dim Y2_line As Double

        X1_line = InCompPt1.X
        X2_line = InCompPt2.X
        Y1_line = InCompPt1.Y
        Y2_line = InCompPt2.Y

        'Important to set it to false in case nothing intersects.
        Dim result As Boolean = False

        'Test if any point is equal to other line segment point
        'If they are, Then result should be true Else result should be false (We are testing if line segment intersects)
        If (DoesPointShapeBelongToLineSegment(InPt1, InCompPt1, InCompPt2)) Or (DoesPointShapeBelongToLineSegment(InPt2, InCompPt1, InCompPt2)) Or (DoesPointShapeBelongToLineSegment(InCompPt1, InPt1, InPt2)) Or (DoesPointShapeBelongToLineSegment(InCompPt2, InPt1, InPt2)) Then
            ' In this variant, any endpoint touching the other segment makes the result False;
            ' only crossings strictly inside both segments count.
            result = False
        Else

            'Test if Line Segment intersects with the other line segment
            If (X2 - X1 <> 0) And (X2_line - X1_line <> 0) Then

                slope = (Y2 - Y1) / (X2 - X1)
                y_intercept = Y1 - (slope * X1)

                'Calculate the slope and y-intercept of the line from the POINT1 and POINT2
                slope_line = (Y2_line - Y1_line) / (X2_line - X1_line)
                y_intercept_line = Y1_line - (slope_line * X1_line)

                If slope - slope_line <> 0 Then
                    'Calculate the actual intersections between the two lines
                    ActualX = (y_intercept_line - y_intercept) / (slope - slope_line)

                    ' x predicts where the lines will intersect. In reality, the two
                    ' lines will intersect at the actual x and Y that are calculated below.
                    If Y1 - Y2 = 0 Then
                        ActualY = Y1
                    ElseIf Y1_line - Y2_line = 0 Then
                        ActualY = Y1_line
                    Else
                        ActualY = slope * ActualX + y_intercept
                    End If
                    'Check if the intersection point is between the given points (x and y and x1_line and y1_line)
                    If IsBetweenExclusive(ActualY, Y1, Y2) And _
                    IsBetweenExclusive(ActualY, Y1_line, Y2_line) And _
                   IsBetweenExclusive(ActualX, X1, X2) And IsBetweenExclusive(ActualX, X1_line, X2_line) Then
                        result = True
                    End If
                Else
                    result = False
                End If

            ElseIf (X2 - X1 = 0) And (X2_line - X1_line = 0) Then

                'Line segments are parallel to y-axis
                result = False

            ElseIf (X2 - X1 = 0) And (X2_line - X1_line <> 0) Then

                'Calculate the slope and y-intercept of the line from the POINT1 AND POINT2
                slope_line = (Y2_line - Y1_line) / (X2_line - X1_line)
                y_intercept_line = Y1_line - (slope_line * X1_line)

                'Line segment 1 is parallel to y-axis
                ActualX = X1

                'Calculate the actual intersections between the two lines
                ActualY = slope_line * ActualX + y_intercept_line

                If IsBetweenExclusive(ActualY, Y1, Y2) And _
                   IsBetweenExclusive(ActualY, Y1_line, Y2_line) And _
                   IsBetweenExclusive(ActualX, X1, X2) And IsBetweenExclusive(ActualX, X1_line, X2_line) Then
                    result = True
                End If
            ElseIf (X2_line - X1_line = 0) And (X2 - X1 <> 0) Then

                'Calculate the slope and y-intercept of the line from the POINT1 AND POINT2
                slope = (Y2 - Y1) / (X2 - X1)
                y_intercept = Y1 - (slope * X1)

                'Line segment 2 is parallel to y-axis
                ActualX = X1_line

                'Calculate the actual intersections between the two lines
                ActualY = slope * ActualX + y_intercept

                If IsBetweenExclusive(ActualY, Y1, Y2) And _
                   IsBetweenExclusive(ActualY, Y1_line, Y2_line) And _
                   IsBetweenExclusive(ActualX, X1, X2) And IsBetweenExclusive(ActualX, X1_line, X2_line) Then
                    result = True
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Determines if a value lies between two values exclusively.
    ''' </summary>
    ''' <param name="Value">Value to do the comparison on.</param>
    ''' <param name="CompValue1">Reference to the first value to check if it lies between.</param>
    ''' <param name="CompValue2">Reference to the second value to check if it lies between.</param>
    Friend Shared Function IsBetweenExclusive(ByVal Value As Double, ByVal CompValue1 As Double, ByVal CompValue2 As Double) As Boolean
        Static MinValue As Double
        Static MaxValue As Double
        MinValue = System.Math.Min(CompValue1, CompValue2)
        MaxValue = System.Math.Max(CompValue1, CompValue2)
        ' Both bounds are excluded and may be passed in either order. A Value equal to either
        ' bound gives False, and so does any Value when the two bounds are equal.
        If Value > MinValue AndAlso Value < MaxValue Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Determines if a value lies between two values inclusively.
    ''' </summary>
    ''' <param name="Value">Value to do the comparison on.</param>
    ''' <param name="CompValue1">Reference to the first value to check if it lies between.</param>
    ''' <param name="CompValue2">Reference to the second value to check if it lies between.</param>
    Friend Shared Function IsBetweenInclusive(ByVal Value As Double, ByVal CompValue1 As Double, ByVal CompValue2 As Double) As Boolean
        Static MinValue As Double
        Static MaxValue As Double
        MinValue = System.Math.Min(CompValue1, CompValue2)
        MaxValue = System.Math.Max(CompValue1, CompValue2)
        ' Both bounds are included and may be passed in either order. When the bounds are equal,
        ' only that exact value passes.
        If Value >= MinValue AndAlso Value <= MaxValue Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the PointShape intersection of two line segments.
    ''' </summary>
    ''' <param name="InPt1">Reference to the start of the LineShape.</param>
    ''' <param name="InPt2">Reference to the end of the LineShape.</param>
    ''' <param name="InCompPt1">Reference to the start of the LineShape being compared.</param>
    ''' <param name="InCompPt2">Reference to the end of the LineShape being compared.</param>
    Friend Shared Function GetPointShapeFromLineSegmentIntersection(ByVal InPt1 As PointShape, ByVal InPt2 As PointShape, ByVal InCompPt1 As PointShape, ByVal InCompPt2 As PointShape) As PointShape
        ' Same crossing rules as DoesLineSegmentIntersectLineSegment, but without the endpoint
        ' pre-check. Parallel, collinear and doubly vertical segments return Nothing. An end
        ' touching the other segment returns that touching point.
        Dim y_intercept As Double
        Dim y_intercept_line As Double
        Dim slope As Double
        Dim slope_line As Double
        Dim ActualX As Double
        Dim ActualY As Double

        'x and y points from point 1        
        Dim X1 As Double = InPt1.X
        Dim X2 As Double = InPt2.X
        Dim X1_line As Double
        Dim X2_line As Double
        Dim Y1 As Double = InPt1.Y
        Dim Y2 As Double = InPt2.Y
        Dim Y1_line As Double
        Dim Y2_line As Double

        X1_line = InCompPt1.X
        X2_line = InCompPt2.X
        Y1_line = InCompPt1.Y
        Y2_line = InCompPt2.Y

        'Important to set it to false in case nothing intersects.
        Dim result As Boolean = False
        'Test if Line Segment intersects with the other line segment
        If (X2 - X1 <> 0) And (X2_line - X1_line <> 0) Then

            slope = (Y2 - Y1) / (X2 - X1)
            y_intercept = Y1 - (slope * X1)

            'Calculate the slope and y-intercept of the line from the POINT1 and POINT2
            slope_line = (Y2_line - Y1_line) / (X2_line - X1_line)
            y_intercept_line = Y1_line - (slope_line * X1_line)

            If slope - slope_line <> 0 Then
                'Calculate the actual intersections between the two lines
                ActualX = (y_intercept_line - y_intercept) / (slope - slope_line)

                ' x predicts where the lines will intersect. In reality, the two
                ' lines will intersect at the actual x and Y that are calculated below.
                If Y1 - Y2 = 0 Then
                    ActualY = Y1
                ElseIf Y1_line - Y2_line = 0 Then
                    ActualY = Y1_line
                Else
                    ActualY = slope * ActualX + y_intercept
                End If
                'Check if the intersection point is between the given points (x and y and x1_line and y1_line)
                If IsBetweenInclusive(ActualY, Y1, Y2) And _
                IsBetweenInclusive(ActualY, Y1_line, Y2_line) And _
               IsBetweenInclusive(ActualX, X1, X2) And IsBetweenInclusive(ActualX, X1_line, X2_line) Then
                    result = True
                End If
            Else
                result = False
            End If

        ElseIf (X2 - X1 = 0) And (X2_line - X1_line = 0) Then

            'Line segments are parallel to y-axis
            result = False

        ElseIf (X2 - X1 = 0) And (X2_line - X1_line <> 0) Then

            'Calculate the slope and y-intercept of the line from the POINT1 AND POINT2
            slope_line = (Y2_line - Y1_line) / (X2_line - X1_line)
            y_intercept_line = Y1_line - (slope_line * X1_line)

            'Line segment 1 is parallel to y-axis
            ActualX = X1

            'Calculate the actual intersections between the two lines
            ActualY = slope_line * ActualX + y_intercept_line

            If IsBetweenInclusive(ActualY, Y1, Y2) And _
               IsBetweenInclusive(ActualY, Y1_line, Y2_line) And _
               IsBetweenInclusive(ActualX, X1, X2) And IsBetweenInclusive(ActualX, X1_line, X2_line) Then
                result = True
            End If
        ElseIf (X2_line - X1_line = 0) And (X2 - X1 <> 0) Then

            'Calculate the slope and y-intercept of the line from the POINT1 AND POINT2
            slope = (Y2 - Y1) / (X2 - X1)
            y_intercept = Y1 - (slope * X1)

            'Line segment 2 is parallel to y-axis
            ActualX = X1_line

            'Calculate the actual intersections between the two lines
            ActualY = slope * ActualX + y_intercept

            If IsBetweenInclusive(ActualY, Y1, Y2) And _
               IsBetweenInclusive(ActualY, Y1_line, Y2_line) And _
               IsBetweenInclusive(ActualX, X1, X2) And IsBetweenInclusive(ActualX, X1_line, X2_line) Then
                result = True
            End If
        End If
        ' ActualX and ActualY hold a crossing only when result is True; otherwise the caller gets
        ' Nothing.
        If result = True Then
            Return New PointShape(ActualX, ActualY)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Checks if it´s slice or does it touch a corner or a line
    ''' </summary>
    Private Shared Function HasSimilarVertexCount(ByVal CrossingPoints As Points, ByVal Polygon As Polygon, ByVal PointShape As PointShape) As Boolean

        Dim XPoint As Double = PointShape.X
        Dim YPoint As Double = PointShape.Y
        Dim I, n As Integer
        For Each MultiPoint As MultiPoint In Polygon.Parts
            For I = 0 To MultiPoint.Points.Count - 1
                For n = 0 To CrossingPoints.Count - 1
                    If MultiPoint.Points(I).X = CrossingPoints(n).X And MultiPoint.Points(I).Y = CrossingPoints(n).Y And CrossingPoints(n).X <> XPoint And CrossingPoints(n).Y <> YPoint Then
                        Return True
                    End If
                Next
            Next
        Next
    End Function
    ''' <summary>
    ''' Determines if a polygon contains a point
    ''' </summary>
    ''' <param name="Polygon">The polygon to be tested</param>
    ''' <param name="PointShape">The point to test whether it is inside the polygon</param>
    ''' <returns></returns>
    Friend Shared Function DoesPolygonContainsPointShape(ByVal Polygon As Polygon, ByVal PointShape As PointShape) As Boolean
        ' The envelope is checked first. With Y up, UpperLeftPoint.Y is the top, so a Y above it
        ' or below LowerRightPoint.Y is outside. Points on the envelope edge go on to the crossing
        ' count.
        Dim ReturnValue As Boolean = False

        'Is the current PonitShape within the Extents of the Polygon?
        If PointShape.X < Polygon.Envelope.UpperLeftPoint.X Or PointShape.X > Polygon.Envelope.LowerRightPoint.X Or PointShape.Y > Polygon.Envelope.UpperLeftPoint.Y Or PointShape.Y < Polygon.Envelope.LowerRightPoint.Y Then
            ReturnValue = False
        Else
            'Get all of the points where the polygon crosses the point's y position
            Dim CrossingPoints As Points
            Dim Residue As Double

            ' Crossings from every part are pooled, so a point inside one ring nested in another
            ' crosses both rings and reads as outside.
            CrossingPoints = GetCrossingPoints(Polygon, PointShape)

            'Does it pass through an odd or even amount of polygon boundaries?
            Residue = Math.IEEERemainder(CrossingPoints.Count, 2)

            ' IEEERemainder is nonzero for every odd count. For 3 crossings, 3/2 = 1.5 rounds to
            ' 2, giving 3 - 4 = -1. With zero crossings or any even count the point is outside.
            If Residue <> 0 Then
                ReturnValue = True

            End If
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Determines if a pointshape intersects a polygon vertex
    ''' </summary>
    Private Shared Function IsPointShapeOnPolygonVertex(ByVal PointShape As PointShape, ByVal Polygon As Polygon) As Boolean
        Dim XPoint As Double = PointShape.X
        Dim YPoint As Double = PointShape.Y
        Dim i As Integer

        For Each MultiPoint As MultiPoint In Polygon.Parts
            For i = 0 To MultiPoint.Points.Count - 1
                If XPoint = MultiPoint.Points(i).X And YPoint = MultiPoint.Points(i).Y Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function
    Private Shared Function GetCrossingPoints(ByVal Polygon As Polygon, ByVal PointShape As PointShape) As Points

        Dim CrossingPoints As New Points
        Dim CrossingPoint As PointShape
        Dim PointShape1, PointShape2 As PointShape
        Dim i As Integer
        Dim TestPoint As New PointShape()

        'What are all of the points where the polygon crosses the point's y position?
        Dim t As New System.Random
        Dim Accuracy As Double = 0.01
        ' The far end of the ray is raised by a random amount below 0.01 map units, which tilts
        ' the ray slightly. Intersections here include segment ends, so a ray passing exactly
        ' through a vertex would meet both edges at that vertex and be counted twice. Because of
        ' the random tilt, a point lying almost on a boundary can get different answers from one
        ' call to the next.
        Dim n As Double = t.NextDouble * Accuracy
        ' Adding the envelope width carries the end of the ray past the right side of the envelope
        ' for any point that passed the envelope check.
        TestPoint.X = PointShape.X + Polygon.Envelope.Width
        TestPoint.Y = PointShape.Y + n

        For Each MultiPoint As MultiPoint In Polygon.Parts
            For i = 0 To MultiPoint.Points.Count - 1
                ' The last vertex pairs with the first, so each ring closes without needing a
                ' repeated closing point.
                If i < MultiPoint.Points.Count - 1 Then
                    PointShape1 = MultiPoint.Points(i)
                    PointShape2 = MultiPoint.Points(i + 1)
                Else
                    PointShape1 = MultiPoint.Points(i)
                    PointShape2 = MultiPoint.Points(0)
                End If
                CrossingPoint = Nothing
                CrossingPoint = GetPointShapeFromLineSegmentIntersection(PointShape1, PointShape2, PointShape, TestPoint)
                If CrossingPoint IsNot Nothing Then
                    CrossingPoints.Add(CrossingPoint)
                End If
            Next
        Next
        Return CrossingPoints
    End Function
    ''' <summary>
    ''' Determines if an ellipse contains a PointShape
    ''' </summary>
    ''' <param name="Ellipse">The ellipse to be tested</param>
    ''' <param name="PointShape">The point to test whether it is inside the polygon</param>
    ''' <returns></returns>
    Friend Shared Function DoesEllipseContainsPointShape(ByVal Ellipse As Ellipse, ByVal PointShape As PointShape) As Boolean
        Dim a, b As Double
        Dim B_Radius, A_Radius, B_Sub_Center_Y, B_Sub_Center_X As Double
        Dim B_Constant, A_Constant, CC, DD, B_Discriminant As Double

        'Center of ellipse
        Dim ReturnValue As Boolean = False

        'x2/r1+y2/r2=1
        'Circle problem -> (a-i)2+(b-j)2=r2
        A_Radius = Ellipse.Width / 2
        B_Radius = Ellipse.Height / 2

        ' Both branches solve the axis-aligned ellipse equation for the two boundary values along
        ' one axis, at the point's other coordinate. The point is inside only when it lies
        ' strictly between them, so points on the boundary are outside. A negative discriminant
        ' means the point lies beyond the ellipse on that axis. Example: a circle of width 4 at
        ' (0,0) and the point (1,1) give X roots of +-1.732, and X = 1 lies between them.
        If Ellipse.Width > Ellipse.Height Then
            'O = vertical ellipse
            'x2/r1+y2/r2=1  -> trouver y 
            'r2/r1 * r1 - x2 = y2
            A_Constant = -2 * Ellipse.Envelope.Center.Y
            B_Sub_Center_Y = System.Math.Pow(Ellipse.Envelope.Center.Y, 2)
            B_Sub_Center_X = System.Math.Pow(B_Radius, 2) * System.Math.Pow((PointShape.X - Ellipse.Envelope.Center.X), 2) / System.Math.Pow(A_Radius, 2)
            B_Constant = (B_Sub_Center_Y + B_Sub_Center_X - System.Math.Pow(B_Radius, 2))
            ' The roots are cy +- b*sqrt(1 - (x-cx)^2/a^2), the upper and lower edges of the
            ' ellipse at the point's X.
            B_Discriminant = System.Math.Pow(A_Constant, 2) - (4 * B_Constant)

            If B_Discriminant < 0 Then
                ReturnValue = False
            End If

            If B_Discriminant >= 0 Then
                CC = (-A_Constant + System.Math.Sqrt(B_Discriminant)) / 2
                DD = (-A_Constant - System.Math.Sqrt(B_Discriminant)) / 2

                If (PointShape.Y > CC And PointShape.Y < DD) Or (PointShape.Y > DD And PointShape.Y < CC) Then
                    ReturnValue = True
                End If
            End If
        Else
            'Horizontal ellipse
            'x2/r1+y2/r2=1  -> trouver x 
            'r1/r2 * r2 - y2 = x2
            A_Constant = -2 * Ellipse.Envelope.Center.X
            B_Sub_Center_X = System.Math.Pow(Ellipse.Envelope.Center.X, 2)
            B_Sub_Center_Y = System.Math.Pow(A_Radius, 2) * System.Math.Pow((PointShape.Y - Ellipse.Envelope.Center.Y), 2) / System.Math.Pow(B_Radius, 2)
            B_Constant = (B_Sub_Center_X + B_Sub_Center_Y - System.Math.Pow(A_Radius, 2))
            B_Discriminant = System.Math.Pow(A_Constant, 2) - (4 * B_Constant)

            If B_Discriminant < 0 Then

                ReturnValue = False
            End If
            If B_Discriminant >= 0 Then

                'Quadratic formula
                a = (-A_Constant + System.Math.Sqrt(B_Discriminant)) / 2
                b = (-A_Constant - System.Math.Sqrt(B_Discriminant)) / 2

                If (PointShape.X > a And PointShape.X < b) Or (PointShape.X > b And PointShape.X < a) Then
                    ReturnValue = True
                End If
            End If
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Determines if a line segment intersects with ellipse
    ''' </summary>
    ''' <param name="Ellipse">Refence to the Base Ellipse.</param>
    ''' <param name="PointShape1">Refence to the start of the LineShape.</param>
    ''' <param name="PointShape2">Refence to the end of the LineShape.</param>    
    Friend Shared Function DoesLineSegmentIntersectEllipse(ByVal Ellipse As Ellipse, ByVal PointShape1 As PointShape, ByVal PointShape2 As PointShape) As Boolean
        ' A segment lying wholly inside the ellipse has no boundary points on it and returns
        ' False.
        Dim IntersectionsPoints As MultiPoint = GetMultiPointFromLineSegmentEllipseIntersection(Ellipse, PointShape1, PointShape2)        
        If IntersectionsPoints IsNot Nothing Then
            If IntersectionsPoints.Points.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the PointShape intersection of a line and an Ellipse.
    ''' http://forum.wordreference.com/showthread.php?t=1561181
    ''' </summary>
    ''' <param name="Ellipse">Reference to the Base Ellipse.</param>
    ''' <param name="PointShape1">Refence to the start of the LineShape.</param>
    ''' <param name="PointShape2">Refence to the end of the LineShape.</param>
    Friend Shared Function GetMultiPointFromLineSegmentEllipseIntersection(ByVal Ellipse As Ellipse, ByVal PointShape1 As PointShape, ByVal PointShape2 As PointShape) As MultiPoint
        Dim A_Constant, B_Constant, C_Constant As Double
        Dim CC_Center_Y, DD_Center_X, A_Radius, B_Radius As Double
        Dim Intercep_Line, Slope_Line, B_Discriminant As Double
        Dim n1_X, n1_Y, n2_X, n2_Y As Double
        Dim N1_Point_Shape As PointShape
        Dim N2_Point_Shape As PointShape
        Dim Intersections_MultiPoint As MultiPoint

        'Center of ellipse
        Dim ReturnValue As Boolean = False
        Dim B_Second_X As Double

        'x2/r1+y2/r2=1
        'Circle problem -> (a-i)2+(b-j)2=r2
        B_Second_X = PointShape2.X
        N1_Point_Shape = New PointShape
        N2_Point_Shape = New PointShape
        Intersections_MultiPoint = New MultiPoint
        CC_Center_Y = Ellipse.Center.Y
        DD_Center_X = Ellipse.Center.X
        n1_X = PointShape1.X
        n1_Y = PointShape1.Y
        n2_X = PointShape2.X
        n2_Y = PointShape2.Y

        A_Radius = Ellipse.Width / 2
        B_Radius = Ellipse.Height / 2

        'y = Slope_Line * x + Intercep_Line
        Slope_Line = (PointShape2.Y - PointShape1.Y) / (B_Second_X - PointShape1.X)
        ' For a vertical segment Slope_Line is infinite or NaN. The vertical branch below
        ' recomputes its own coefficients and never reads the slope or this intercept.
        Intercep_Line = PointShape1.Y - (Slope_Line * PointShape1.X)

        'Algebraic generation of quadrating equation that contains the intersections
        A_Constant = ((System.Math.Pow(Slope_Line, 2) + (System.Math.Pow(B_Radius, 2) / System.Math.Pow(A_Radius, 2))))

        ' These coefficients come from substituting y = m*x + c into (x-h)^2/a^2 + (y-k)^2/b^2 = 1
        ' and scaling by b^2. The ellipse is axis-aligned, with Width along X and Height along Y.
        If PointShape1.X <> B_Second_X Then
            'If the line is not vertical
            B_Constant = 2 * Slope_Line * Intercep_Line - 2 * Ellipse.Envelope.Center.Y * Slope_Line - 2 * Ellipse.Envelope.Center.X * ((System.Math.Pow(B_Radius, 2)) / (System.Math.Pow(A_Radius, 2)))

            C_Constant = System.Math.Pow(Ellipse.Envelope.Center.Y, 2) + System.Math.Pow(Intercep_Line, 2)
            C_Constant = C_Constant + (System.Math.Pow(Ellipse.Envelope.Center.X, 2) * ((System.Math.Pow(B_Radius, 2)) / (System.Math.Pow(A_Radius, 2))))
            C_Constant = C_Constant - (2 * Ellipse.Envelope.Center.Y * Intercep_Line) - (System.Math.Pow(B_Radius, 2))

            'Quadratic formula
            B_Discriminant = (System.Math.Pow(B_Constant, 2) - (4 * A_Constant * C_Constant))

            If B_Discriminant < 0 Then
                'the line not intersec the ellipse
                ReturnValue = False
            End If

            If B_Discriminant >= 0 Then
                'if the equation has solutions

                'x = (-b+-sqrt(b^2-4ac))/2a
                n1_X = (-B_Constant + System.Math.Sqrt(B_Discriminant)) / (2 * A_Constant)
                n2_X = (-B_Constant - System.Math.Sqrt(B_Discriminant)) / (2 * A_Constant)

                ' A root is kept only when its X lies within the segment's X range, ends included,
                ' so the result holds zero, one or two points. A tangent line gives a zero
                ' discriminant and, when in range, two identical points.
                If (n1_X >= PointShape1.X And n1_X <= B_Second_X) Or (n1_X <= PointShape1.X And n1_X >= B_Second_X) Or (n2_X >= PointShape1.X And n2_X <= B_Second_X) Or (n2_X <= PointShape1.X And n2_X >= B_Second_X) Then

                    ReturnValue = True

                    N1_Point_Shape.X = n1_X
                    N1_Point_Shape.Y = Slope_Line * n1_X + Intercep_Line

                    N2_Point_Shape.X = n2_X
                    N2_Point_Shape.Y = Slope_Line * n2_X + Intercep_Line

                    If ((n1_X >= PointShape1.X And n1_X <= B_Second_X) Or (n1_X <= PointShape1.X And n1_X >= B_Second_X)) And ((n2_X >= PointShape1.X And n2_X <= B_Second_X) Or (n2_X <= PointShape1.X And n2_X >= B_Second_X)) Then
                        Intersections_MultiPoint.Points.Add(N1_Point_Shape)
                        Intersections_MultiPoint.Points.Add(N2_Point_Shape)

                    ElseIf ((n1_X >= PointShape1.X And n1_X <= B_Second_X) Or (n1_X <= PointShape1.X And n1_X >= B_Second_X)) And (n2_X > Math.Max(PointShape1.X, PointShape2.X) Or n2_X < Math.Min(PointShape1.X, PointShape2.X)) Then
                        'If not intersects with perimeter line
                        Intersections_MultiPoint.Points.Add(N1_Point_Shape)
                    ElseIf ((n2_X >= PointShape1.X And n2_X <= B_Second_X) Or (n2_X <= PointShape1.X And n2_X >= B_Second_X)) And (n1_X > Math.Max(PointShape1.X, PointShape2.X) Or n1_X < Math.Min(PointShape1.X, PointShape2.X)) Then
                        'If not intersects with perimeter line
                        Intersections_MultiPoint.Points.Add(N2_Point_Shape)
                    End If

                End If
            End If
        Else
            'If the line is vertical
            A_Constant = System.Math.Pow(A_Radius, 2)

            ' Vertical segment: solve a^2*(y-k)^2 + b^2*(x0-h)^2 = a^2*b^2 for Y, and keep the
            ' roots that lie within the segment's Y range.
            B_Constant = -2 * System.Math.Pow(A_Radius, 2) * CC_Center_Y

            C_Constant = (System.Math.Pow(A_Radius, 2) * System.Math.Pow(CC_Center_Y, 2)) + (System.Math.Pow(B_Radius, 2) * System.Math.Pow((n1_X - DD_Center_X), 2)) - (System.Math.Pow(A_Radius, 2) * System.Math.Pow(B_Radius, 2))

            B_Discriminant = (System.Math.Pow(B_Constant, 2) - (4 * A_Constant * C_Constant))

            If B_Discriminant >= 0 Then
                'if the equation has solutions

                'y = (-b+-sqrt(b^2-4ac))/2a
                n1_Y = (-B_Constant + System.Math.Sqrt(B_Discriminant)) / (2 * A_Constant)
                n2_Y = (-B_Constant - System.Math.Sqrt(B_Discriminant)) / (2 * A_Constant)

                N1_Point_Shape.X = n1_X
                N1_Point_Shape.Y = n1_Y

                N2_Point_Shape.X = n1_X
                N2_Point_Shape.Y = n2_Y

                If n1_Y <= Math.Max(PointShape1.Y, PointShape2.Y) And n1_Y >= Math.Min(PointShape1.Y, PointShape2.Y) Then
                    Intersections_MultiPoint.Points.Add(N1_Point_Shape)
                End If

                If n2_Y <= Math.Max(PointShape1.Y, PointShape2.Y) And n2_Y >= Math.Min(PointShape1.Y, PointShape2.Y) Then
                    Intersections_MultiPoint.Points.Add(N2_Point_Shape)
                End If
            End If
        End If
        ' Never Nothing; an empty MultiPoint means no intersection lies on the segment.
        Return Intersections_MultiPoint
    End Function
    ''' <summary>
    ''' Determines if an ellipse contains another ellipse
    ''' </summary>
    ''' <param name="Ellipse1">The Base Ellipse.</param>
    ''' <param name="Ellipse2">The Ellipse to be tested.</param>
    ''' <returns></returns>
    Friend Shared Function DoesEllipseContainEllipse(ByVal Ellipse1 As Ellipse, ByVal Ellipse2 As Ellipse) As Boolean
        'Test if the Ellipse 2 is totally within ellipse 1
        Dim PointShape_Left As New PointShape(Ellipse2.Envelope.UpperLeftPoint.X, Ellipse2.Envelope.Center.Y)
        ' Only the four axis extremes of Ellipse2's envelope are tested, and containing all four
        ' is taken as containing the ellipse.
        Dim PointShape_Topp As New PointShape(Ellipse2.Envelope.Center.X, Ellipse2.Envelope.UpperLeftPoint.Y)
        Dim PointShape_Right As New PointShape(Ellipse2.Envelope.LowerRightPoint.X, Ellipse2.Envelope.Center.Y)
        Dim PointShape_Bottom As New PointShape(Ellipse2.Envelope.Center.X, Ellipse2.Envelope.LowerRightPoint.Y)

        If Ellipse1.Contains(PointShape_Left) = True And Ellipse1.Contains(PointShape_Topp) = True And Ellipse1.Contains(PointShape_Right) = True And Ellipse1.Contains(PointShape_Bottom) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Gets the nearest PointShape between the Center of the Ellipse and the PointShape.
    ''' </summary>
    ''' <param name="Ellipse">The Base Ellipse</param>
    ''' <param name="PointShape">The PointShape outside the ellipse</param>
    ''' <param name="ShapesUnit">ShapesUnit of the Map</param>
    Friend Shared Function GetPointShapeFromShortestDistancePointShapeEllipse(ByVal Ellipse As Ellipse, ByVal PointShape As PointShape, ByVal ShapesUnit As MapLengthUnits) As PointShape
        Dim Return_Point_Shape As PointShape
        Dim Distance1 As Double
        Dim Distance2 As Double
        ' The segment runs from PointShape to the ellipse centre, so its boundary crossings are
        ' the only candidates.
        Dim ReturnValue As MultiPoint = GetMultiPointFromLineSegmentEllipseIntersection(Ellipse, PointShape, Ellipse.Envelope.Center)

        If ReturnValue.Points.Count = 2 Then
            ' Decimal-degree coordinates are compared by distance in metres; every other unit uses
            ' planar distance.
            If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                Distance1 = GetDistanceBetweenTwoPointShapes(PointShape, ReturnValue.Points(0))
                Distance2 = GetDistanceBetweenTwoPointShapes(PointShape, ReturnValue.Points(1))
            Else
                Distance1 = DecimalDegrees.GetDistanceFromDecimalDegrees(PointShape, ReturnValue.Points(0), MapLengthUnits.metres)
                Distance2 = DecimalDegrees.GetDistanceFromDecimalDegrees(PointShape, ReturnValue.Points(1), MapLengthUnits.metres)
            End If

            ' On a tie the second point is returned.
            If Distance1 < Distance2 Then
                Return_Point_Shape = ReturnValue.Points(0)
            Else
                Return_Point_Shape = ReturnValue.Points(1)
            End If
        ElseIf ReturnValue.Points.Count = 1 Then
            Return_Point_Shape = ReturnValue.Points(0)
        End If
        ' When no crossing lies on the segment, as for a point inside the ellipse, the result is
        ' Nothing.
        Return Return_Point_Shape
    End Function


    ''' <summary>
    ''' Gets the farest PointShape between the Center of the Ellipse and the PointShape.
    ''' </summary>
    ''' <param name="Ellipse">The Base Ellipse</param>
    ''' <param name="PointShape">The PointShape outside the ellipse</param>
    ''' <param name="ShapesUnit">ShapesUnit of the Map</param>
    Friend Shared Function GetPointShapeFromLongestDistancePointShapeEllipse(ByVal Ellipse As Ellipse, ByVal PointShape As PointShape, ByVal ShapesUnit As MapLengthUnits) As PointShape
        Dim Return_Point_Shape As PointShape
        Dim Distance1 As Double
        Dim Distance2 As Double
        Dim ReturnValue As MultiPoint = GetMultiPointFromLineSegmentEllipseIntersection(Ellipse, PointShape, Ellipse.Envelope.Center)

        ' This only acts when exactly two crossings lie on the segment; with fewer, the result is
        ' Nothing.
        If ReturnValue.Points.Count = 2 Then
            If ShapesUnit <> MapLengthUnits.DecimalDegrees Then
                Distance1 = GetDistanceBetweenTwoPointShapes(PointShape, ReturnValue.Points(0))
                Distance2 = GetDistanceBetweenTwoPointShapes(PointShape, ReturnValue.Points(1))
            Else
                Distance1 = DecimalDegrees.GetDistanceFromDecimalDegrees(PointShape, ReturnValue.Points(0), MapLengthUnits.metres)
                Distance2 = DecimalDegrees.GetDistanceFromDecimalDegrees(PointShape, ReturnValue.Points(1), MapLengthUnits.metres)
            End If

            If Distance1 > Distance2 Then
                Return_Point_Shape = ReturnValue.Points(0)
            Else
                Return_Point_Shape = ReturnValue.Points(1)
            End If
        End If
        Return Return_Point_Shape
    End Function

    Friend Shared Function IsPointShapeDuplicate(ByVal Points As Points, ByVal PointShape As PointShape) As Boolean
        If PointShape IsNot Nothing Then
            For Each CurrentPointShape As PointShape In Points
                ' Coordinates are compared after rounding to 12 decimals. A Nothing PointShape is
                ' never a duplicate.
                If Math.Round(CurrentPointShape.X, 12) = Math.Round(PointShape.X, 12) And Math.Round(CurrentPointShape.Y, 12) = Math.Round(PointShape.Y, 12) Then Return True
            Next
        End If
        Return False
    End Function

    Friend Shared Function DoesPointShapeBelongToLineSegment(ByVal PointShape1 As PointShape, ByVal LinePointShape1 As PointShape, ByVal LinePointShape2 As PointShape) As Boolean
        Dim M As Double
        Dim B As Double
        Dim Result As Boolean

        'Test if it's a match with LinePointShape1Line or LinePointShape2Line
        If (PointShape1.X = LinePointShape1.X And PointShape1.Y = LinePointShape1.Y) Or (PointShape1.X = LinePointShape2.X And PointShape1.Y = LinePointShape2.Y) Then
            Result = True
        ElseIf LinePointShape1.X <> LinePointShape2.X Then
            M = (LinePointShape2.Y - LinePointShape1.Y) / (LinePointShape2.X - LinePointShape1.X)
            B = LinePointShape1.Y - (M * LinePointShape1.X)

            ' Unlike DoesPointBelongToLineSegment, the collinearity test rounds to 3 decimals, an
            ' absolute tolerance in Y. In metres that is a millimetre; in decimal degrees, 0.001
            ' degree of latitude is about 111 m.
            If Math.Round(PointShape1.Y, 3) = Math.Round(M * PointShape1.X + B, 3) And PointShape1.X >= System.Math.Min(LinePointShape1.X, LinePointShape2.X) And PointShape1.X <= System.Math.Max(LinePointShape1.X, LinePointShape2.X) Then
                Result = True
            Else
                Result = False
            End If
        ElseIf PointShape1.X = LinePointShape1.X And (PointShape1.Y >= System.Math.Min(LinePointShape1.Y, LinePointShape2.Y) And PointShape1.Y <= System.Math.Max(LinePointShape1.Y, LinePointShape2.Y)) Then
            Result = True
        Else
            Result = False
        End If
        Return Result
    End Function
    Friend Shared Function DoesLineSegmentCompletelyIntersectLineSegment(ByVal Pt1 As PointShape, ByVal Pt2 As PointShape, ByVal CompPt1 As PointShape, ByVal CompPt2 As PointShape) As Boolean

        ' True only for a crossing strictly inside both segments; any endpoint lying on the other
        ' segment gives False.
        If DoesLineSegmentIntersectLineSegment(Pt1, Pt2, CompPt1, CompPt2) = True Then
            If DoesPointShapeBelongToLineSegment(Pt1, CompPt1, CompPt2) Or DoesPointShapeBelongToLineSegment(Pt2, CompPt1, CompPt2) Or DoesPointShapeBelongToLineSegment(CompPt1, Pt1, Pt2) Or DoesPointShapeBelongToLineSegment(CompPt2, Pt1, Pt2) Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If

    End Function

    'http://stackoverflow.com/questions/1836544/c-how-to-intersect-circles-to-give-polygon
    'ax^2 + bx + c = 0
    'd = b^2 - 4ac                                     'if d < 0 no real roots
    'x1
    '= ( -b + (b^2 - 4ac)^0.5 ) / 2a
    '= ( -b + d^0.5 ) / 2a
    'y1
    '= m * x1 + c
    'x2
    '= ( -b - d^0.5 ) / 2a                            'if d = 0, x1 = x2 -> tangent
    'y2
    '= m * x2 + c


    ''' <summary>
    ''' Returns the points that are creating the tangent polygons based on two cirlces
    ''' </summary>
    ''' <param name="Circle1">Reference to the base circle.</param>
    ''' <param name="Circle2">Reference to  the second circle.</param>
    Friend Shared Function GetTangentsFromTwoCircles(ByVal Circle1 As Ellipse, ByVal Circle2 As Ellipse) As Points

        Dim A As Double
        Dim B As Double
        Dim C As Double
        Dim Raiz As Double

        'Point Radius 
        Dim PointRadius_1 As New PointShape
        Dim PointRadius_2 As New PointShape
        Dim PointRadius_3 As New PointShape
        Dim PointRadius_4 As New PointShape
        Dim Result_Points As New Points

        'Slopes
        Dim CenterPoint_1 As Double
        Dim CenterPoint_2 As Double
        Dim Circle1_Radius As Double
        Dim Circle2_Radius As Double

        'Posible Tangents
        Dim PerpendicularTangents_Line_A As Double
        Dim PerpendicularInterceptLine_A As Double
        Dim PerpendicularInterceptLine_1 As Double
        Dim PerpendicularInterceptLine_B As Double

        ' The radius comes from Width alone; both shapes are expected to be circles, which
        ' GetMultiPointFromTangentsEllipses checks.
        Circle1_Radius = Circle1.Width / 2
        Circle2_Radius = Circle2.Width / 2

        ' Each circle contributes the two ends of its diameter perpendicular to the line of
        ' centres; for equal radii these are exactly the outer tangent points. Example: centres
        ' (0,0) and (10,10) with radius 1 give a perpendicular of slope -1 through the first
        ' centre. The quadratic then has A = 2, B = 0, C = -1, so X = +-0.707, giving the points
        ' (0.707,-0.707) and (-0.707,0.707).
        If (Circle1.Center.X <> Circle2.Center.X) And (Circle1.Center.Y <> Circle2.Center.Y) Then

            'Slope of the line from the center of circle 1 to the center of circle 2
            CenterPoint_1 = (Circle2.Center.Y - Circle1.Center.Y) / (Circle2.Center.X - Circle1.Center.X)

            'Given a slope and a point on the line, find the equation of the line
            'y = mx + b
            'b = y - mx
            PerpendicularInterceptLine_A = Circle1.Center.Y - (CenterPoint_1 * Circle1.Center.X)

            'Find the perpendicular slope
            'm2 = -1 / m1
            CenterPoint_2 = -1 / CenterPoint_1

            'Perpendicular line through the center of circle 1
            PerpendicularInterceptLine_1 = Circle1.Center.Y - (CenterPoint_2 * Circle1.Center.X)

            'Find the intersection of the perpendicular line and circle 1
            ' (x-p)^2 + (y-q)^2 = r^2
            '  Ax^2 + Bx + C = 0
            A = 1 + System.Math.Pow(CenterPoint_2, 2)
            B = (2 * CenterPoint_2 * PerpendicularInterceptLine_1) - (2 * Circle1.Center.X) - (2 * Circle1.Center.Y * CenterPoint_2)
            C = System.Math.Pow(Circle1.Center.X, 2) + System.Math.Pow(Circle1.Center.Y, 2) + System.Math.Pow(PerpendicularInterceptLine_1, 2) - (2 * Circle1.Center.Y * PerpendicularInterceptLine_1) - System.Math.Pow(Circle1_Radius, 2)
            Raiz = System.Math.Pow(B, 2) - (4 * A * C)

            'Quadratic formula
            PointRadius_1.X = (-B + System.Math.Sqrt(Raiz)) / (2 * A)
            'y = mx + c
            PointRadius_1.Y = (CenterPoint_2 * PointRadius_1.X) + PerpendicularInterceptLine_1

            PointRadius_3.X = (-B - System.Math.Sqrt(Raiz)) / (2 * A)
            PointRadius_3.Y = (CenterPoint_2 * PointRadius_3.X) + PerpendicularInterceptLine_1

            'Perpendicular line through the center of circle 2
            PerpendicularTangents_Line_A = CenterPoint_2
            PerpendicularInterceptLine_B = Circle2.Center.Y - (PerpendicularTangents_Line_A * Circle2.Center.X)

            'Find the intersection of the perpendicular line and circle 2
            A = 1 + System.Math.Pow(PerpendicularTangents_Line_A, 2)
            B = (2 * PerpendicularTangents_Line_A * PerpendicularInterceptLine_B) - (2 * Circle2.Center.X) - (2 * Circle2.Center.Y * PerpendicularTangents_Line_A)
            C = System.Math.Pow(Circle2.Center.X, 2) + System.Math.Pow(Circle2.Center.Y, 2) + System.Math.Pow(PerpendicularInterceptLine_B, 2) - (2 * Circle2.Center.Y * PerpendicularInterceptLine_B) - System.Math.Pow(Circle2_Radius, 2)
            Raiz = System.Math.Pow(B, 2) - (4 * A * C)

            'Quadratic formula
            PointRadius_2.X = (-B + System.Math.Sqrt(Raiz)) / (2 * A)
            'y = mx + c
            PointRadius_2.Y = (PerpendicularTangents_Line_A * PointRadius_2.X) + PerpendicularInterceptLine_B

            PointRadius_4.X = (-B - System.Math.Sqrt(Raiz)) / (2 * A)
            PointRadius_4.Y = (PerpendicularTangents_Line_A * PointRadius_4.X) + PerpendicularInterceptLine_B

        ElseIf Circle1.Center.X = Circle2.Center.X Then

            'First Point
            PointRadius_1.X = Circle1.Center.X - Circle1_Radius
            ' Centres one above the other, including coincident centres: the perpendicular is
            ' horizontal, so the ends lie left and right of each centre.
            PointRadius_1.Y = Circle1.Center.Y

            'Third Point
            PointRadius_3.X = Circle1.Center.X + Circle1_Radius
            PointRadius_3.Y = Circle1.Center.Y

            'Second Point
            PointRadius_2.X = Circle2.Center.X - Circle2_Radius
            PointRadius_2.Y = Circle2.Center.Y

            'Fourth Point
            PointRadius_4.X = Circle2.Center.X + Circle2_Radius
            PointRadius_4.Y = Circle2.Center.Y

        Else

            'First Point
            PointRadius_1.X = Circle1.Center.X
            ' Centres side by side: the perpendicular is vertical, so the ends lie below and above
            ' each centre.
            PointRadius_1.Y = Circle1.Center.Y - Circle1_Radius

            'Third Point
            PointRadius_3.X = Circle1.Center.X
            PointRadius_3.Y = Circle1.Center.Y + Circle1_Radius

            'Second Point
            PointRadius_2.X = Circle2.Center.X
            PointRadius_2.Y = Circle2.Center.Y - Circle2_Radius

            'Fourth Point
            PointRadius_4.X = Circle2.Center.X
            PointRadius_4.Y = Circle2.Center.Y + Circle2_Radius
        End If
        ' The order 1, 2, 4, 3 runs along one side of both circles and back along the other, so
        ' the four points form a ring that does not cross itself.
        Result_Points.Add(PointRadius_1)
        Result_Points.Add(PointRadius_2)
        Result_Points.Add(PointRadius_4)
        Result_Points.Add(PointRadius_3)
        Return Result_Points
    End Function
    ''' <summary>
    ''' Returns the points that are creating the tangent polygons based on two ellipses
    ''' </summary>
    ''' <param name="Ellipse1">Reference to the base ellipse.</param>
    ''' <param name="Ellipse2">Reference to  the second ellipse</param>
    Friend Shared Function GetTangentsFromTwoEllipses(ByVal Ellipse1 As Ellipse, ByVal Ellipse2 As Ellipse) As Points
        'Returns the touching points of two lines that are tangent to both ellipses
        Dim Result_Points As New Points
        Dim m_1 As Double
        Dim Angle As Double
        Dim AxisRatio As Double
        Dim Intercept As Double
        Dim A, B, C, Raiz As Double
        Dim CommonPointX, CommonPointY As Double
        Dim Slope1, Slope2, Intercept1, Intercept2 As Double
        Dim TouchA, TouchB As Double
        Dim PerpendicularSlope, PerpendicularIntercept1, PerpendicularIntercept2 As Double
        'Ellipse 1
        Dim x_Ellipse_1, y_Ellipse_1, a1, b_1 As Double
        'Ellipse 2
        Dim x_Ellipse_2, y_Ellipse_2, a2, b2 As Double
        'Tangent points
        Dim Tangent1StartX, Tangent1StartY, Tangent1EndX, Tangent1EndY As Double
        Dim Tangent2StartX, Tangent2StartY, Tangent2EndX, Tangent2EndY As Double

        '-------------------------------------Set_Ellipse_Two_As_Right_Ellipse------------------------------------
        If Ellipse1.Center.X < Ellipse2.Center.X Then
            'Ellipse 1
            x_Ellipse_1 = Ellipse1.Center.X
            ' The left-hand ellipse always becomes ellipse 1. When the centres share the same X,
            ' the arguments are also swapped.
            y_Ellipse_1 = Ellipse1.Center.Y
            a1 = (Ellipse1.Width / 2)
            b_1 = (Ellipse1.Height / 2)
            'Ellipse 2
            x_Ellipse_2 = Ellipse2.Center.X
            y_Ellipse_2 = Ellipse2.Center.Y
            a2 = (Ellipse2.Width / 2)
            b2 = (Ellipse2.Height / 2)
        Else
            'Ellipse 1
            x_Ellipse_1 = Ellipse2.Center.X
            y_Ellipse_1 = Ellipse2.Center.Y
            a1 = (Ellipse2.Width / 2)
            b_1 = (Ellipse2.Height / 2)
            'Ellipse 2
            x_Ellipse_2 = Ellipse1.Center.X
            y_Ellipse_2 = Ellipse1.Center.Y
            a2 = (Ellipse1.Width / 2)
            b2 = (Ellipse1.Height / 2)
        End If
        '-------------------------------------EndSet_Elllipse_Two_As_Right_Elllipse------------------------------------

        '-------------------------------------Starting_Mathematics------------------------------------
        If (x_Ellipse_1 <> x_Ellipse_2) And (y_Ellipse_1 <> y_Ellipse_2) Then

            'Line that passes by the centers of the ellipses
            ' m = (y2-y1) / (x2-x1)
            m_1 = (y_Ellipse_2 - y_Ellipse_1) / (x_Ellipse_2 - x_Ellipse_1)
            Angle = System.Math.Atan(m_1)

            ' Equal-sized ellipses get AxisRatio 1, which sends the calculation to the
            ' parallel-tangent branch.
            If (a2 <> a1) Or (b2 <> b_1) Then
                AxisRatio = ((a2 * System.Math.Pow(System.Math.Sin(Angle), 2)) / a1) + ((b2 * System.Math.Pow(System.Math.Cos(Angle), 2)) / b_1)
            Else
                'The ellipses have the same size
                AxisRatio = 1
            End If

            ' When AxisRatio is not 1, the two tangents meet at a common point on the line of
            ' centres, and that point is found first.
            If AxisRatio <> 1 Then
                'Point of the line of the centers where the two tangents cross
                ' c = y1 - (m * x1)
                Intercept = y_Ellipse_1 - (m_1 * x_Ellipse_1)
                A = (1 + System.Math.Pow(m_1, 2)) * (System.Math.Pow(AxisRatio, 2) - 1)
                B = System.Math.Pow(AxisRatio, 2) * (2 * m_1 * (Intercept - y_Ellipse_1) - 2 * x_Ellipse_1) - (2 * m_1 * (Intercept - y_Ellipse_2) - 2 * x_Ellipse_2)
                C = System.Math.Pow(AxisRatio, 2) * (System.Math.Pow(x_Ellipse_1, 2) + System.Math.Pow(Intercept - y_Ellipse_1, 2)) - (System.Math.Pow(x_Ellipse_2, 2) + System.Math.Pow(Intercept - y_Ellipse_2, 2))
                Raiz = System.Math.Pow(B, 2) - (4 * A * C)

                If AxisRatio > 1 Then
                    CommonPointX = (-B - System.Math.Sqrt(Raiz)) / (2 * A)
                    CommonPointY = (m_1 * CommonPointX) + Intercept
                ElseIf AxisRatio < 1 Then
                    CommonPointX = (-B - System.Math.Sqrt(Raiz)) / (2 * A)
                    CommonPointY = (m_1 * CommonPointX) + Intercept
                End If

                'Slopes of the two tangents from the common point to the first ellipse
                A = 4 * (System.Math.Pow(a1, 2) * System.Math.Pow(b_1, 2)) * (2 * x_Ellipse_1 * CommonPointX + System.Math.Pow(a1, 2) - System.Math.Pow(CommonPointX, 2) - System.Math.Pow(x_Ellipse_1, 2))
                B = 8 * System.Math.Pow(a1, 2) * System.Math.Pow(b_1, 2) * (x_Ellipse_1 * y_Ellipse_1 + CommonPointX * CommonPointY - x_Ellipse_1 * CommonPointY - y_Ellipse_1 * CommonPointX)
                C = 4 * (System.Math.Pow(a1, 2) * System.Math.Pow(b_1, 2)) * (2 * y_Ellipse_1 * CommonPointY + System.Math.Pow(b_1, 2) - System.Math.Pow(CommonPointY, 2) - System.Math.Pow(y_Ellipse_1, 2))
                Raiz = System.Math.Pow(B, 2) - (4 * A * C)
                Slope1 = (-B + System.Math.Sqrt(Raiz)) / (2 * A)
                Slope2 = (-B - System.Math.Sqrt(Raiz)) / (2 * A)

                'y = mx + c
                Intercept1 = CommonPointY - (Slope1 * CommonPointX)
                Intercept2 = CommonPointY - (Slope2 * CommonPointX)

                'Touching point of the first tangent on the first ellipse
                TouchA = System.Math.Pow(b_1, 2) + System.Math.Pow(a1, 2) * System.Math.Pow(Slope1, 2)
                TouchB = 2 * System.Math.Pow(a1, 2) * Slope1 * Intercept1 - 2 * System.Math.Pow(a1, 2) * y_Ellipse_1 * Slope1 - 2 * System.Math.Pow(b_1, 2) * x_Ellipse_1
                ' On a tangent line the intersection quadratic has a zero discriminant. Its single
                ' root is therefore -TouchB/(2*TouchA), and the constant term is never needed.
                Tangent1StartX = -TouchB / (2 * TouchA)
                Tangent1StartY = (Slope1 * Tangent1StartX) + Intercept1

                'Touching point of the second tangent on the first ellipse
                TouchA = System.Math.Pow(b_1, 2) + System.Math.Pow(a1, 2) * System.Math.Pow(Slope2, 2)
                TouchB = 2 * System.Math.Pow(a1, 2) * Slope2 * Intercept2 - 2 * System.Math.Pow(a1, 2) * y_Ellipse_1 * Slope2 - 2 * System.Math.Pow(b_1, 2) * x_Ellipse_1
                Tangent2StartX = -TouchB / (2 * TouchA)
                Tangent2StartY = (Slope2 * Tangent2StartX) + Intercept2

                'Touching point of the first tangent on the second ellipse
                TouchA = System.Math.Pow(b2, 2) + System.Math.Pow(a2, 2) * System.Math.Pow(Slope1, 2)
                TouchB = 2 * System.Math.Pow(a2, 2) * Slope1 * Intercept1 - 2 * System.Math.Pow(a2, 2) * y_Ellipse_2 * Slope1 - 2 * System.Math.Pow(b2, 2) * x_Ellipse_2
                Tangent1EndX = -TouchB / (2 * TouchA)
                Tangent1EndY = (Slope1 * Tangent1EndX) + Intercept1

                'Touching point of the second tangent on the second ellipse
                TouchA = System.Math.Pow(b2, 2) + System.Math.Pow(a2, 2) * System.Math.Pow(Slope2, 2)
                TouchB = 2 * System.Math.Pow(a2, 2) * Slope2 * Intercept2 - 2 * System.Math.Pow(a2, 2) * y_Ellipse_2 * Slope2 - 2 * System.Math.Pow(b2, 2) * x_Ellipse_2
                Tangent2EndX = -TouchB / (2 * TouchA)
                Tangent2EndY = (Slope2 * Tangent2EndX) + Intercept2
            Else
                'The tangents are parallel to the line of the centers:
                'find the intersections of the perpendicular lines and the ellipses
                PerpendicularSlope = System.Math.Tan((Math.PI / 2) + Angle)

                ' Points where the line through the first centre, perpendicular to the line of
                ' centres, meets the first ellipse.
                PerpendicularIntercept1 = y_Ellipse_1 - (PerpendicularSlope * x_Ellipse_1)
                A = System.Math.Pow(b_1, 2) + System.Math.Pow(a1, 2) * System.Math.Pow(PerpendicularSlope, 2)
                B = 2 * System.Math.Pow(a1, 2) * PerpendicularSlope * (PerpendicularIntercept1 - y_Ellipse_1) - 2 * x_Ellipse_1 * System.Math.Pow(b_1, 2)
                C = System.Math.Pow(b_1, 2) * System.Math.Pow(x_Ellipse_1, 2) + System.Math.Pow(a1, 2) * System.Math.Pow(PerpendicularIntercept1 - y_Ellipse_1, 2) - System.Math.Pow(a1, 2) * System.Math.Pow(b_1, 2)
                Raiz = System.Math.Pow(B, 2) - (4 * A * C)

                'Quadratic formula
                Tangent1StartX = (-B + System.Math.Sqrt(Raiz)) / (2 * A)
                Tangent1StartY = (PerpendicularSlope * Tangent1StartX) + PerpendicularIntercept1
                Tangent2StartX = (-B - System.Math.Sqrt(Raiz)) / (2 * A)
                Tangent2StartY = (PerpendicularSlope * Tangent2StartX) + PerpendicularIntercept1

                PerpendicularIntercept2 = y_Ellipse_2 - (PerpendicularSlope * x_Ellipse_2)
                B = 2 * System.Math.Pow(a1, 2) * PerpendicularSlope * (PerpendicularIntercept2 - y_Ellipse_2) - 2 * x_Ellipse_2 * System.Math.Pow(b_1, 2)
                C = System.Math.Pow(b_1, 2) * System.Math.Pow(x_Ellipse_2, 2) + System.Math.Pow(a1, 2) * System.Math.Pow(PerpendicularIntercept2 - y_Ellipse_2, 2) - System.Math.Pow(a1, 2) * System.Math.Pow(b_1, 2)
                Raiz = System.Math.Pow(B, 2) - (4 * A * C)

                'Quadratic formula
                Tangent1EndX = (-B + System.Math.Sqrt(Raiz)) / (2 * A)
                Tangent1EndY = (PerpendicularSlope * Tangent1EndX) + PerpendicularIntercept2
                Tangent2EndX = (-B - System.Math.Sqrt(Raiz)) / (2 * A)
                Tangent2EndY = (PerpendicularSlope * Tangent2EndX) + PerpendicularIntercept2
            End If
        ElseIf x_Ellipse_1 = x_Ellipse_2 Then
            'The ellipses are vertically aligned
            Tangent1StartX = x_Ellipse_1 - a1
            ' Centres one above the other: the touching points are the left and right extremes of
            ' each ellipse.
            Tangent1StartY = y_Ellipse_1
            Tangent2StartX = x_Ellipse_2 - a2
            Tangent2StartY = y_Ellipse_2
            Tangent1EndX = x_Ellipse_1 + a1
            Tangent1EndY = y_Ellipse_1
            Tangent2EndX = x_Ellipse_2 + a2
            Tangent2EndY = y_Ellipse_2
        Else
            'The ellipses are horizontally aligned
            Tangent1StartX = x_Ellipse_1
            ' Centres side by side: the touching points are the top and bottom extremes of each
            ' ellipse.
            Tangent1StartY = y_Ellipse_1 + b_1
            Tangent2StartX = x_Ellipse_2
            Tangent2StartY = y_Ellipse_2 + b2
            Tangent1EndX = x_Ellipse_1
            Tangent1EndY = y_Ellipse_1 - b_1
            Tangent2EndX = x_Ellipse_2
            Tangent2EndY = y_Ellipse_2 - b2
        End If
        ' The order Start1, End1, End2, Start2 gives a four-point ring.
        Result_Points.Add(New PointShape(Tangent1StartX, Tangent1StartY))
        Result_Points.Add(New PointShape(Tangent1EndX, Tangent1EndY))
        Result_Points.Add(New PointShape(Tangent2EndX, Tangent2EndY))
        Result_Points.Add(New PointShape(Tangent2StartX, Tangent2StartY))
        Return Result_Points
    End Function
#End Region

#Region "RectangleR - Topology"
    Friend Shared Function GetEnvelopeFromPointRs(ByVal Points() As PointR) As RectangleR
        Dim UpperLeftPointR, LowerRightPointR As PointR
        UpperLeftPointR = New PointR()
        LowerRightPointR = New PointR()
        Dim Envelope As New RectangleR()
        ' An empty array returns the RectangleR as constructed, with no corners assigned.
        If Points.Length > 0 Then
            UpperLeftPointR.X = Points(0).X
            UpperLeftPointR.Y = Points(0).Y
            LowerRightPointR.X = Points(0).X
            LowerRightPointR.Y = Points(0).Y

            Dim i As Integer
            For i = 1 To Points.Length - 1
                'Top left corner of the Envelope
                If Points(i).X < UpperLeftPointR.X Then UpperLeftPointR.X = Points(i).X
                ' With Y up, the upper-left corner keeps the largest Y and the lower-right corner
                ' keeps the smallest.
                If Points(i).Y > UpperLeftPointR.Y Then UpperLeftPointR.Y = Points(i).Y
                'Lower right corner of the Envelope
                If Points(i).X > LowerRightPointR.X Then LowerRightPointR.X = Points(i).X
                If Points(i).Y < LowerRightPointR.Y Then LowerRightPointR.Y = Points(i).Y
            Next i
            Envelope.UpperLeftPoint = UpperLeftPointR
            Envelope.LowerRightPoint = LowerRightPointR
        End If
        Return Envelope
    End Function
#End Region

#Region "MapTools Utilities"
    Friend Shared Function GetPointShapeFromDistanceAndDegree(ByVal PointShape As PointShape, ByVal Distance As Double, ByVal Degree As Single) As PointShape
        Dim PointR As New PointShape()

        ' Degree is a bearing, with 0 toward +Y and 90 toward +X, as in GetAngleFromTwoPointRs.
        ' Normalisation wraps only once, so input is expected to lie between -360 and just under
        ' 720.
        If Degree >= 360.0F Then
            Degree -= 360.0F
        ElseIf Degree < 0.0F Then
            Degree = 360.0F - Math.Abs(Degree)
        End If

        If Degree <> 0.0F And Degree <> 180.0F Then
            Dim M As Double
            ' tan(90 - Degree) turns the bearing into a slope measured from the +X axis.
            M = System.Math.Tan(DegreesToRadians(90) - DegreesToRadians(Degree))
            Dim Bx, Ax As Double
            Bx = PointShape.Y - (M * PointShape.X)

            Ax = (System.Math.Pow(M, 2) + 1)
            Dim Ay As Double = 2 * M * Bx - 2 * PointShape.X - 2 * M * PointShape.Y
            Dim Cx As Double = System.Math.Pow(PointShape.X, 2) + System.Math.Pow(Bx, 2) - (2 * Bx * PointShape.Y) + System.Math.Pow(PointShape.Y, 2) - System.Math.Pow(Distance, 2)
            ' A circle of radius Distance around the point is intersected with that line. Abs
            ' stops a slightly negative discriminant, caused by rounding, from producing NaN.
            Dim Raiz As Double = System.Math.Pow(Ay, 2) - (4 * Ax * Cx)

            If Degree > 0.0F And Degree < 180.0F Then
                ' Bearings between 0 and 180 point toward +X, so they take the root with the
                ' larger X; bearings from 180 to 360 take the smaller one. Example: from (0,0)
                ' with Distance 10 and Degree 90, M = 0, Raiz = 400 and the result is (10,0).
                PointR.X = (-Ay + System.Math.Sqrt(System.Math.Abs(Raiz))) / (2 * Ax)
            ElseIf Degree > 180.0F And Degree < 360.0F Then
                PointR.X = (-Ay - System.Math.Sqrt(System.Math.Abs(Raiz))) / (2 * Ax)
            End If
            PointR.Y = (M * PointR.X) + Bx
        ElseIf Degree = 0.0F Then
            ' Due north and due south have an infinite slope, so they are set directly.
            PointR.X = PointShape.X
            PointR.Y = PointShape.Y + Distance
        ElseIf Degree = 180.0F Then
            PointR.X = PointShape.X
            PointR.Y = PointShape.Y - Distance
        End If
        Return PointR
    End Function
    Friend Shared Function GetPointFFromDistanceAndDegree(ByVal PointF As GalriLix.Drawing.PointF, ByVal Distance As Single, ByVal Degree As Single) As GalriLix.Drawing.PointF
        Dim PointR As New GalriLix.Drawing.PointF()
        ' Canvas version: 0 degrees points to +X and 90 to +Y, which is downward on screen, so
        ' angles grow clockwise as seen. Example: (10,10) with Distance 5 and Degree 90 gives
        ' (10,15).
        PointR.X = PointF.X + (Distance * CType(Math.Cos(DegreesToRadians(-Degree)), Single))
        PointR.Y = PointF.Y - (Distance * CType(Math.Sin(DegreesToRadians(-Degree)), Single))
        Return PointR
    End Function

    Friend Shared Function RotateSquare(ByVal X As Single, ByVal Y As Single, ByVal Width As Single, ByVal Height As Single, ByVal Degree As Single) As GalriLix.Drawing.PointF()

        Dim ReturnValue(3) As GalriLix.Drawing.PointF
        Dim SquarePointShapes As New Points
        Dim SquareStartingPointShape As New PointShape(X, Y)
        Dim SquareMiddlePointShape As PointShape
        ' The corners are, in order, (X,Y), (X,Y+Height), (X+Width,Y+Height) and (X+Width,Y),
        ' rotated about (X+Width/2, Y+Height/2). A positive Degree turns from +X toward +Y, which
        ' is clockwise on a Y-down canvas.
        SquarePointShapes.Add(SquareStartingPointShape)
        SquareStartingPointShape = New PointShape(X, Y + Height)
        SquarePointShapes.Add(SquareStartingPointShape)
        SquareStartingPointShape = New PointShape(X + Width, Y + Height)
        SquarePointShapes.Add(SquareStartingPointShape)
        SquareStartingPointShape = New PointShape(X + Width, Y)
        SquarePointShapes.Add(SquareStartingPointShape)
        SquareMiddlePointShape = New PointShape(X + (Width / 2), Y + (Height / 2))
        SquarePointShapes = RotatePoints(SquarePointShapes, SquareMiddlePointShape, DegreesToRadians(Degree))

        Dim i As Integer
        ' The rotated collection always has four points, matching the bounds of ReturnValue.
        For i = 0 To SquarePointShapes.Count - 1
            ReturnValue(i).X = CType(SquarePointShapes(i).X, Single)
            ReturnValue(i).Y = CType(SquarePointShapes(i).Y, Single)
        Next
        Return ReturnValue
    End Function
    Friend Shared Function RotateTriangle(ByVal TrianglePointFs() As GalriLix.Drawing.PointF, ByVal Degree As Single) As GalriLix.Drawing.PointF()

        Dim ReturnValue(2) As GalriLix.Drawing.PointF
        Dim TrianglePointShapes As New Points
        Dim TrianglePointShape As New PointShape(TrianglePointFs(0).X, TrianglePointFs(0).Y)
        Dim TriangleMiddlePointShape As PointShape
        TrianglePointShapes.Add(TrianglePointShape)
        TrianglePointShape = New PointShape(TrianglePointFs(1).X, TrianglePointFs(1).Y)
        TrianglePointShapes.Add(TrianglePointShape)
        TrianglePointShape = New PointShape(TrianglePointFs(2).X, TrianglePointFs(2).Y)
        TrianglePointShapes.Add(TrianglePointShape)
        ' The pivot sits at vertex 0's X, halfway between the Y values of vertices 0 and 1. The
        ' array needs at least three points.
        TriangleMiddlePointShape = New PointShape(TrianglePointFs(0).X, TrianglePointFs(0).Y + ((TrianglePointFs(1).Y - TrianglePointFs(0).Y) / 2))
        TrianglePointShapes = RotatePoints(TrianglePointShapes, TriangleMiddlePointShape, DegreesToRadians(Degree))

        Dim i As Integer
        For i = 0 To TrianglePointShapes.Count - 1
            ReturnValue(i).X = CType(TrianglePointShapes(i).X, Single)
            ReturnValue(i).Y = CType(TrianglePointShapes(i).Y, Single)
        Next
        Return ReturnValue
    End Function
    Friend Shared Function RotateLine(ByVal LinePointFs() As GalriLix.Drawing.PointF, ByVal Degree As Single) As GalriLix.Drawing.PointF()
        Dim ReturnValue(1) As GalriLix.Drawing.PointF
        Dim LinePointShapes As New Points
        Dim LinePointShape As New PointShape(LinePointFs(0).X, LinePointFs(0).Y)
        Dim LineMiddlePointShape As PointShape
        LinePointShapes.Add(LinePointShape)
        LinePointShape = New PointShape(LinePointFs(1).X, LinePointFs(1).Y)
        LinePointShapes.Add(LinePointShape)
        ' The pivot is the segment's midpoint, so both ends swing by the same amount.
        LineMiddlePointShape = New PointShape(LinePointFs(0).X + ((LinePointFs(1).X - LinePointFs(0).X) / 2), LinePointFs(0).Y + ((LinePointFs(1).Y - LinePointFs(0).Y) / 2))
        LinePointShapes = RotatePoints(LinePointShapes, LineMiddlePointShape, DegreesToRadians(Degree))

        Dim i As Integer
        For i = 0 To LinePointShapes.Count - 1
            ReturnValue(i).X = CType(LinePointShapes(i).X, Single)
            ReturnValue(i).Y = CType(LinePointShapes(i).Y, Single)
        Next

        Return ReturnValue
    End Function

    Friend Shared Function GetSamplePointFsForLineSymbol(ByVal Width As Integer, ByVal Height As Integer) As GalriLix.Drawing.PointF()
        Dim Points(1) As GalriLix.Drawing.PointF

        ' A horizontal line from 10% to 90% of the width, at half height. Example: 100x40 gives
        ' (10,20) to (90,20).
        Points(0).X = CType(Width * 0.1, Single)
        Points(0).Y = CType(Height / 2, Single)
        Points(1).X = CType(Width * 0.9, Single)
        Points(1).Y = CType(Height / 2, Single)

        Return Points
    End Function

    Friend Shared Function GetSamplePointFsForAreaSymbol(ByVal Width As Integer, ByVal Height As Integer) As GalriLix.Drawing.PointF()
        Dim Points(3) As GalriLix.Drawing.PointF

        ' A rectangle inset 10% on the left, right and top and 13% at the bottom, listed clockwise
        ' on screen. Example: 100x40 gives (10,4), (90,4), (90,34.8), (10,34.8).
        Points(0).X = CType(Width * 0.1, Single)
        Points(0).Y = CType(Height * 0.1, Single)
        Points(1).X = CType(Width * 0.9, Single)
        Points(1).Y = CType(Height * 0.1, Single)
        Points(2).X = CType(Width * 0.9, Single)
        Points(2).Y = CType(Height * 0.87, Single)
        Points(3).X = CType(Width * 0.1, Single)
        Points(3).Y = CType(Height * 0.87, Single)

        Return Points
    End Function

    Friend Shared Function GetSamplePointFForPointSymbol(ByVal Width As Integer, ByVal Height As Integer) As GalriLix.Drawing.PointF
        Dim Point As New GalriLix.Drawing.PointF

        Point.X = CType(Width / 2, Single)
        Point.Y = CType(Height / 2, Single)

        Return Point
    End Function

    Friend Shared Function GetSamplePointFForTextSymbol(ByVal Width As Integer, ByVal Height As Integer, ByVal Text As String, ByVal Font As GalriLix.Drawing.FontX, ByVal G As GalriLix.Drawing.GraphicsX) As GalriLix.Drawing.PointF
        Dim Point As New GalriLix.Drawing.PointF
        Dim TextSizeF As System.Drawing.SizeF
        ' The text is measured after trimming. Y is moved up by half its height so the middle of
        ' the text lands on the middle of the preview; X stays at the centre.
        TextSizeF = Misc.Graphics_MeasureString(G, Text.Trim(), Font)
        Point.X = CType(Width / 2, Single)
        Point.Y = CType(Height / 2, Single) - (TextSizeF.Height / 2)

        Return Point
    End Function

    Friend Shared Function GetScale(ByVal DotPerInch As Single, ByVal MapWidth As Integer, ByVal Extent As RectangleR, ByVal MapUnit As MapLengthUnits) As Double
        Dim Distance As Double
        Dim ExtentWidth As Double
        Dim MapWidthInMeters As Double
        ' Screen width in metres, from pixels and dots per inch. Example: 320 pixels at 96 dpi is
        ' 3.333 in, about 0.0847 m.
        MapWidthInMeters = ConvertMeasureUnits(MapWidth / DotPerInch, MapLengthUnits.inches, MapLengthUnits.metres)
        ExtentWidth = Extent.Width(MapUnit, MapLengthUnits.metres)
        ' Scale is ground width divided by screen width, both in metres. Example: 847 m of ground
        ' shown on 0.0847 m of screen gives 10000.
        Distance = ExtentWidth / MapWidthInMeters
        Return Distance
    End Function


    Friend Shared Function GetExtentBasedOnScaleAndCenter(ByVal Scale As Double, ByVal Center As PointR, ByVal MapUnit As MapLengthUnits, ByVal PixelPerInch As Single, ByVal Width As Integer, ByVal Height As Integer) As RectangleR
        Dim WidthInMeters As Double
        Dim HeightInMeters As Double
        Dim UpperLeftPoint As PointR
        Dim LowerRightPoint As PointR
        Dim Extent As RectangleR

        WidthInMeters = ConvertMeasureUnits(Width / PixelPerInch, MapLengthUnits.inches, MapLengthUnits.metres)
        HeightInMeters = ConvertMeasureUnits(Height / PixelPerInch, MapLengthUnits.inches, MapLengthUnits.metres)

        ' Ground size is screen size times scale. Example: 240 pixels at 96 ppi is 2.5 in, or
        ' 0.0635 m, so a scale of 10000 covers 635 m.
        Dim LocalWidthInMeters As Double = WidthInMeters * Scale
        Dim LocalHeightInMeters As Double = HeightInMeters * Scale

        If MapUnit = MapLengthUnits.DecimalDegrees Then
            Dim OffsetDegreesLongitude As Double = DecimalDegrees.GetLongitudeDifferenceFromDistance(LocalWidthInMeters, MapLengthUnits.metres, Center.Y)
            Dim OffsetDegreesLattitude As Double = DecimalDegrees.GetLatitudeDifferenceFromDistance(LocalHeightInMeters, MapLengthUnits.metres, Center.X)

            UpperLeftPoint = New PointR(Center.X - OffsetDegreesLongitude / 2, Center.Y + OffsetDegreesLattitude / 2)
            LowerRightPoint = New PointR(Center.X + OffsetDegreesLongitude / 2, Center.Y - OffsetDegreesLattitude / 2)
            Extent = New RectangleR(UpperLeftPoint, LowerRightPoint)
        Else
            Dim LocalDistanceLongitude As Double = ConvertMeasureUnits(LocalWidthInMeters, MapLengthUnits.metres, MapUnit)
            Dim LocalDistanceLattitude As Double = ConvertMeasureUnits(LocalHeightInMeters, MapLengthUnits.metres, MapUnit)

            ' With Y up, the upper-left corner takes the larger Y, half the span above the centre.
            UpperLeftPoint = New PointR(Center.X - LocalDistanceLongitude / 2, Center.Y + LocalDistanceLattitude / 2)
            LowerRightPoint = New PointR(Center.X + LocalDistanceLongitude / 2, Center.Y - LocalDistanceLattitude / 2)
            Extent = New RectangleR(UpperLeftPoint, LowerRightPoint)
        End If

        Return Extent
    End Function

    Friend Shared Function GetExtentWidthBasedOnScale(ByVal DotPerInch As Single, ByVal MapWidth As Integer, ByVal Extent As RectangleR, ByVal Scale As Double, ByVal MapUnit As MapLengthUnits) As Double
        Dim DistanceInMeters As Double
        Dim MapWidthInMeters As Double
        MapWidthInMeters = ConvertMeasureUnits(MapWidth / DotPerInch, MapLengthUnits.inches, MapLengthUnits.metres)
        DistanceInMeters = Scale * MapWidthInMeters
        Dim ExtentWidth As Double
        If MapUnit <> MapLengthUnits.DecimalDegrees Then
            ExtentWidth = ConvertMeasureUnits(DistanceInMeters, MapLengthUnits.metres, MapUnit)
        Else
            ' The latitude at the extent's vertical middle is the top Y minus half the height.
            Dim ExtentCenterY As Double = Extent.UpperLeftPoint.Y - (Extent.Height / 2)
            ExtentWidth = DecimalDegrees.GetLongitudeDifferenceFromDistance(DistanceInMeters, MapLengthUnits.metres, ExtentCenterY)
        End If
        Return ExtentWidth
    End Function

    Friend Shared Function GetExtentBasedOnCanvasSize(ByVal StraightRectangle As RectangleR, ByVal ContainerWidth As Integer, ByVal ContainerHeight As Integer) As RectangleR
        Dim Extent As New RectangleR
        Dim ExtentRatio, StraightRectangleRatio, UpperLeftXRatio, LowerRightXRatio, UpperLeftYRatio, LowerRightYRatio As Double
        Dim ContainerWidthRatio, ContainedWidth, ContainerHeightRatio, ContainedHeight As Double

        Dim UpperLeftX As Double = StraightRectangle.UpperLeftPoint.X
        Dim UpperLeftY As Double = StraightRectangle.UpperLeftPoint.Y
        Dim LowerRightX As Double = StraightRectangle.LowerRightPoint.X
        Dim LowerRightY As Double = StraightRectangle.LowerRightPoint.Y

        ContainerWidthRatio = ContainerWidth
        ContainerHeightRatio = ContainerHeight

        StraightRectangleRatio = StraightRectangle.Width / StraightRectangle.Height
        ExtentRatio = ContainerWidth / ContainerHeight

        ' Widens one span of the rectangle, keeping it centred, so the extent's width-to-height
        ' ratio matches the container's. The other span is unchanged, and both sizes must be
        ' non-zero. With Y up, LowerRightY - UpperLeftY is negative. Example: rectangle
        ' (0,100)-(100,0) in a 200x100 container gives ExtentRatio 2 >= 1. Then UpperLeftXRatio =
        ' 100 - 50*(100/-100) = 150 and ContainedWidth = |-100*200/(150-50)| = 200, so the extent
        ' is (-50,100)-(150,0).
        If ExtentRatio >= StraightRectangleRatio Then
            'point donnees sont plus hautes que larges

            UpperLeftXRatio = ((ContainerWidth / 2) - (ContainerHeight / 2) * ((LowerRightX - UpperLeftX) / (LowerRightY - UpperLeftY)))
            LowerRightXRatio = ContainerWidth - UpperLeftXRatio
            ContainedWidth = Math.Abs(((UpperLeftX - LowerRightX) * ContainerWidthRatio) / (UpperLeftXRatio - LowerRightXRatio))
            UpperLeftX = StraightRectangle.UpperLeftPoint.X - (ContainedWidth - StraightRectangle.Width) / 2
            LowerRightX = StraightRectangle.LowerRightPoint.X + (ContainedWidth - StraightRectangle.Width) / 2
            Extent.UpperLeftPoint = New PointR(UpperLeftX, UpperLeftY)
            Extent.LowerRightPoint = New PointR(UpperLeftX + ContainedWidth, UpperLeftY - StraightRectangle.Height)

        Else
            ' les donnees sont plus largues que hautes
            UpperLeftYRatio = ContainerHeight / 2 - (ContainerWidth / 2) * ((LowerRightY - UpperLeftY) / (LowerRightX - UpperLeftX))
            ' When the container is relatively taller, the Y span is widened in the same way,
            ' centred on the rectangle.
            LowerRightYRatio = ContainerHeight - UpperLeftYRatio
            ContainedHeight = Math.Abs(((UpperLeftY - LowerRightY) * ContainerHeightRatio) / (UpperLeftYRatio - LowerRightYRatio))
            UpperLeftY = StraightRectangle.UpperLeftPoint.Y + (ContainedHeight - StraightRectangle.Height) / 2
            LowerRightY = StraightRectangle.LowerRightPoint.Y - (ContainedHeight - StraightRectangle.Height) / 2

            Extent.UpperLeftPoint = New PointR(UpperLeftX, UpperLeftY)
            Extent.LowerRightPoint = New PointR(UpperLeftX + StraightRectangle.Width, UpperLeftY - ContainedHeight)
        End If
        Return Extent
    End Function
#End Region

#Region "Measurements"
    Friend Shared Function GetAreaUnitFromLengthUnit(ByVal LengthUnit As MapLengthUnits) As MapAreaUnits
        ' Decimal degrees map to square metres and inches to square feet. Any unit not listed
        ' returns the enum's default value, 0.
        Select Case LengthUnit
            Case MapLengthUnits.centimetres
                Return MapAreaUnits.squarecm
            Case MapLengthUnits.DecimalDegrees
                Return MapAreaUnits.squaremetres
            Case MapLengthUnits.feet
                Return MapAreaUnits.squarefeet
            Case MapLengthUnits.inches
                Return MapAreaUnits.squarefeet
            Case MapLengthUnits.kilometres
                Return MapAreaUnits.squarekm
            Case MapLengthUnits.metres
                Return MapAreaUnits.squaremetres
            Case MapLengthUnits.miles
                Return MapAreaUnits.squaremiles
            Case MapLengthUnits.yards
                Return MapAreaUnits.squareyards
        End Select
    End Function

    Friend Shared Function GetAngleFromTwoPointFs(ByVal PointF1 As GalriLix.Drawing.PointF, ByVal PointF2 As GalriLix.Drawing.PointF) As Double

        Dim AngleD As Double

        ' Canvas angle of the line, counterclockwise as seen on a Y-down screen. Atan ignores
        ' direction, so for differing X the result lies in (0,90) or (270,360], and both
        ' directions along a line give the same value. From (0,0), (10,-10) gives 405 - 360 = 45
        ' and (10,10) gives 315. A horizontal line gives 360, not 0.
        If PointF2.X <> PointF1.X Then
            Dim Slope As Double = (PointF2.Y - PointF1.Y) / (PointF2.X - PointF1.X)

            AngleD = 360 - (Math.Atan(Slope) * (180 / Math.PI))
            If AngleD > 360 Then AngleD -= 360
        Else
            'point1 x is same x as point 2
            If PointF1.Y > PointF2.Y Then
                ' Vertical line: 90 when PointF2 is higher on screen, 270 otherwise, including
                ' identical points.
                AngleD = 90
            Else
                AngleD = 270
            End If
        End If

        Return AngleD

    End Function
    Friend Shared Function GetDistanceBetweenTwoPointFs(ByVal PointF1 As GalriLix.Drawing.PointF, ByVal PointF2 As GalriLix.Drawing.PointF) As Double
        Return Math.Sqrt(Math.Pow(PointF1.X - PointF2.X, 2) + Math.Pow(PointF1.Y - PointF2.Y, 2))
    End Function
    Friend Shared Function GetMidPointFFromTwoPointFs(ByVal PointF1 As GalriLix.Drawing.PointF, ByVal PointF2 As GalriLix.Drawing.PointF) As GalriLix.Drawing.PointF
        Return New GalriLix.Drawing.PointF((PointF1.X + PointF2.X) / 2, (PointF1.Y + PointF2.Y) / 2)
    End Function
    Friend Shared Function DoesLineSegmentFIntersectLineSegmentF(ByRef Pt1 As GalriLix.Drawing.PointF, ByRef Pt2 As GalriLix.Drawing.PointF, ByRef CompPt1 As GalriLix.Drawing.PointF, ByRef CompPt2 As GalriLix.Drawing.PointF) As Boolean



        ' Inclusive crossing test on canvas points. It has no endpoint pre-check, so parallel,
        ' collinear and doubly vertical segments all return False. The ByRef arguments are only
        ' read.
        Dim y_intercept As Double
        Dim y_intercept_line As Double
        Dim slope As Double
        Dim slope_line As Double
        Dim ActualX As Double
        Dim ActualY As Double

        'x and y points from point 1
        Dim X1 As Double = Pt1.X
        Dim X2 As Double = Pt2.X
        Dim X1_line As Double
        Dim X2_line As Double
        Dim Y1 As Double = Pt1.Y
        Dim Y2 As Double = Pt2.Y
        Dim Y1_line As Double
        Dim Y2_line As Double

        X1_line = CompPt1.X
        X2_line = CompPt2.X
        Y1_line = CompPt1.Y
        Y2_line = CompPt2.Y

        'Important to set it to false in case nothing intersects.
        Dim Result As Boolean = False

        'Test if Line Segment intersects with the other line segment
        If (X2 - X1 <> 0) And (X2_line - X1_line <> 0) Then

            slope = (Y2 - Y1) / (X2 - X1)
            y_intercept = Y1 - (slope * X1)

            'Calculate the slope and y-intercept of the line from the POINT1 and POINT2
            slope_line = (Y2_line - Y1_line) / (X2_line - X1_line)
            y_intercept_line = Y1_line - (slope_line * X1_line)

            If slope - slope_line <> 0 Then
                'Calculate the actual intersections between the two lines
                ActualX = (y_intercept_line - y_intercept) / (slope - slope_line)

                ' x predicts where the lines will intersect. In reality, the two
                ' lines will intersect at the actual x and y that are calculated below.
                ActualY = slope * ActualX + y_intercept

                'Check if the intersection point is between the given points (x and y and x1_line and y1_line)
                If IsBetweenInclusive(ActualY, Y1, Y2) AndAlso _
               IsBetweenInclusive(ActualY, Y1_line, Y2_line) AndAlso _
               IsBetweenInclusive(ActualX, X1, X2) AndAlso IsBetweenInclusive(ActualX, X1_line, X2_line) Then
                    Result = True
                End If
            Else
                Result = False
            End If

        ElseIf (X2 - X1 = 0) And (X2_line - X1_line = 0) Then

            'Line segments are parallel to y-axis
            Result = False

        ElseIf (X2 - X1 = 0) And (X2_line - X1_line <> 0) Then

            'Calculate the slope and y-intercept of the line from the POINT1 AND POINT2
            slope_line = (Y2_line - Y1_line) / (X2_line - X1_line)
            y_intercept_line = Y1_line - (slope_line * X1_line)

            'Line segment 1 is parallel to y-axis
            ActualX = X1

            'Calculate the actual intersections between the two lines
            ActualY = slope_line * ActualX + y_intercept_line

            If IsBetweenInclusive(ActualY, Y1, Y2) AndAlso _
               IsBetweenInclusive(ActualY, Y1_line, Y2_line) AndAlso _
               IsBetweenInclusive(ActualX, X1, X2) AndAlso IsBetweenInclusive(ActualX, X1_line, X2_line) Then
                Result = True
            End If
        ElseIf (X2_line - X1_line = 0) And (X2 - X1 <> 0) Then

            'Calculate the slope and y-intercept of the line from the POINT1 AND POINT2
            slope = (Y2 - Y1) / (X2 - X1)
            y_intercept = Y1 - (slope * X1)

            'Line segment 2 is parallel to y-axis
            ActualX = X1_line

            'Calculate the actual intersections between the two lines
            ActualY = slope * ActualX + y_intercept

            If IsBetweenInclusive(ActualY, Y1, Y2) AndAlso _
               IsBetweenInclusive(ActualY, Y1_line, Y2_line) AndAlso _
               IsBetweenInclusive(ActualX, X1, X2) AndAlso IsBetweenInclusive(ActualX, X1_line, X2_line) Then
                Result = True
            End If
        End If
        Return Result
    End Function
    Friend Shared Function GetInclinedMask(ByVal StartingPointF As GalriLix.Drawing.PointF, ByVal SizeF As System.Drawing.SizeF, ByVal Angle As Double, ByVal Margin As Integer) As GalriLix.Drawing.PointF()
        Dim MaskPoints(3) As GalriLix.Drawing.PointF

        ' StartingPointF is the middle of the first edge. The first corner lies half the width
        ' away along -Angle, and the rest follow clockwise on screen in quarter turns, with the
        ' height cut to 90%.
        MaskPoints(0) = GetPointFFromDistanceAndDegree(StartingPointF, SizeF.Width / 2, CType(-Angle, Single))
        MaskPoints(1) = GetPointFFromDistanceAndDegree(MaskPoints(0), SizeF.Height * 0.9, CType(-Angle + 90, Single))
        MaskPoints(2) = GetPointFFromDistanceAndDegree(MaskPoints(1), SizeF.Width, CType(-Angle + 180, Single))
        MaskPoints(3) = GetPointFFromDistanceAndDegree(MaskPoints(2), SizeF.Height * 0.9, CType(-Angle + 270, Single))

        If Margin <> 0 Then
            ' Margin moves each corner outward along its two adjacent edge directions, which grows
            ' the mask by Margin on every side.
            MaskPoints(0) = GetPointFFromDistanceAndDegree(MaskPoints(0), Margin, CType(-Angle, Single))
            MaskPoints(0) = GetPointFFromDistanceAndDegree(MaskPoints(0), Margin, CType(-Angle + 270, Single))
            MaskPoints(1) = GetPointFFromDistanceAndDegree(MaskPoints(1), Margin, CType(-Angle, Single))
            MaskPoints(1) = GetPointFFromDistanceAndDegree(MaskPoints(1), Margin, CType(-Angle + 90, Single))
            MaskPoints(2) = GetPointFFromDistanceAndDegree(MaskPoints(2), Margin, CType(-Angle + 180, Single))
            MaskPoints(2) = GetPointFFromDistanceAndDegree(MaskPoints(2), Margin, CType(-Angle + 90, Single))
            MaskPoints(3) = GetPointFFromDistanceAndDegree(MaskPoints(3), Margin, CType(-Angle + 180, Single))
            MaskPoints(3) = GetPointFFromDistanceAndDegree(MaskPoints(3), Margin, CType(-Angle + 270, Single))
        End If
        Return MaskPoints
    End Function

    ''' <summary>
    ''' The straight mask behind Text as TextSymbol draws it at PointF (plus its offsets).
    ''' </summary>
    Friend Shared Function GetPointFsForMask(ByVal Text As String, ByVal PointF As GalriLix.Drawing.PointF, ByVal TextSymbol As TextSymbol, ByVal G As GalriLix.Drawing.GraphicsX) As GalriLix.Drawing.PointF()
        Return GetStraightMask(New GalriLix.Drawing.PointF(PointF.X + TextSymbol.XOffset, PointF.Y + TextSymbol.YOffset), Misc.Graphics_MeasureString(G, Text, TextSymbol.Font), TextSymbol.MaskMargin)
    End Function

    Friend Shared Function GetStraightMask(ByVal StartingPointF As GalriLix.Drawing.PointF, ByVal SizeF As System.Drawing.SizeF, ByVal Margin As Integer) As GalriLix.Drawing.PointF()
        Dim Points(3) As GalriLix.Drawing.PointF

        ' Corners run clockwise on screen from StartingPointF as the top-left: right by the width,
        ' down by 95% of the height, then back left. Margin pushes each corner outward by Margin
        ' in both X and Y.
        Points(0) = StartingPointF
        Points(1) = GetPointFFromDistanceAndDegree(Points(0), SizeF.Width, 0)
        Points(2) = GetPointFFromDistanceAndDegree(Points(1), SizeF.Height * 0.95, 90)
        Points(3) = GetPointFFromDistanceAndDegree(Points(2), SizeF.Width, 180)

        If Margin <> 0 Then
            Points(0).X = Points(0).X - Margin
            Points(0).Y = Points(0).Y - Margin
            Points(1).X = Points(1).X + Margin
            Points(1).Y = Points(1).Y - Margin
            Points(2).X = Points(2).X + Margin
            Points(2).Y = Points(2).Y + Margin
            Points(3).X = Points(3).X - Margin
            Points(3).Y = Points(3).Y + Margin
        End If
        Return Points
    End Function
    Friend Shared Function GeneralizePointFs(ByVal PointFs() As GalriLix.Drawing.PointF, ByVal Tolerance As Double) As GalriLix.Drawing.PointF()
        Dim Index, StartIndex, I As Integer
        Dim Distance As Double
        Dim FilteredPoints() As GalriLix.Drawing.PointF

        StartIndex = 0

        If Tolerance > 0 Then
            While StartIndex < PointFs.GetLength(0) - 1
                For I = StartIndex + 1 To PointFs.GetLength(0) - 1
                    Distance = GetDistanceBetweenTwoPointFs(PointFs(StartIndex), PointFs(I))
                    If Distance > Tolerance Then
                        ReDim Preserve FilteredPoints(Index)
                        FilteredPoints(Index) = PointFs(StartIndex)
                        Index += 1
                        StartIndex = I
                        Exit For
                    End If
                    If I = PointFs.GetLength(0) - 1 Then Exit While
                Next I
            End While
            ' The point the walk stopped on is kept too.
            If FilteredPoints IsNot Nothing Then
                ReDim Preserve FilteredPoints(Index)
                FilteredPoints(Index) = PointFs(StartIndex)
            End If

            If FilteredPoints IsNot Nothing Then If FilteredPoints.GetLength(0) < 3 Then FilteredPoints = Nothing
            If FilteredPoints IsNot Nothing Then Return FilteredPoints
            Return PointFs
        Else
            Return PointFs
        End If
    End Function
    Friend Shared Function AreAllPointFsInsideRectangleF(ByVal PointFs() As GalriLix.Drawing.PointF, ByVal RectangleF As RectangleFP) As Boolean
        Dim I As Integer
        ' Bounds are tested as X to Width and Y to Height, ends included, so Width and Height are
        ' read as the right and bottom coordinates. An empty array returns True.
        For I = 0 To PointFs.GetLength(0) - 1
            If Not (PointFs(I).X >= RectangleF.X And PointFs(I).X <= RectangleF.Width And PointFs(I).Y >= RectangleF.Y And PointFs(I).Y <= RectangleF.Height) Then
                Return False
            End If
        Next
        Return True
    End Function
    Friend Shared Function IsPointFInsideRectangleF(ByVal PointF As GalriLix.Drawing.PointF, ByVal RectangleF As RectangleFP) As Boolean
        ' Uses the same bounds as AreAllPointFsInsideRectangleF: X to Width and Y to Height, ends
        ' included.
        If Not (PointF.X >= RectangleF.X And PointF.X <= RectangleF.Width And PointF.Y >= RectangleF.Y And PointF.Y <= RectangleF.Height) Then
            Return False
        End If
        Return True
    End Function

    Friend Shared Function ClipPolygonFToRectangleF(ByVal PolygonF As PolygonF, ByVal RectangleF As RectangleFP) As PolygonF
        ' clipping of the parts is not supported: the PolygonF is returned unchanged
        Dim ClippedPolygon As PolygonF
        Dim SimpleClippedPolygon As SimplePolygonF
        Dim i, Counter As Integer
        Dim HasPartOutside As Boolean

        ClippedPolygon = New PolygonF
        SimpleClippedPolygon = New SimplePolygonF
        Try
            If PolygonF.Parts IsNot Nothing Then
                ' checking if completly outside
                For i = 0 To PolygonF.Parts.GetLength(0) - 1
                    If Not AreAllPointFsInsideRectangleF(PolygonF.Parts(i).Points, RectangleF) Then
                        HasPartOutside = True
                        Exit For
                    End If
                Next i
                If HasPartOutside Then
                    For Counter = 0 To PolygonF.Parts.GetLength(0) - 1
                        ReDim Preserve ClippedPolygon.Parts(Counter)
                        ClippedPolygon.Parts(Counter) = PolygonF.Parts(Counter)
                    Next
                End If
            End If

            If ClippedPolygon.Parts IsNot Nothing Then
                Throw (New System.Exception("MapGeometry.ClipPolygonFToRectangleF does not support Polygon.Parts"))
            End If
            Return PolygonF
        Catch
            Return PolygonF
        End Try
    End Function

    Friend Shared Function IsPointFInsidePolygonF(ByVal PointF As GalriLix.Drawing.PointF, ByVal PolygonF As PolygonF) As Boolean
        Dim I, J, Index As Integer
        Dim Points() As GalriLix.Drawing.PointF
        Dim PointF1, PointF2, PointF0 As GalriLix.Drawing.PointF
        Dim TestPoint As New GalriLix.Drawing.PointF
        Dim Residue As Double
        ' Extent holds X, Y, Width and Height on the canvas. A point outside it returns False at
        ' once; points on its edge go on to the ray test.
        Dim Result As Boolean

        If PointF.X < PolygonF.Extent.X Or PointF.X > PolygonF.Extent.X + PolygonF.Extent.Width Or PointF.Y < PolygonF.Extent.Y Or PointF.Y > PolygonF.Extent.Y + PolygonF.Extent.Height Then
            Result = False
        Else
            'point outsidePolygonF box
            TestPoint.X = PointF.X + PolygonF.Extent.Width 'points jamais à l'intérieur du polygone (côté droite pour top to down)
            ' The ray runs horizontally to the right and ends one extent width past the point,
            ' which is beyond the right edge for any point inside the extent.
            TestPoint.Y = PointF.Y

            For I = 0 To PolygonF.Parts.GetLength(0) - 1
                For J = 0 To PolygonF.Parts(I).Points.GetLength(0) - 1

                    If J < PolygonF.Parts(I).Points.GetLength(0) - 1 Then
                        PointF1 = PolygonF.Parts(I).Points(J)
                        PointF2 = PolygonF.Parts(I).Points(J + 1)
                    Else
                        PointF1 = PolygonF.Parts(I).Points(J)
                        PointF2 = PolygonF.Parts(I).Points(0)
                    End If

                    PointF0 = New GalriLix.Drawing.PointF
                    PointF0 = GetPointFFromLineSegmentIntersection(PointF1, PointF2, PointF, TestPoint)

                    ' A crossing that was already found is skipped, so a ray through a vertex,
                    ' which meets both adjacent edges, counts once.
                    If Not PointF0.IsEmpty And Not (IsPointFDuplicate(Points, PointF0)) Then
                        ' PointF0.X = PointF0.X is False only when the value is NaN.
                        If PointF0.X = PointF0.X AndAlso PointF0.Y = PointF0.Y Then
                            If PointF2.Y < PointF.Y And PointF1.Y < PointF.Y Or Not (PointF2.Y > PointF.Y And PointF1.Y > PointF.Y) Then
                                ReDim Preserve Points(Index)
                                Points(Index) = PointF0
                                Index += 1
                            End If
                        Else
                            ReDim Preserve Points(Index)
                            Points(Index) = PointF0
                            Index += 1
                        End If
                    End If
                Next J
            Next I
            'test if even
            If Points IsNot Nothing Then
                ' An odd count means inside. With no crossings, Points stays Nothing and Result
                ' stays False.
                Residue = Math.IEEERemainder(CDbl(Points.GetLength(0)), 2)
            Else
                Result = False
            End If
            If Residue <> 0 Then
                Result = True
            End If
        End If
        Return Result
    End Function
    Friend Shared Function GetPointFFromLineSegmentIntersection(ByVal Pt1 As GalriLix.Drawing.PointF, ByVal Pt2 As GalriLix.Drawing.PointF, ByVal CompPt1 As GalriLix.Drawing.PointF, ByVal CompPt2 As GalriLix.Drawing.PointF) As GalriLix.Drawing.PointF
        Dim ReturnValue_PointF As GalriLix.Drawing.PointF


        Dim y_intercept As Single
        Dim y_intercept_line As Single
        Dim slope As Single
        Dim slope_line As Single
        Dim X As Single
        Dim Y As Single

        'x and y points from point 1        
        Dim X1 As Single = Pt1.X
        Dim X2 As Single = Pt2.X
        Dim X1_line As Single
        Dim X2_line As Single
        Dim Y1 As Single = Pt1.Y
        Dim Y2 As Single = Pt2.Y
        Dim Y1_line As Single
        Dim Y2_line As Single

        X1_line = CompPt1.X
        X2_line = CompPt2.X
        Y1_line = CompPt1.Y
        Y2_line = CompPt2.Y
        Try

            'Both lines horizontal (and not both vertical): no intersection
            '----------------------------------------------------------------------------
            If (X1 = X2) And (X1_line = X2_line) Or Not ((Y1 = Y2) And (Y1_line = Y2_line)) Then
                ' Lines are written as x = slope*y + intercept, so vertical lines need no special
                ' case but horizontal ones do. When a segment is horizontal, Y comes straight from
                ' it and X from the other line.
                If (Y2 = Y1) And Not (Y2_line = Y1_line) Then
                    ' to find X for a horizontal line
                    slope_line = (X2_line - X1_line) / (Y2_line - Y1_line)
                    y_intercept_line = X1_line - (slope_line * Y1_line)
                    Y = Y1
                    X = (slope_line * Y) + y_intercept_line
                ElseIf (Y2_line = Y1_line) And Not (Y2 = Y1) Then
                    ' to find X for a horizontal line
                    slope = (X2 - X1) / (Y2 - Y1)
                    y_intercept = X1 - (slope * Y1)
                    Y = Y1_line
                    X = (slope * Y) + y_intercept
                Else
                    slope = (X2 - X1) / (Y2 - Y1)
                    y_intercept = X1 - (slope * Y1)
                    'Calculate the slope and y-intercept of the line from the POINT1 and POINT2
                    slope_line = (X2_line - X1_line) / (Y2_line - Y1_line)
                    y_intercept_line = X1_line - (slope_line * Y1_line)
                    'Calculate the actual intersections between the two lines
                    Y = (y_intercept_line - y_intercept) / (slope - slope_line)
                    X = (slope * Y) + y_intercept
                End If
                If ((Y >= Y1 And Y <= Y2) Or (Y >= Y2 And Y <= Y1)) And _
                    ((X >= X1 And X <= X2) Or (X >= X2 And X <= X1)) Then
                    ' A point is returned only when the second segment is vertical or horizontal;
                    ' IsPointFInsidePolygonF passes a horizontal ray.
                    If X1_line = X2_line And Y <= System.Math.Max(Y1_line, Y2_line) And _
                        Y >= System.Math.Min(Y1_line, Y2_line) Then
                        ReturnValue_PointF = New GalriLix.Drawing.PointF(X, Y)
                        Return ReturnValue_PointF
                    End If

                    If Y1_line = Y2_line And X <= System.Math.Max(X1_line, X2_line) And _
                        X >= System.Math.Min(X1_line, X2_line) Then
                        ReturnValue_PointF = New GalriLix.Drawing.PointF(X, Y)
                        Return ReturnValue_PointF
                    End If
                End If
            End If
        Catch
        End Try
        ' Nothing on a structure return type yields the default PointF with every field zero,
        ' which is the same value as a genuine crossing at (0,0).
        Return Nothing
    End Function
    Friend Shared Function IsPointFDuplicate(ByVal PointFs() As GalriLix.Drawing.PointF, ByVal PointF As GalriLix.Drawing.PointF) As Boolean
        Dim I As Integer
        If Not PointF.IsEmpty AndAlso PointFs IsNot Nothing Then
            For I = 0 To PointFs.GetLength(0) - 1
                ' An empty PointF or a Nothing array is never treated as a duplicate.
                If Math.Round(CDbl(PointFs(I).X), 12) = Math.Round(CDbl(PointF.X), 12) And Math.Round(CDbl(PointFs(I).Y), 12) = Math.Round(CDbl(PointF.Y), 12) Then Return True
            Next
        End If
        Return False
    End Function
    Friend Shared Function GetTangentPolygon(ByVal Ellipse1 As Ellipse, ByVal Ellipse2 As Ellipse) As Polygon
        'Tangent lines fall into four categories. Two ellipses can have zero, two, three or four common tangent lines.

        Dim Polygon As New Polygon
        Dim MultiPoint As MultiPoint
        ' The arguments are swapped when Ellipse2's centre is directly above, directly left of,
        ' left and below, or right and below Ellipse1's centre. Every other placement passes them
        ' as given.
        If ((Ellipse2.Center.X = Ellipse1.Center.X) And (Ellipse2.Center.Y > Ellipse1.Center.Y)) Or _
            ((Ellipse2.Center.X < Ellipse1.Center.X) And (Ellipse2.Center.Y = Ellipse1.Center.Y)) Or _
            ((Ellipse2.Center.X < Ellipse1.Center.X) And (Ellipse2.Center.Y < Ellipse1.Center.Y)) Or _
            ((Ellipse2.Center.X > Ellipse1.Center.X) And (Ellipse2.Center.Y < Ellipse1.Center.Y)) Then
            MultiPoint = GetMultiPointFromTangentsEllipses(Ellipse2, Ellipse1)
        Else
            MultiPoint = GetMultiPointFromTangentsEllipses(Ellipse1, Ellipse2)
        End If
        Polygon.Parts.Add(MultiPoint)
        Return Polygon
    End Function
    Friend Shared Function GetMultiPointFromTangentsEllipses(ByVal Ellipse1 As Ellipse, ByVal Ellipse2 As Ellipse) As MultiPoint
        Dim ResultPoints As Points
        Dim MultiPoint As MultiPoint
        ' The circle routine is used only when both shapes have equal width and height; any other
        ' ellipse goes through the general routine.
        If (Ellipse1.Width = Ellipse1.Height) And (Ellipse2.Width = Ellipse2.Height) Then
            ResultPoints = GetTangentsFromTwoCircles(Ellipse1, Ellipse2)
        Else
            ResultPoints = GetTangentsFromTwoEllipses(Ellipse1, Ellipse2)
        End If
        MultiPoint = New MultiPoint
        For Each PointShape As PointShape In ResultPoints
            MultiPoint.Points.Add(PointShape)
        Next
        Return MultiPoint
    End Function
#End Region

#Region "Math utilities"
    Public Shared Function ConvertDouble(ByVal inputValue As Double, ByVal placesAfter As Integer) As Decimal
        ' Truncates to placesAfter decimals without rounding: 3.14159 with 2 gives 3.14, and 2.999
        ' with 2 gives 2.99. A value with no decimal part comes back whole. The string is split on
        ' ".", so truncation happens only where the current culture writes "." as the separator.
        ' placesAfter must not exceed the digits present after the point, or Substring throws.
        Dim outputBuilder As New System.Text.StringBuilder()
        Dim doubleString As String
        Dim doubleArray() As String
        Dim decimalValue As Decimal
        ' Convert input value to a string. 
        doubleString = Convert.ToString(inputValue)
        ' Split string based on decimal point.
        doubleArray = doubleString.Split(Convert.ToChar("."))
        ' Check array bound, append to output string. 
        If doubleArray.GetLowerBound(0) = 0 Then
            outputBuilder.Append(doubleArray(0))
        End If
        ' Check array bound, append to output string.
        If doubleArray.GetUpperBound(0) = 1 Then
            outputBuilder.Append(".")
            outputBuilder.Append(doubleArray(1).Substring(0, placesAfter))
        End If
        ' Convert string back to Decimal.
        decimalValue = Convert.ToDecimal(outputBuilder.ToString)
        Return decimalValue
    End Function
    Friend Shared Function ReverseMultiPointOrder(ByVal Part As MultiPoint) As MultiPoint
        Dim i As Integer
        Dim ReversedPart As New MultiPoint
        i = Part.Points.Count - 1
        ' The first point stays first and the rest are reversed, so A,B,C,D becomes A,D,C,B and a
        ' closed ring keeps its starting vertex. The part needs at least one point.
        ReversedPart.Points.Add(Part.Points(0))

        While i > 0
            ReversedPart.Points.Add(Part.Points(i))
            i -= 1
        End While

        ReversedPart.mBlock = Part.Block

        ' Because the point order is reversed, the recorded ring direction is flipped to match;
        ' RingType and Block carry over unchanged.
        If Part.RingOrder = RingOrderEnum.ClockWise Then
            ReversedPart.RingOrder = RingOrderEnum.CounterClockWise
        Else
            ReversedPart.RingOrder = RingOrderEnum.ClockWise
        End If
        ReversedPart.RingType = Part.RingType

        Return ReversedPart
    End Function
    Friend Shared Function GetDistanceBasedOnLengthAndInterval(ByVal Length As Double, ByVal Upper As Double, ByVal Lower As Double, ByVal Value As Double) As Double
        ' Linear interpolation of Value from the range Lower..Upper onto 0..Length. Example:
        ' Length 200, Lower 10, Upper 50 and Value 30 give 200/40 = 5 per unit, times 20, which is
        ' 100. Values outside the interval extrapolate, and Upper equal to Lower divides by zero.
        Dim Interval As Double = Upper - Lower
        Dim UnitsPerInterval As Double = Length / Interval
        Dim ValueFromOrigin As Double = (Value - Lower)
        Return ValueFromOrigin * UnitsPerInterval
    End Function

    Friend Shared Function GetPointShapeFromLineShapeBasedOnDistance(ByVal LineShape As LineShape, ByVal Distance As Double) As PointShape
        Dim LineSegmentDistance As Double
        Dim DistanceFromLineStart As Double

        ' Distance is measured along the line from its first point, in map units.
        If Distance = 0 Then
            'Distance = Start of Line
            Return LineShape.Points(0)
        Else
            'Distance <> Start of Line
            'Find PointShape on line based on distance
            Dim LineDistance As Double = 0
            Dim I As Integer
            Dim A, B, C, D, m, b_calc As Double
            ' A Distance beyond the line's total length finds no segment, and the function then
            ' returns Nothing.
            For I = 0 To LineShape.Points.Count - 2
                Dim PointShape1 As PointShape = LineShape.Points(I)
                Dim PointShape2 As PointShape = LineShape.Points(I + 1)
                Dim X1 As Double = PointShape1.X
                Dim Y1 As Double = PointShape1.Y
                Dim X2 As Double = PointShape2.X
                Dim Y2 As Double = PointShape2.Y
                LineSegmentDistance = GetDistanceBetweenTwoPointShapes(PointShape1, PointShape2)
                'http://www.analyzemath.com/CircleEq/CircleEq.html

                DistanceFromLineStart += LineSegmentDistance

                ' The target falls on this segment, so the segment's line is intersected with a
                ' circle of radius Distance - LineDistance around the segment's start. Example: a
                ' first segment (0,0)-(3,4) with Distance 2.5 gives A = 25/9, B = 0 and C = -6.25,
                ' so X = 1.5 and the point is (1.5,2).
                If Distance <= DistanceFromLineStart Then
                    'Get M B
                    If Math.Round(X1, 4) <> Math.Round(X2, 4) Then 'If the Line is not Vertical
                        'The slope For all x are the points on the line:
                        m = (Y2 - Y1) / (X2 - X1)

                        'Given a slope And a point On the line, find the equation of the line
                        'y = m*x + b
                        b_calc = Y1 - m * X1

                        'Find the intersection of the line And a circle
                        '(x-p)² + (y-q)² = r²
                        A = 1 + Math.Pow(m, 2)
                        B = (2 * m * b_calc) - (2 * X1) - (2 * Y1 * m)
                        C = Math.Pow(X1, 2) + Math.Pow(Y1, 2) + Math.Pow(b_calc, 2) - (2 * Y1 * b_calc) - Math.Pow(Distance - LineDistance, 2)
                        ' The Abs calls below stop a slightly negative discriminant, caused by
                        ' rounding, from producing NaN.
                        D = Math.Pow(B, 2) - (4 * A * C) 'Discriminant

                        'Quadratic formula
                        Dim X As Double = (-B + Math.Sqrt(Math.Abs(D))) / (2 * A)
                        ' Y here holds the second X root, not a Y coordinate; whichever root lies
                        ' within the segment's X range is used.
                        Dim Y As Double = (-B - Math.Sqrt(Math.Abs(D))) / (2 * A)

                        If ((X >= X2) And (X <= X1)) Or ((X >= X1) And (X <= X2)) Then
                            Return New PointShape(X, (m * X) + b_calc)
                        ElseIf ((Y >= X2) And (Y <= X1)) Or ((Y >= X1) And (Y <= X2)) Then
                            Return New PointShape(Y, (m * Y) + b_calc)
                        Else
                            Return LineShape.Points(0)
                        End If

                    Else
                        'For vertical segment line never has m and intercepts
                        If Y1 <= Y2 Then
                            ' Segments whose end X values agree to 4 decimals are treated as
                            ' vertical, which avoids a huge slope; the point then moves straight
                            ' along Y.
                            Return New PointShape(X1, Y1 + (Distance - LineDistance))
                        Else
                            Return New PointShape(X1, Y1 - (Distance - LineDistance))
                        End If
                    End If
                End If
                LineDistance += LineSegmentDistance
            Next

        End If
    End Function

    Friend Shared Function GetAngleFromLineShapeBasedOnDistance(ByVal LineShape As LineShape, ByVal Distance As Double) As Double
        Dim LineSegmentDistance As Double
        Dim I As Integer
        Dim m, b_calc, C, D, m_calc As Double

        If Distance = 0 Then
            Return GetAngleFromTwoPointRs(New PointR(LineShape.Points(0).X, LineShape.Points(0).Y), New PointR(LineShape.Points(1).X, LineShape.Points(1).Y))
        End If

        'Find PointShape on line based on distance
        Dim LineDistance As Double = 0
        For I = 0 To LineShape.Points.Count - 2
            Dim PointShape1 As PointShape = LineShape.Points(I)
            Dim PointShape2 As PointShape = LineShape.Points(I + 1)
            Dim X1 As Double = PointShape1.X
            Dim Y1 As Double = PointShape1.Y
            Dim X2 As Double = PointShape2.X
            Dim Y2 As Double = PointShape2.Y
            LineSegmentDistance = GetDistanceBetweenTwoPointShapes(PointShape1, PointShape2)
            'http://www.analyzemath.com/CircleEq/CircleEq.html

            'Get M B
            'The slope For all x are the points on the line:
            m = (Y2 - Y1) / (X2 - X1)

            'Given a slope And a point On the line, find the equation of the line
            'y = m*x + b
            b_calc = Y1 - m * X1

            'Find the intersection of the line And a circle
            '(x-p)² + (y-q)² = r²
            Dim A As Double = 1 + Math.Pow(m, 2)
            Dim B As Double = (2 * m * b_calc) - (2 * X1) - (2 * Y1 * m)
            C = Math.Pow(X1, 2) + Math.Pow(Y1, 2) + Math.Pow(b_calc, 2) - (2 * Y1 * b_calc) - Math.Pow(Distance - LineDistance, 2)
            D = Math.Pow(B, 2) - (4 * A * C) 'Discriminant

            'Quadratic formula
            Dim X As Double = (-B + Math.Sqrt(D)) / (2 * A)
            Dim Y As Double = (-B - Math.Sqrt(D)) / (2 * A)

            If Distance > LineDistance + LineSegmentDistance AndAlso I < LineShape.Points.Count - 2 Then
                LineDistance += LineSegmentDistance
                Continue For
            End If

            If X1 <> X2 Then
                Return GetAngleFromTwoPointRs(New PointR(X1, Y1), New PointR(X2, Y2))
            Else
                'For vertical segment line never has m and intercepts
                m_calc = X1
                If Y1 <= Y2 Then
                    Y = Y1 + (Distance - LineDistance)
                Else
                    Y = Y1 - (Distance - LineDistance)
                End If
                Return GetAngleFromTwoPointRs(New PointR(X1, Y1), New PointR(X2, Y2))
            End If
        Next
    End Function

    ''' <summary>
    ''' Right is 0, so it is also the value of an unset Side.
    ''' </summary>
    Friend Enum Side
        Right
        Left
    End Enum
    Friend Shared Function GetLineSegmentSide(ByVal LinePointShape1 As PointShape, ByVal LinePointShape2 As PointShape, ByVal PointShape As PointShape) As Side
        Dim m As Double
        Dim b As Double
        Dim CrossingPoint_m As Double
        Dim CrossingPoint_b As Double
        Dim ReturnValue_Side As Side

        Dim LinePointShapeX1 As Double = LinePointShape1.X
        Dim LinePointShapeX2 As Double
        Dim ProjectionX As Double
        Dim CrossingPointX As Double
        Dim LinePointShapeY1 As Double = LinePointShape1.Y
        Dim LinePointShapeY2 As Double
        Dim ProjectionY As Double
        Dim CrossingPointY As Double
        LinePointShapeX2 = LinePointShape2.X
        LinePointShapeY2 = LinePointShape2.Y

        CrossingPointX = PointShape.X
        CrossingPointY = PointShape.Y

        ' For a vertical line m is infinite, and for a horizontal line CrossingPoint_m is; the
        ' projection is then unusable, but those two cases below never read it.
        m = (LinePointShapeY2 - LinePointShapeY1) / (LinePointShapeX2 - LinePointShapeX1)
        b = LinePointShapeY1 - (m * LinePointShapeX1)

        CrossingPoint_m = -1 / m
        CrossingPoint_b = CrossingPointY - (CrossingPoint_m * CrossingPointX)

        'Projection of the PointShape on the line
        ProjectionX = (CrossingPoint_b - b) / (m - CrossingPoint_m)
        ProjectionY = (CrossingPoint_m * ProjectionX) + CrossingPoint_b

        ' Side is relative to travel from LinePointShape1 to LinePointShape2 with Y up: heading
        ' toward +X, points with smaller Y are on the Right. The line is treated as infinite, not
        ' as a segment.
        If LinePointShapeY1 = LinePointShapeY2 Then
            If LinePointShapeX1 < LinePointShapeX2 Then
                If CrossingPointY < LinePointShapeY1 Then
                    ReturnValue_Side = Side.Right
                End If
                If CrossingPointY > LinePointShapeY1 Then
                    ReturnValue_Side = Side.Left
                End If
            ElseIf LinePointShapeX1 > LinePointShapeX2 Then
                If CrossingPointY < LinePointShapeY1 Then
                    ReturnValue_Side = Side.Left
                End If
                If CrossingPointY > LinePointShapeY1 Then
                    ReturnValue_Side = Side.Right
                End If
            End If
        ElseIf LinePointShapeX1 < LinePointShapeX2 Then
            ' Heading toward +X, a point with greater Y than its perpendicular foot is on the
            ' Left.
            If CrossingPointY < ProjectionY Then ReturnValue_Side = Side.Right
            If CrossingPointY > ProjectionY Then ReturnValue_Side = Side.Left
        ElseIf LinePointShapeX1 > LinePointShapeX2 Then
            If CrossingPointY < ProjectionY Then ReturnValue_Side = Side.Left
            If CrossingPointY > ProjectionY Then ReturnValue_Side = Side.Right
        ElseIf LinePointShapeX1 = LinePointShapeX2 AndAlso LinePointShapeY1 < LinePointShapeY2 Then
            If CrossingPointX < LinePointShapeX1 Then
                ReturnValue_Side = Side.Left
            End If
            If CrossingPointX > LinePointShapeX1 Then
                ReturnValue_Side = Side.Right
            End If
        ElseIf LinePointShapeX1 = LinePointShapeX2 AndAlso LinePointShapeY1 > LinePointShapeY2 Then
            If CrossingPointX < LinePointShapeX1 Then
                ReturnValue_Side = Side.Right
            End If
            If CrossingPointX > LinePointShapeX1 Then
                ReturnValue_Side = Side.Left
            End If
        End If
        ' A point exactly on the line matches none of the tests and returns Right, the enum's
        ' default.
        Return ReturnValue_Side
    End Function
#End Region

End Class
End Namespace
