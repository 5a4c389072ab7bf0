Option Explicit On 

Imports System.Drawing
Imports System.ComponentModel

Namespace Geometry
    ''' <summary>
    ''' Root of every shape. Each derived shape's constructor reaches New here, so creating any
    ''' shape runs the evaluation check below.
    ''' </summary>
    Public MustInherit Class BaseShape
        Inherits XMLBase

        Private mSelected As Boolean
        Protected Const QUATERVERTEX As Integer = 16

        Public Sub New()
            ' Construction throws once CheckExpiration reports False, unless
            ' CheckSpecialCallingAssembly reports True. The exception comes out of whichever shape
            ' constructor the caller used.
            If Misc.CheckSpecialCallingAssembly = False Then
                If Misc.CheckExpiration() = False Then
                    Throw New Exception("The evaluation period for this component has expired.")
                End If
            End If

        End Sub
        ''' <summary>
        ''' Get and set the selection status of this BaseShape
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Selected() As Boolean
            Get
                Return mSelected
            End Get
            Set(ByVal value As Boolean)
                mSelected = value
            End Set
        End Property
        ''' <summary>
        ''' Builds the connecting line from the point on this shape closest to BaseShape to the
        ''' point on BaseShape closest to this shape. Each end is found on its own by asking one
        ''' shape for its point nearest the other. Returns Nothing when either end cannot be found,
        ''' such as for a shape kind not listed below.
        ''' </summary>
        Public Function GetShortestLineTo(ByVal ShapesUnit As MapLengthUnits, ByVal BaseShape As BaseShape) As BaseLineShape
            Dim BeginPoint As PointShape
            Dim EndPoint As PointShape
            Dim ShortestLineString As BaseLineShape
            Dim Line As LineShape

            Dim ThisBaseShape As BaseShape = Me
            ' A plain point is its own closest point; every other listed kind delegates to its
            ' GetClosestPointTo.
            If TypeOf Me Is PointShape Then
                BeginPoint = DirectCast(Me, PointShape)
            ElseIf TypeOf Me Is MultiPoint Then
                BeginPoint = DirectCast(ThisBaseShape, MultiPoint).GetClosestPointTo(ShapesUnit, BaseShape)
            ElseIf TypeOf Me Is BaseAreaShape Then
                BeginPoint = DirectCast(Me, BaseAreaShape).GetClosestPointTo(ShapesUnit, BaseShape)
            ElseIf TypeOf Me Is BaseLineShape Then
                BeginPoint = DirectCast(Me, BaseLineShape).GetClosestPointTo(ShapesUnit, BaseShape)
            Else
                BeginPoint = Nothing
            End If

            If TypeOf BaseShape Is BaseAreaShape Then
                EndPoint = DirectCast(BaseShape, BaseAreaShape).GetClosestPointTo(ShapesUnit, Me)
            ElseIf TypeOf BaseShape Is BaseLineShape Then
                EndPoint = DirectCast(BaseShape, BaseLineShape).GetClosestPointTo(ShapesUnit, Me)
            ElseIf TypeOf BaseShape Is BasePointShape Then
                ' PointShape is tested before MultiPoint, so a single point is used as it stands.
                If TypeOf BaseShape Is PointShape Then
                    EndPoint = DirectCast(BaseShape, PointShape)
                ElseIf TypeOf BaseShape Is MultiPoint Then
                    EndPoint = DirectCast(BaseShape, MultiPoint).GetClosestPointTo(ShapesUnit, Me)
                Else
                    EndPoint = Nothing
                End If
            Else
                EndPoint = Nothing
            End If

            ' In decimal degrees the result is a great-circle MultiLine, which is Nothing when
            ' either end lies outside the world box. In other units it is a straight two-point
            ' LineShape in ShapesUnit.
            If (Not BeginPoint Is Nothing) And (Not EndPoint Is Nothing) Then
                If ShapesUnit = MapLengthUnits.DecimalDegrees Then
                    ShortestLineString = BeginPoint.GreatCircle(EndPoint)
                Else
                    Line = New LineShape()
                    Line.Points.Add(BeginPoint)
                    Line.Points.Add(EndPoint)
                    ShortestLineString = Line
                End If
                Return ShortestLineString
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Translate this BaseShape with horizontal and vertical offset distances. The shape object is in the ShapeMeasureUnits and the distance value is in the DistanceMeasureUnits
        ''' </summary>
        ''' <param name="XOffsetDistance">Distance value to move the shape horizontally</param>
        ''' <param name="YOffsetDistance">Distance value to move the shape vertically</param>
        ''' <param name="ShapeUnit">The MapK Units in which the shape instance is in</param>
        ''' <param name="DistanceUnit">The MapK Units in which the distance value is in</param>
        ''' <remarks></remarks>
        Public MustOverride Sub Translate(ByVal XOffsetDistance As Double, ByVal YOffsetDistance As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits)

        ''' <summary>
        ''' Translate this BaseShape with distance and degree values. The shape object is in the ShapeMeasureUnits and the distance value is in the DistanceMeasureUnits
        ''' This method gets the point at the dictance value from and in the degree direction from each vertex of the shape and translates the shape 
        ''' </summary>
        ''' <param name="Distance"></param>
        ''' <param name="ShapeUnit">The MapK Units in which the shape instance is in</param>
        ''' <param name="DistanceUnit">The MapK Units in which the distance value is in</param>
        ''' <param name="Degree"></param>
        ''' <remarks></remarks>
        Public MustOverride Sub Translate(ByVal Distance As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits, ByVal Degree As Double)

        ''' <summary>
        ''' Gets a rectangle bounding this BaseShape
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property Envelope() As StraightRectangle

        ''' <summary>
        '''  Gets distance from this shape to the BaseShape. The method of measurement can be shortest or longest distance
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public MustOverride ReadOnly Property DistanceTo(ByVal BaseShape As BaseShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double


    End Class

End Namespace
