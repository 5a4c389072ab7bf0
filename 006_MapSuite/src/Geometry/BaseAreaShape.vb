Option Explicit On 

Namespace Geometry
    ''' <summary>
    ''' Represents base class for area shapes
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class BaseAreaShape
        Inherits BaseShape
        Protected mCurrentPartCount As Integer
        Protected mCentroid As PointShape
        Protected mTotalArea As Double
        Protected mPerimeter As Double
        Protected mEnvelop As StraightRectangle
        ''' <summary>
        ''' Area shapes must supply Contains, which PointShape uses to report 0 distance for a point
        ''' inside a polygon. They must also supply GetClosestPointTo, which GetShortestLineTo calls
        ''' for whichever end is an area. Area is the Default property, so shape(shapeUnit,
        ''' areaUnit) reads the area.
        ''' </summary>
        Public Sub New()
            ' Runs the BaseShape evaluation check, so every area shape constructor can throw.
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Gets the area of this BaseAreaShape
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public MustOverride ReadOnly Property Area(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayAreaUnit As MapAreaUnits) As Double
        ''' <summary>
        ''' Gets the perimeter of this BaseAreaShape
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property Perimeter(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits) As Double
        ''' <summary>
        ''' Gets the centroid of the BaseAreaShape
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property Centroid(ByVal ShapeUnit As MapLengthUnits) As PointShape

        ''' <summary>
        ''' Gets whether this shape contains the baseshape
        ''' </summary>
        ''' <param name="BaseShape"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function Contains(ByVal BaseShape As BaseShape) As Boolean

        ''' <summary>
        ''' Gets the crossing positions of this BaseShape and the BaseAreaShape
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function GetCrossings(ByVal BaseAreaShape As BaseAreaShape) As Geometry.MultiPoint

        ''' <summary>
        ''' Gets the crossing positions of this BaseShape and the BaseLineShape
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function GetCrossings(ByVal BaseLineShape As BaseLineShape) As Geometry.MultiPoint

        ''' <summary>
        ''' Gets whether this shape intersects with the MultiPoint
        ''' </summary>
        ''' <param name="MultiPoint"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function Intersects(ByVal MultiPoint As MultiPoint) As Boolean

        ''' <summary>
        ''' Gets whether this shape intersects with the BaseAreaShape
        ''' </summary>
        ''' <param name="AreaShape"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function Intersects(ByVal AreaShape As BaseAreaShape) As Boolean

        ''' <summary>
        ''' Gets whether this shape intersects with the BaseLineShape
        ''' </summary>
        ''' <param name="BaseLineShape"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function Intersects(ByVal BaseLineShape As BaseLineShape) As Boolean
        ''' <summary>
        ''' Scales up the BaseAreaShape based on a Percentage
        ''' </summary>
        ''' <param name="Percentage">Percentage value to scale with</param>
        ''' <remarks></remarks>
        ''' 
        Public MustOverride Sub ScaleUp(ByVal Percentage As Single)

        ''' <summary>
        ''' Scales down the BaseAreaShape based on a Percentage
        ''' </summary>
        ''' <param name="Percentage">Percentage value to scale with</param>
        ''' <remarks></remarks>
        Public MustOverride Sub ScaleDown(ByVal Percentage As Single)

        ''' <summary>
        ''' Gets the Closest Point on the arsa to the shape specified. This method can be used to get the shortest connection between the shapes. For instance, if the input shape is a point, the result of this method can be used to draw a line between the closest point on the area and the input point.
        ''' </summary>
        ''' <param name="ShapesUnit">Length Unit in which the input shape is in</param>
        ''' <param name="BaseShape">Base shape to find the closest point to</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function GetClosestPointTo(ByVal ShapesUnit As MapLengthUnits, ByVal BaseShape As BaseShape) As PointShape


    End Class
End Namespace
