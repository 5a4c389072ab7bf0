Option Explicit On 


Namespace Geometry
    ''' <summary>
    ''' Represents the base class for line shapes
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class BaseLineShape
        Inherits BaseShape
        ''' <summary>
        ''' Line shapes must supply GetClosestPointTo, which BaseShape.GetShortestLineTo calls for
        ''' whichever end is a line. If it returns Nothing, no connecting line is built. Length is
        ''' the Default property, so line(shapeUnit, displayUnit) reads the length.
        ''' </summary>
        Public Sub New()
            ' Runs the BaseShape evaluation check, so every line shape constructor can throw.
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Gets the length of the BaseLineShape
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public MustOverride ReadOnly Property Length(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits) As Double
        ''' <summary>
        ''' Gets whether this line object is self intersecting or not
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property SelfIntersecting() As Boolean

        ''' <summary>
        ''' Gets the crossing positions of this BaseShape and the BaseAreaShape
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function GetCrossings(ByVal AreaShape As BaseAreaShape) As Geometry.MultiPoint

        ''' <summary>
        ''' Gets the crossing positions of this BaseShape and the BaseLineShape
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function GetCrossings(ByVal BaseLineShape As BaseLineShape) As Geometry.MultiPoint

        ''' <summary>
        ''' Gets whether this shape intersects with the BaseAreaShape
        ''' </summary>
        ''' <param name="BaseAreaShape"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function Intersects(ByVal BaseAreaShape As BaseAreaShape) As Boolean

        ''' <summary>
        ''' Gets whether this shape intersects with the BaseLineShape
        ''' </summary>
        ''' <param name="BaseLineShape"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function Intersects(ByVal BaseLineShape As BaseLineShape) As Boolean

        ''' <summary>
        ''' Rotates the BaseLineShape clockwise from the pivot point with the specified angle (in degree)
        ''' </summary>
        ''' <param name="PivotPointShape">The Pivot point to rotate around</param>
        ''' <param name="DegreeAngle">Angle to rotate with, in degree</param>
        ''' <remarks></remarks>
        ''' 
        Public MustOverride Sub Rotate(ByVal PivotPointShape As PointShape, ByVal DegreeAngle As Single)

        ''' <summary>
        ''' Scales up the BaseLineShape based on a Percentage
        ''' </summary>
        ''' <param name="Percentage">Percentage value to scale with</param>
        ''' <remarks></remarks>
        Public MustOverride Sub ScaleUp(ByVal Percentage As Single)

        ''' <summary>
        ''' Scales down the BaseLineShape based on a Percentage
        ''' </summary>
        ''' <param name="Percentage">Percentage value to scale with</param>
        ''' <remarks></remarks>
        Public MustOverride Sub ScaleDown(ByVal Percentage As Single)

        ''' <summary>
        ''' Gets the Closest Point on the line to the shape specified. This method can be used to get the shortest connection between the shapes. For instance, if the input shape is a point, the result of this method can be used to draw a line between the closest point on the line and the input point.
        ''' </summary>
        ''' <param name="ShapesUnit">Length Unit in which the input shape is in</param>
        ''' <param name="BaseShape">Base shape to find the closest point to</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function GetClosestPointTo(ByVal ShapesUnit As MapLengthUnits, ByVal BaseShape As BaseShape) As PointShape

        ''' <summary>
        ''' Gets the end point of the BaseLineShape after negotiating the distance and units from the starting point of the FromPoint
        ''' </summary>
        ''' <param name="FromVertex">First or last vertex</param>
        ''' <param name="Distance">The distance to negotiate</param>
        ''' <param name="ShapesUnit">The shape unit of measure</param>
        ''' <param name="DistanceUnit">The distance unit of measure</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function GetPointOnLine(ByVal FromVertex As FromVertex, ByVal Distance As Double, ByVal ShapesUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits) As PointShape

        ''' <summary>
        ''' Gets the end point of the BaseLineShape after negotiating the percentage of this BaseLineShape from the starting point of the FromPoint
        ''' </summary>
        ''' <param name="FromVertex">First or last vertex</param>
        ''' <param name="Percentage">The percentage value to negotiate</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function GetPointOnLine(ByVal FromVertex As FromVertex, ByVal Percentage As Double) As PointShape

        ''' <summary>
        ''' Gets the line segment negotiating the distance and units from the starting point of the FromPoint after skipping the StartingDistance value from the starting vertex
        ''' </summary>
        ''' <param name="FromVertex">First or last vertex</param>
        ''' <param name="StartingDistance">Starting distance to negotiate with</param>
        ''' <param name="Length">The distance to negotiate</param>
        ''' <param name="ShapeUnit">The shape unit of measure</param>
        ''' <param name="DistanceUnit">The Distance unit of measure</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function GetLineOnLine(ByVal FromVertex As FromVertex, ByVal StartingDistance As Double, ByVal Length As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits) As BaseLineShape

        ''' <summary>
        ''' Gets the line segment negotiating the distance and units from the starting point of the FromPoint after skipping the StartingDistance value from the starting vertex. This method returns the
        ''' remaining line after the length distance is removed.
        ''' </summary>
        ''' <param name="FromVertex">First or last vertex</param>
        ''' <param name="StartingDistance">Starting distance to negotiate with</param>
        ''' <param name="ShapeUnit">The shape unit of measure</param>
        ''' <param name="DistanceUnit">The Distance unit of measure</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function GetLineOnLine(ByVal FromVertex As FromVertex, ByVal StartingDistance As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits) As BaseLineShape

        ''' <summary>
        ''' Reverses the points in the baseline shape
        ''' </summary>
        ''' <remarks></remarks>
        Public MustOverride Sub ReversePoints()

        ''' <summary>
        ''' Returns the Polygon that the line delimits
        ''' </summary>
        Public MustOverride Function ToPolygon() As Polygon


    End Class
End Namespace
