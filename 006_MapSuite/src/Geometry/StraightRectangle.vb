' An axis-aligned rectangle kept as two corner points, upper-left and lower-right, in a frame
' where Y grows upward. UpperLeftPoint.Y is expected to be at least LowerRightPoint.Y, and
' UpperLeftPoint.X at most LowerRightPoint.X. Simple measures and edits (width, height, perimeter,
' center, scaling, moving) work directly on the two corners, and switch to the DecimalDegrees
' helpers when the shape unit is decimal degrees. Every relation with another shape builds a fresh
' four-vertex Polygon through ToPolygon and hands the work to it. That covers distance, closest
' point, area, centroid, intersection, containment and crossings. ToPolygonF turns the same
' polygon into canvas coordinates for drawing.
Namespace Geometry
''' <summary>
''' Public methods that take a general shape test its runtime type in a fixed order. A type that
''' matches none of the branches falls out of the If chain and gets the default return value:
''' Nothing, 0 or False.
''' </summary>
Public Class StraightRectangle
    Inherits BaseAreaShape


    ''' <summary>
    ''' Leaves both corners at the fresh PointShape objects created by the field initializers.
    ''' </summary>
    Public Sub New()
    End Sub
	
	''' <summary>
	''' Copies both corners of the RectangleR into new PointShape objects, so later changes to this
	''' rectangle do not reach the source.
	''' </summary>
	Public Sub New(ByVal RectangleR As RectangleR)
		mUpperLeftPoint = New PointShape(RectangleR.UpperLeftPoint)
        mLowerRightPoint = New PointShape(RectangleR.LowerRightPoint)
    End Sub
    ''' <summary>
    ''' Stores the given points themselves, not copies. Translate changes corner coordinates in
    ''' place, so a point passed here moves with the rectangle, and a caller editing that point
    ''' moves the rectangle.
    ''' </summary>
    Public Sub New(ByVal UpperLeftPoint As PointShape, ByVal LowerRightPoint As PointShape)
        mUpperLeftPoint = UpperLeftPoint
        mLowerRightPoint = LowerRightPoint
    End Sub

    ''' <summary>
    ''' Relies on the field initializers having already created both corner objects before this body
    ''' runs; it only fills in their coordinates.
    ''' </summary>
    Public Sub New(ByVal UpperLeftX As Double, ByVal UpperLeftY As Double, ByVal LowerRightX As Double, ByVal LowerRightY As Double)
        mUpperLeftPoint.X = UpperLeftX
        mUpperLeftPoint.Y = UpperLeftY
        mLowerRightPoint.X = LowerRightX
        mLowerRightPoint.Y = LowerRightY
    End Sub

    ''' <summary>
    ''' Shadows the base loader and casts its result, so a file describing any other shape type
    ''' makes CType throw InvalidCastException.
    ''' </summary>
    Public Shadows Function FromXMLFile(ByVal PathAndFileName As String) As StraightRectangle
        Return CType(MyBase.FromXMLFile(PathAndFileName), StraightRectangle)
    End Function

    ''' <summary>
    ''' Same cast rule as FromXMLFile, for XML held in a string.
    ''' </summary>
    Public Shadows Function FromXMLString(ByVal s As String) As StraightRectangle
        Return CType(MyBase.FromXMLString(s), StraightRectangle)
    End Function

    ''' <summary>
    ''' Created by its initializer so every constructor has an object to write into. Scale and
    ''' CenterAt replace it with a new point, while the first Translate overload changes its
    ''' coordinates in place.
    ''' </summary>
    Private mUpperLeftPoint As New PointShape
    ''' <summary>
    ''' The getter hands out the stored object itself, so editing the returned point's X or Y edits
    ''' the rectangle.
    ''' </summary>
    Public Property UpperLeftPoint() As PointShape
        Get
            Return mUpperLeftPoint
        End Get
        Set(ByVal Value As PointShape)
            mUpperLeftPoint = Value
        End Set
    End Property

    Private mLowerRightPoint As New PointShape
    Public Property LowerRightPoint() As PointShape

        Get
            Return mLowerRightPoint
        End Get
        Set(ByVal Value As PointShape)
            mLowerRightPoint = Value
        End Set
    End Property

    ''' <summary>
    ''' Built fresh on each read from the right X and the top Y; changing the returned point has no
    ''' effect on the rectangle.
    ''' </summary>
    Public ReadOnly Property UpperRightPoint() As PointShape
        Get
            Dim RectanglePt As New PointShape
            With RectanglePt
                .X = mLowerRightPoint.X
                .Y = mUpperLeftPoint.Y
            End With
            Return RectanglePt
        End Get
    End Property

    ''' <summary>
    ''' Built fresh on each read from the left X and the bottom Y, like UpperRightPoint.
    ''' </summary>
    Public ReadOnly Property LowerLeftPoint() As PointShape
        Get
            Dim SquarePt As New PointShape
            With SquarePt
                .X = mUpperLeftPoint.X
                .Y = mLowerRightPoint.Y
            End With
            Return SquarePt
        End Get
    End Property

    ''' <summary>
    ''' For projected units the corner X difference is converted from ShapeUnit to DisplayUnit. For
    ''' decimal degrees it measures along the horizontal middle line, because both Y arguments
    ''' reduce to the center Y. With corners (10, 50) and (20, 40), the distance runs from (10, 45)
    ''' to (20, 45).
    ''' </summary>
    Public ReadOnly Property Width(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits) As Double
        Get
            If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                Return Conversion.ConvertMeasureUnits(mLowerRightPoint.X - mUpperLeftPoint.X, ShapeUnit, DisplayUnit)
            Else
                Return DecimalDegrees.GetDistanceFromDecimalDegrees(Envelope.UpperLeftPoint.X, Envelope.UpperLeftPoint.Y - Envelope.Height / 2, Envelope.LowerRightPoint.X, Envelope.LowerRightPoint.Y + Envelope.Height / 2, DisplayUnit)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Mirrors Width. Projected units convert the Y difference, while decimal degrees measure down
    ''' the vertical middle line. Corners (10, 50) and (20, 40) give the distance from (15, 50) to
    ''' (15, 40).
    ''' </summary>
    Public ReadOnly Property Height(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits) As Double
        Get
            If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                Return Conversion.ConvertMeasureUnits(mUpperLeftPoint.Y - mLowerRightPoint.Y, ShapeUnit, DisplayUnit)
            Else
                Return DecimalDegrees.GetDistanceFromDecimalDegrees(Envelope.UpperLeftPoint.X + Envelope.Width / 2, Envelope.UpperLeftPoint.Y, Envelope.LowerRightPoint.X - Envelope.Width / 2, Envelope.LowerRightPoint.Y, DisplayUnit)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Raw difference in the shape's own units; it turns negative if the corners are stored
    ''' swapped.
    ''' </summary>
    Public ReadOnly Property Width() As Double
        Get
            Return mLowerRightPoint.X - mUpperLeftPoint.X
        End Get
    End Property

    ''' <summary>
    ''' Top Y minus bottom Y, since Y grows upward here.
    ''' </summary>
    Public ReadOnly Property Height() As Double
        Get
            Return mUpperLeftPoint.Y - mLowerRightPoint.Y
        End Get
    End Property

    ''' <summary>
    ''' Every branch converts this rectangle to a Polygon and calls the matching closest-point
    ''' routine on it. A rectangle argument is itself turned into a Polygon first.
    ''' </summary>
    Public Overrides Function GetClosestPointTo(ByVal ShapesUnit As MapLengthUnits, ByVal BaseShape As BaseShape) As PointShape
        If TypeOf BaseShape Is Polygon Then
            Return ToPolygon.GetClosestPointToPolygon(ShapesUnit, CType(BaseShape, Polygon))
        ElseIf TypeOf BaseShape Is Ellipse Then
            Return ToPolygon.GetClosestPointToEllipse(ShapesUnit, CType(BaseShape, Ellipse))
        ElseIf TypeOf BaseShape Is StraightRectangle Then
            Return ToPolygon.GetClosestPointToPolygon(ShapesUnit, (CType(BaseShape, StraightRectangle)).ToPolygon)
        ElseIf TypeOf BaseShape Is LineShape Then
            Return ToPolygon.GetClosestPointToLineShape(ShapesUnit, CType(BaseShape, LineShape))
        ElseIf TypeOf BaseShape Is MultiLine Then
            Return ToPolygon.GetClosestPointToMultiLine(ShapesUnit, CType(BaseShape, MultiLine))
        ElseIf TypeOf BaseShape Is PointShape Then
            Return ToPolygon.GetClosestPointToPointShape(ShapesUnit, CType(BaseShape, PointShape))
        ElseIf TypeOf BaseShape Is MultiPoint Then
            Return ToPolygon.GetClosestPointToMultiPoint(ShapesUnit, CType(BaseShape, MultiPoint))
        End If
    End Function

    ''' <summary>
    ''' Dispatches on the runtime type of BaseShape to the private helpers below. Apart from the
    ''' multi-line helper, each one simply asks ToPolygon for the distance.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property DistanceTo(ByVal BaseShape As BaseShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            If TypeOf BaseShape Is Polygon Then
                Return DistanceToPolygon(CType(BaseShape, Polygon), ShapesUnit, DisplayUnit, DistanceType)
            ElseIf TypeOf BaseShape Is Ellipse Then
                Return DistanceToEllipse(CType(BaseShape, Ellipse), ShapesUnit, DisplayUnit, DistanceType)
            ElseIf TypeOf BaseShape Is StraightRectangle Then
                Return DistanceToStraightRectangle(CType(BaseShape, StraightRectangle), ShapesUnit, DisplayUnit, DistanceType)
            ElseIf TypeOf BaseShape Is LineShape Then
                Return DistanceToLineShape(CType(BaseShape, LineShape), ShapesUnit, DisplayUnit, DistanceType)
            ElseIf TypeOf BaseShape Is MultiLine Then
                Return DistanceToMultiLine(CType(BaseShape, MultiLine), ShapesUnit, DisplayUnit, DistanceType)
            ElseIf TypeOf BaseShape Is PointShape Then
                Return DistanceToPointShape(CType(BaseShape, PointShape), ShapesUnit, DisplayUnit, DistanceType)
            ElseIf TypeOf BaseShape Is MultiPoint Then
                Return DistanceToMultiPoint(CType(BaseShape, MultiPoint), ShapesUnit, DisplayUnit, DistanceType)
            End If
        End Get
    End Property

    Private ReadOnly Property DistanceToPointShape(ByVal PointShape As PointShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            Return ToPolygon.DistanceTo(PointShape, ShapesUnit, DisplayUnit, DistanceType)
        End Get
    End Property

    Private ReadOnly Property DistanceToMultiPoint(ByVal MultiPoint As MultiPoint, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            Return ToPolygon.DistanceTo(MultiPoint, ShapesUnit, DisplayUnit, DistanceType)
        End Get
    End Property

    Private ReadOnly Property DistanceToPolygon(ByVal Polygon As Polygon, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            Return ToPolygon.DistanceTo(Polygon, ShapesUnit, DisplayUnit, DistanceType)
        End Get
    End Property

    Private ReadOnly Property DistanceToLineShape(ByVal LineShape As LineShape, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            Return ToPolygon.DistanceTo(LineShape, ShapesUnit, DisplayUnit, DistanceType)
        End Get
    End Property

    Private ReadOnly Property DistanceToEllipse(ByVal Ellipse As Ellipse, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            Return ToPolygon.DistanceTo(Ellipse, ShapesUnit, DisplayUnit, DistanceType)
        End Get
    End Property

    Private ReadOnly Property DistanceToStraightRectangle(ByVal StraightRectangle As StraightRectangle, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            Return ToPolygon.DistanceTo(StraightRectangle, ShapesUnit, DisplayUnit, DistanceType)
        End Get
    End Property

    ''' <summary>
    ''' Asks each line for its distance to this rectangle, keeping the smallest for Shortest or the
    ''' largest for Longest. An empty MultiLine, or any other DistanceType, leaves BeginDistance at
    ''' 0. The first line is measured twice, once to seed the running value and again inside the
    ''' loop, which leaves the result the same.
    ''' </summary>
    Private ReadOnly Property DistanceToMultiLine(ByVal MultiLine As MultiLine, ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
        Get
            Dim BeginDistance As Double
            Dim Distance As Double
            Dim LineShape As LineShape

            If MultiLine.Lines.Count > 0 Then
                Select Case DistanceType
                    Case DistanceTypes.Shortest
                        BeginDistance = MultiLine.Lines(0).DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                        For Each LineShape In MultiLine.Lines
                            Distance = LineShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                            If Distance < BeginDistance Then BeginDistance = Distance
                        Next LineShape
                    Case DistanceTypes.Longest
                        BeginDistance = MultiLine.Lines(0).DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                        For Each LineShape In MultiLine.Lines
                            Distance = LineShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                            If Distance > BeginDistance Then BeginDistance = Distance
                        Next LineShape
                End Select
            End If
            Return BeginDistance
        End Get
    End Property

    ''' <summary>
    ''' Polygon area of the four corners, with unit handling left to Polygon.Area.
    ''' </summary>
    Public Overrides ReadOnly Property Area(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayAreaUnit As MapAreaUnits) As Double
        Get
            Return ToPolygon.Area(ShapeUnit, DisplayAreaUnit)
        End Get
    End Property

    ''' <summary>
    ''' Projected units take twice the sum of width and height and then convert it, so corners (0,
    ''' 10) and (4, 0) give (4 + 10) × 2 = 28 before conversion. Decimal degrees measure the top
    ''' edge along the upper Y and the right edge along the right X, add them and double the sum.
    ''' </summary>
    Public Overrides ReadOnly Property Perimeter(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits) As Double
        Get
            Dim ReturnValue As Double
            If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                ReturnValue = (mLowerRightPoint.X - mUpperLeftPoint.X + _
                 (mUpperLeftPoint.Y - mLowerRightPoint.Y)) * 2

                ReturnValue = Conversion.ConvertMeasureUnits(ReturnValue, ShapeUnit, DisplayUnit)
            Else
                ReturnValue = DecimalDegrees.GetDistanceFromDecimalDegrees(mUpperLeftPoint.X, mUpperLeftPoint.Y, _
                    mLowerRightPoint.X, mUpperLeftPoint.Y, DisplayUnit)
                ReturnValue += DecimalDegrees.GetDistanceFromDecimalDegrees(mLowerRightPoint.X, mUpperLeftPoint.Y, mLowerRightPoint.X, mLowerRightPoint.Y, _
                 DisplayUnit)
                ReturnValue *= 2

            End If
            Return ReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Returns a new rectangle that shares this one's corner objects rather than copies.
    ''' Coordinates changed in place by the first Translate overload therefore show up in an
    ''' envelope obtained earlier.
    ''' </summary>
    Public Overrides ReadOnly Property Envelope() As StraightRectangle
        Get
            Return New StraightRectangle(mUpperLeftPoint, mLowerRightPoint)
        End Get
    End Property

    ''' <summary>
    ''' Takes the polygon's centroid, unlike Center, which is computed directly from the corners.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Centroid(ByVal ShapeUnit As MapLengthUnits) As PointShape
        Get
            Return ToPolygon.Centroid(ShapeUnit)
        End Get
    End Property

    ''' <summary>
    ''' Midpoint of the corners, with no unit conversion; (0, 10) and (4, 0) give (2, 5).
    ''' </summary>
    Public ReadOnly Property Center() As PointShape
        Get
            Dim ReturnValue As New PointShape
            ReturnValue.X = Me.UpperLeftPoint.X + (Me.LowerRightPoint.X - Me.UpperLeftPoint.X) / 2
            ReturnValue.Y = Me.LowerRightPoint.Y + _
             (Me.UpperLeftPoint.Y - Me.LowerRightPoint.Y) / 2

            Return ReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Builds one part from four fresh copies of the corners, so the polygon never shares points
    ''' with the rectangle. It is rebuilt on every call, and each delegating member pays that cost.
    ''' </summary>
    Public Function ToPolygon() As Polygon

        Dim CurrentPolygon As New Polygon()
        Dim PointA As PointShape
        Dim PointB As PointShape
        Dim PointC As PointShape
        Dim CurrentPointShape As PointShape
        Dim CurrentPolygonPart As New MultiPoint()

        'Convert Straight Rectangle To Polygon

        CurrentPointShape = New PointShape(Me.UpperRightPoint.X, _
                                           Me.UpperRightPoint.Y)
        ' Vertex order is upper-left, lower-left, lower-right, upper-right, which runs
        ' counterclockwise with Y up. The first vertex is not repeated at the end.
        PointA = New PointShape(Me.mUpperLeftPoint.X, _
                                           Me.mUpperLeftPoint.Y)
        PointB = New PointShape(Me.LowerLeftPoint.X, _
                                                       Me.LowerLeftPoint.Y)
        PointC = New PointShape(Me.mLowerRightPoint.X, _
                                                       Me.mLowerRightPoint.Y)

        CurrentPolygonPart.Points.Add(PointA)
        CurrentPolygonPart.Points.Add(PointB)
        CurrentPolygonPart.Points.Add(PointC)
        CurrentPolygonPart.Points.Add(CurrentPointShape)

        CurrentPolygon.Parts.Add(CurrentPolygonPart)
        Return CurrentPolygon
    End Function

    ''' <summary>
    ''' Copies the two corners into PointR values for a RectangleR, the reverse of the RectangleR
    ''' constructor.
    ''' </summary>
    Public Function ToRectangleR() As RectangleR
        Dim RectanglePtT As New PointR(Me.UpperLeftPoint.X, Me.UpperLeftPoint.Y)
        Dim RectanglePtB As New PointR(Me.LowerRightPoint.X, Me.LowerRightPoint.Y)
        Dim RectangleRReturn As New RectangleR(RectanglePtT, RectanglePtB)
        Return RectangleRReturn
    End Function

    ''' <summary>
    ''' Moves the rectangle from a frame anchored at FromPointShape to one anchored at ToPointShape.
    ''' Each corner's offset from FromPointShape is taken in FromUnit, turned into ToUnit and added
    ''' to ToPointShape, and a new rectangle is returned without changing this one. With equal
    ''' units, FromPointShape (100, 200), upper-left (110, 250) and ToPointShape (0, 0), the new
    ''' upper-left is (10, 50).
    ''' </summary>
    Public Function Register(ByVal FromPointShape As PointShape, ByVal ToPointShape As PointShape, ByVal FromUnit As MapLengthUnits, ByVal ToUnit As MapLengthUnits) As StraightRectangle
		Dim ReturnValue As New StraightRectangle
        Dim RectanglePtT As PointShape
        Dim RectanglePtB As PointShape

        Dim ToPointShapeX As Double = ToPointShape.X
        Dim ToPointShapeY As Double = ToPointShape.Y
        Dim LongitudeDifference As Double
        Dim LatitudeDifference As Double
        Dim Distance As Double

        ' For a decimal-degree target, the DecimalDegrees helpers turn the offsets into longitude
        ' and latitude differences. They receive ToPointShape's Y and X respectively as their
        ' third argument.
        If ToUnit = MapLengthUnits.DecimalDegrees Then

            'Determines where the rect's top left should be registered
            Distance = Me.UpperLeftPoint.X - FromPointShape.X
            LongitudeDifference = DecimalDegrees.GetLongitudeDifferenceFromDistance(Distance, FromUnit, ToPointShape.Y)
            Distance = Me.UpperLeftPoint.Y - FromPointShape.Y
            LatitudeDifference = DecimalDegrees.GetLatitudeDifferenceFromDistance(Distance, FromUnit, ToPointShape.X)

            ' A NaN result, or a longitude difference of exactly plus or minus 360, is replaced by
            ' 0, so that corner lands on ToPointShape along that axis.
            If Double.IsNaN(LongitudeDifference) OrElse Math.Abs(LongitudeDifference) = 360 Then
                LongitudeDifference = 0
            End If
            If Double.IsNaN(LatitudeDifference) Then
                LatitudeDifference = 0
            End If

            RectanglePtT = New PointShape(ToPointShapeX + LongitudeDifference, ToPointShapeY + LatitudeDifference)
            ReturnValue.UpperLeftPoint = RectanglePtT

            'Determines where the rect's bottom right should be registered

            Distance = Me.LowerRightPoint.X - FromPointShape.X
            LongitudeDifference = DecimalDegrees.GetLongitudeDifferenceFromDistance(Distance, FromUnit, ToPointShape.Y)
            Distance = Me.LowerRightPoint.Y - FromPointShape.Y
            LatitudeDifference = DecimalDegrees.GetLatitudeDifferenceFromDistance(Distance, FromUnit, ToPointShape.X)

            If Double.IsNaN(LongitudeDifference) OrElse Math.Abs(LongitudeDifference) = 360 Then
                LongitudeDifference = 0
            End If
            If Double.IsNaN(LatitudeDifference) Then
                LatitudeDifference = 0
            End If

            RectanglePtB = New PointShape(ToPointShapeX + LongitudeDifference, ToPointShapeY + LatitudeDifference)
            ReturnValue.LowerRightPoint = RectanglePtB

        Else

            ' Otherwise each offset is only converted between units. The variable named Distance
            ' carries the X offset and LatitudeDifference the Y offset.
            Distance = Conversion.ConvertMeasureUnits((Me.UpperLeftPoint.X - FromPointShape.X), FromUnit, ToUnit)
            LatitudeDifference = Conversion.ConvertMeasureUnits((Me.UpperLeftPoint.Y - FromPointShape.Y), FromUnit, ToUnit)
            RectanglePtT = New PointShape((ToPointShapeX + Distance), (ToPointShapeY + LatitudeDifference))
            ReturnValue.UpperLeftPoint = RectanglePtT

            Distance = Conversion.ConvertMeasureUnits((Me.LowerRightPoint.X - FromPointShape.X), FromUnit, ToUnit)
            LatitudeDifference = Conversion.ConvertMeasureUnits((Me.LowerRightPoint.Y - FromPointShape.Y), FromUnit, ToUnit)
            RectanglePtB = New PointShape((ToPointShapeX + Distance), (ToPointShapeY + LatitudeDifference))
            ReturnValue.LowerRightPoint = RectanglePtB
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Percentage 20 gives a factor of 1.2 about the center.
    ''' </summary>
    Public Overrides Sub ScaleUp(ByVal Percentage As Single)
        Dim Multiplicator As Single = 1 + Percentage / 100
        Scale(Multiplicator)
    End Sub

    Public Overrides Sub ScaleDown(ByVal Percentage As Single)
        ' Percentage 20 gives 0.8. Exactly 100 collapses the rectangle to its center point, and a
        ' percentage above 100 gives a negative factor that swaps the corners to the opposite
        ' sides of the center.
        Dim Multiplicator As Single = 1 - Percentage / 100
        Scale(Multiplicator)
    End Sub

    ''' <summary>
    ''' Averaging the four corners gives the center, then each stored corner is pushed away from or
    ''' pulled toward it by the factor. For corners (0, 10) and (4, 0) with factor 1.5, the center
    ''' is (2, 5), the new upper-left is (-1, 12.5) and the new lower-right is (5, -2.5).
    ''' </summary>
    Private Sub Scale(ByVal Multiplicator As Single)
        Dim CentroidX As Double
        Dim CentroidY As Double

        Dim TotalX As Double = mUpperLeftPoint.X + Me.UpperRightPoint.X + _
                               mLowerRightPoint.X + Me.LowerLeftPoint.X
        Dim TotalY As Double = mUpperLeftPoint.Y + Me.UpperRightPoint.Y + _
                               mLowerRightPoint.Y + Me.LowerLeftPoint.Y
        CentroidX = TotalX / 4
        CentroidY = TotalY / 4

        Dim X As Double = (mUpperLeftPoint.X - CentroidX) * _
                Multiplicator + CentroidX
        ' UpperRightPoint.Y equals the upper-left Y. It is read here before mUpperLeftPoint is
        ' replaced, and the centroid sums above are likewise taken while both corners are still
        ' unscaled.
        Dim Y As Double = (Me.UpperRightPoint.Y - CentroidY) * _
                Multiplicator + CentroidY
        ' Replaces the corner with a new object, so points handed to the constructor or shared
        ' with an envelope stop following this rectangle.
        mUpperLeftPoint = New PointShape(X, Y)

        X = (mLowerRightPoint.X - CentroidX) * _
            Multiplicator + CentroidX
        Y = (mLowerRightPoint.Y - CentroidY) * _
            Multiplicator + CentroidY
        mLowerRightPoint = New PointShape(X, Y)
    End Sub

    ''' <summary>
    ''' Keeps the current width and height and places the corners half of each away from
    ''' CenterPoint. A 4 by 10 rectangle centered at (0, 0) gets corners (-2, 5) and (2, -5). New
    ''' corner objects replace the old ones.
    ''' </summary>
    Public Sub CenterAt(ByVal CenterPoint As PointShape)
        Dim HalfWidth As Double = Me.Width / 2
        Dim HalfHeight As Double = Me.Height / 2
        mUpperLeftPoint = New PointShape(CenterPoint.X - HalfWidth, _
                                         CenterPoint.Y + HalfHeight)
        mLowerRightPoint = New PointShape(CenterPoint.X + HalfWidth, _
                                          CenterPoint.Y - HalfHeight)
    End Sub

    ''' <summary>
    ''' Changes both corner objects in place, so anything holding the same point objects moves too.
    ''' </summary>
    Public Overloads Overrides Sub Translate(ByVal XOffsetDistance As Double, ByVal YOffsetDistance As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits)
        ' For a projected shape, offsets are converted from DistanceUnit into the shape's own unit
        ' and added to both corners.
        If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
            mUpperLeftPoint.X = mUpperLeftPoint.X + Conversion.ConvertMeasureUnits(XOffsetDistance, DistanceUnit, ShapeUnit)
            mUpperLeftPoint.Y = mUpperLeftPoint.Y + Conversion.ConvertMeasureUnits(YOffsetDistance, DistanceUnit, ShapeUnit)
            mLowerRightPoint.X = mLowerRightPoint.X + Conversion.ConvertMeasureUnits(XOffsetDistance, DistanceUnit, ShapeUnit)
            mLowerRightPoint.Y = mLowerRightPoint.Y + Conversion.ConvertMeasureUnits(YOffsetDistance, DistanceUnit, ShapeUnit)
        Else
            If DistanceUnit <> MapLengthUnits.DecimalDegrees Then
                ' For a decimal-degree shape with a linear offset, the degree differences are
                ' computed once with the upper-left corner as reference. They are added to both
                ' corners, so the rectangle's size in degrees stays the same.
                Dim LongitudeDifference As Double = DecimalDegrees.GetLongitudeDifferenceFromDistance(XOffsetDistance, DistanceUnit, mUpperLeftPoint.Y)
                Dim LatitudeDifference As Double = DecimalDegrees.GetLatitudeDifferenceFromDistance(YOffsetDistance, DistanceUnit, mUpperLeftPoint.X)
                mUpperLeftPoint.X = mUpperLeftPoint.X + LongitudeDifference
                mUpperLeftPoint.Y = mUpperLeftPoint.Y + LatitudeDifference
                mLowerRightPoint.X = mLowerRightPoint.X + LongitudeDifference
                mLowerRightPoint.Y = mLowerRightPoint.Y + LatitudeDifference

            Else
                ' When both are in degrees, the offsets are added as they are.
                mUpperLeftPoint.X = mUpperLeftPoint.X + XOffsetDistance
                mUpperLeftPoint.Y = mUpperLeftPoint.Y + YOffsetDistance
                mLowerRightPoint.X = mLowerRightPoint.X + XOffsetDistance
                mLowerRightPoint.Y = mLowerRightPoint.Y + YOffsetDistance
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each corner is moved by its own PointShape.Translate call with the same distance and bearing
    ''' arguments.
    ''' </summary>
    Public Overloads Overrides Sub Translate(ByVal Distance As Double, ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits, ByVal Degree As Double)
        mUpperLeftPoint.Translate(Distance, ShapeUnit, DistanceUnit, Degree)
        mLowerRightPoint.Translate(Distance, ShapeUnit, DistanceUnit, Degree)
    End Sub

    ''' <summary>
    ''' Dispatches by area type to the polygon form of this rectangle; other area types return
    ''' False.
    ''' </summary>
    Public Overloads Overrides Function Intersects(ByVal AreaShape As BaseAreaShape) As Boolean
        If TypeOf AreaShape Is Polygon Then
            Return IntersectsPolygon(CType(AreaShape, Polygon))
        ElseIf TypeOf AreaShape Is Ellipse Then
            Return IntersectsEllipse(CType(AreaShape, Ellipse))
        ElseIf TypeOf AreaShape Is StraightRectangle Then
            Return IntersectsStraightRectangle(CType(AreaShape, StraightRectangle))
        End If
    End Function

    Public Overloads Overrides Function Intersects(ByVal MultiPoint As MultiPoint) As Boolean
        Return ToPolygon.Intersects(MultiPoint)
    End Function

    ''' <summary>
    ''' Dispatches by line type; other BaseLineShape types return False.
    ''' </summary>
    Public Overloads Overrides Function Intersects(ByVal BaseLineShape As BaseLineShape) As Boolean
        If TypeOf BaseLineShape Is LineShape Then
            Return IntersectsLineShape(CType(BaseLineShape, LineShape))
        ElseIf TypeOf BaseLineShape Is MultiLine Then
            Return IntersectsMultiShape(CType(BaseLineShape, MultiLine))
        End If
    End Function

    Private Function IntersectsLineShape(ByVal LineShape As LineShape) As Boolean
        Return ToPolygon.Intersects(LineShape)
    End Function

    Private Function IntersectsMultiShape(ByVal MultiLine As MultiLine) As Boolean
        Return ToPolygon.Intersects(MultiLine)
    End Function

    Private Function IntersectsPolygon(ByVal Polygon As Polygon) As Boolean
        Return ToPolygon.Intersects(Polygon)
    End Function

    Private Function IntersectsEllipse(ByVal Ellipse As Ellipse) As Boolean
        Return ToPolygon.Intersects(Ellipse)
    End Function

    Private Function IntersectsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As Boolean
        Return ToPolygon.Intersects(StraightRectangle)
    End Function

    Public Overrides Function Contains(ByVal BaseShape As BaseShape) As Boolean
        If TypeOf BaseShape Is Polygon Then
            Return ContainsPolygon(CType(BaseShape, Polygon))
        ElseIf TypeOf BaseShape Is Ellipse Then
            Return ContainsEllipse(CType(BaseShape, Ellipse))
        ElseIf TypeOf BaseShape Is StraightRectangle Then
            Return ContainsStraightRectangle(CType(BaseShape, StraightRectangle))
        ElseIf TypeOf BaseShape Is LineShape Then
            Return ContainsLineShape(CType(BaseShape, LineShape))
        ElseIf TypeOf BaseShape Is MultiLine Then
            Return ContainsMultiLine(CType(BaseShape, MultiLine))
        ElseIf TypeOf BaseShape Is PointShape Then
            Return ContainsPointShape(CType(BaseShape, PointShape))
        ElseIf TypeOf BaseShape Is MultiPoint Then
            Return ContainsMultiPoint(CType(BaseShape, MultiPoint))
        End If
    End Function

    Private Function ContainsPolygon(ByVal Polygon As Polygon) As Boolean
        Return ToPolygon.Contains(Polygon)
    End Function

    Private Function ContainsEllipse(ByVal Ellipse As Ellipse) As Boolean
        Return ToPolygon.Contains(Ellipse)
    End Function

    Private Function ContainsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As Boolean
        Return ToPolygon.Contains(StraightRectangle)
    End Function

    Private Function ContainsLineShape(ByVal LineShape As LineShape) As Boolean
        Return ToPolygon.Contains(LineShape)
    End Function

    ''' <summary>
    ''' True only if the polygon contains every line, and an empty MultiLine yields True. ToPolygon
    ''' is rebuilt on each pass, and the loop stops at the first line that is not contained.
    ''' </summary>
    Private Function ContainsMultiLine(ByVal MultiLine As MultiLine) As Boolean
        Dim ReturnValue As Boolean = True
        Dim LineShape As LineShape
        For Each LineShape In MultiLine.Lines
            If ToPolygon.Contains(LineShape) = False Then
                ReturnValue = False
                Exit For
            End If
        Next LineShape
        Return ReturnValue
    End Function

    Private Function ContainsPointShape(ByVal PointShape As PointShape) As Boolean
        Return ToPolygon.Contains(PointShape)
    End Function

    ''' <summary>
    ''' Same rule as ContainsMultiLine, applied to each point, so an empty MultiPoint yields True.
    ''' </summary>
    Private Function ContainsMultiPoint(ByVal MultiPoint As MultiPoint) As Boolean
        Dim ReturnValue As Boolean = True
        Dim PointShape As PointShape
        For Each PointShape In MultiPoint.Points
            If ToPolygon.Contains(PointShape) = False Then
                ReturnValue = False
                Exit For
            End If
        Next PointShape
        Return ReturnValue
    End Function

    ''' <summary>
    ''' A pure coordinate test that builds no polygons. The Rect1 variables hold the argument's
    ''' corners and the Rect2 variables this rectangle's; names ending UpperRight hold upper-left
    ''' values and names ending LowerLeft hold lower-right values. Every comparison is inclusive, so
    ''' rectangles that only touch along an edge or corner count as overlapping. The ranges assume
    ''' each rectangle has left X at most right X and top Y at least bottom Y.
    ''' </summary>
    Friend Function DoesOverLap(ByVal StraightRectangle As StraightRectangle) As Boolean
        Dim Rect1UpperRightX As Double = StraightRectangle.UpperLeftPoint.X
        Dim Rect1UpperRightY As Double = StraightRectangle.UpperLeftPoint.Y
        Dim Rect1LowerLeftX As Double = StraightRectangle.LowerRightPoint.X
        Dim Rect1LowerLeftY As Double = StraightRectangle.LowerRightPoint.Y
        Dim Rect2UpperRightX As Double = mUpperLeftPoint.X
        Dim Rect2UpperRightY As Double = mUpperLeftPoint.Y
        Dim Rect2LowerLeftX As Double = mLowerRightPoint.X
        Dim Rect2LowerLeftY As Double = mLowerRightPoint.Y

        ' The first four tests ask whether one of this rectangle's four corners falls inside the
        ' argument's X and Y ranges.
        If Rect2LowerLeftX >= Rect1UpperRightX And Rect2LowerLeftX <= Rect1LowerLeftX And Rect2LowerLeftY <= Rect1UpperRightY And Rect2LowerLeftY >= Rect1LowerLeftY Then Return True
        If Rect2UpperRightX >= Rect1UpperRightX And Rect2UpperRightX <= Rect1LowerLeftX And Rect2LowerLeftY <= Rect1UpperRightY And Rect2LowerLeftY >= Rect1LowerLeftY Then Return True
        If Rect2UpperRightX >= Rect1UpperRightX And Rect2UpperRightX <= Rect1LowerLeftX And Rect2UpperRightY <= Rect1UpperRightY And Rect2UpperRightY >= Rect1LowerLeftY Then Return True
        If Rect2LowerLeftX >= Rect1UpperRightX And Rect2LowerLeftX <= Rect1LowerLeftX And Rect2UpperRightY <= Rect1UpperRightY And Rect2UpperRightY >= Rect1LowerLeftY Then Return True
        ' The remaining tests cover overlaps where no corner of this rectangle lies inside the
        ' argument. Each pairs one coordinate of this rectangle inside the argument's range with
        ' one coordinate of the argument inside this rectangle's range. The last checks whether
        ' the argument's lower-left corner lies inside this rectangle.
        If Rect2UpperRightX >= Rect1UpperRightX And Rect2UpperRightX <= Rect1LowerLeftX And Rect1LowerLeftY <= Rect2UpperRightY And Rect1LowerLeftY >= Rect2LowerLeftY Then Return True
        If Rect2LowerLeftX >= Rect1UpperRightX And Rect2LowerLeftX <= Rect1LowerLeftX And Rect1UpperRightY <= Rect2UpperRightY And Rect1UpperRightY >= Rect2LowerLeftY Then Return True
        If Rect2LowerLeftY <= Rect1UpperRightY And Rect2LowerLeftY >= Rect1LowerLeftY And Rect1UpperRightX >= Rect2UpperRightX And Rect1UpperRightX <= Rect2LowerLeftX Then Return True
        If Rect2UpperRightY <= Rect1UpperRightY And Rect2UpperRightY >= Rect1LowerLeftY And Rect1LowerLeftX >= Rect2UpperRightX And Rect1LowerLeftX <= Rect2LowerLeftX Then Return True
        If Rect1UpperRightX >= Rect2UpperRightX And Rect1UpperRightX <= Rect2LowerLeftX And Rect1LowerLeftY <= Rect2UpperRightY And Rect1LowerLeftY >= Rect2LowerLeftY Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Area shapes go to the polygon form, and a rectangle argument is converted to a Polygon as
    ''' well. Other types return Nothing.
    ''' </summary>
    Public Overrides Function GetCrossings(ByVal BaseAreaShape As BaseAreaShape) As MultiPoint
        If TypeOf BaseAreaShape Is Polygon Then
            Return GetCrossingsPolygon(CType(BaseAreaShape, Polygon))
        ElseIf TypeOf BaseAreaShape Is Ellipse Then
            Return GetCrossingsEllipse(CType(BaseAreaShape, Ellipse))
        ElseIf TypeOf BaseAreaShape Is StraightRectangle Then
            Return GetCrossingsStraightRectangle(CType(BaseAreaShape, StraightRectangle))
        End If
    End Function

    Public Overrides Function GetCrossings(ByVal BaseLineShape As BaseLineShape) As MultiPoint
        If TypeOf BaseLineShape Is LineShape Then
            Return GetCrossingsLineShape(CType(BaseLineShape, LineShape))
        ElseIf TypeOf BaseLineShape Is MultiLine Then
            Return GetCrossingsMultiLine(CType(BaseLineShape, MultiLine))
        End If
    End Function

    ''' <summary>
    ''' The work is given to the line itself, and the cast fixes the call to the overload that takes
    ''' a BaseAreaShape.
    ''' </summary>
    Private Function GetCrossingsLineShape(ByVal LineShape As LineShape) As MultiPoint
        Return LineShape.GetCrossings(CType(Me, BaseAreaShape))
    End Function

    Private Function GetCrossingsMultiLine(ByVal MultiLine As MultiLine) As MultiPoint
        Return MultiLine.GetCrossings(CType(Me, BaseAreaShape))
    End Function

    Private Function GetCrossingsPolygon(ByVal Polygon As Polygon) As MultiPoint
		Return ToPolygon.GetCrossings(Polygon)
    End Function

    Private Function GetCrossingsEllipse(ByVal Ellipse As Ellipse) As MultiPoint
        Return ToPolygon.GetCrossings(Ellipse)
    End Function

    Private Function GetCrossingsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As MultiPoint
        Return GetCrossingsPolygon(StraightRectangle.ToPolygon)
    End Function

    ''' <summary>
    ''' Projects the polygon form into canvas coordinates for an image of MapWidth by MapHeight
    ''' showing CurrentExtent. Each point is mapped by MapGeometry.ToCanvasCoordinates. Both arrays
    ''' grow by one element per item through ReDim Preserve, so this rectangle yields one part of
    ''' four points with no closing point.
    ''' </summary>
    Public Function ToPolygonF(ByVal CurrentExtent As RectangleR, ByVal MapWidth As Integer, ByVal MapHeight As Integer) As PolygonF
        Dim ReturnValue As New PolygonF()
        Dim PolygonRect As Polygon
        Dim PolygonPart As MultiPoint
        Dim Point As PointShape
        Dim PartCount As Integer = 0
        Dim PointCount As Integer = 0
        Dim CurrentMultiPointF As MultiPointF
        PolygonRect = Me.ToPolygon

        For Each PolygonPart In PolygonRect.Parts
            ReDim Preserve ReturnValue.Parts(PartCount)
            CurrentMultiPointF = New MultiPointF()
            ' PointCount restarts for each part, so every part's Points array is indexed from 0.
            PointCount = 0

            For Each Point In PolygonPart.Points
                ReDim Preserve CurrentMultiPointF.Points(PointCount)
                CurrentMultiPointF.Points(PointCount) = MapGeometry.ToCanvasCoordinates(CurrentExtent, _
                    MapWidth, MapHeight, Point.X, Point.Y)
                PointCount += 1
            Next Point
            ReturnValue.Parts(PartCount) = CurrentMultiPointF
            PartCount += 1
        Next PolygonPart
        Return ReturnValue
    End Function
End Class
End Namespace
