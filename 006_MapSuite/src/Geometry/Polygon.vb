' Models an area shape made of rings of points: outer rings bound the shape, inner rings cut
' holes, and each ring carries a block number that groups an outer ring with its holes. Edge-based
' calculations treat each ring as a closed loop, pairing every vertex with the next and the last
' vertex with vertex 0, and switch to spherical helpers when the shape unit is decimal degrees.
' The public query members (distance, closest point, crossings, intersection, containment) test
' the other shape's runtime type and hand it to a private helper. Several of these helpers call
' back into the public members or into the other shape's own methods. Rotation, scaling and
' translation change the existing points in place, while Register, ToMultiLine and ToPolygonF
' build new objects. The area getter moves the points temporarily and moves them back before it
' returns.
Imports MapSuite.Geometry
Imports GalriLix.Drawing
Imports System.Xml.Serialization

Namespace Geometry

    ''' <summary>
    ''' Defines a polygon as a series of multipoints. 
    ''' A single multipoint forms the polygon and the other multipoints forms a hole in the polygon.
    ''' A polygon can have many holes
    ''' </summary>
    Public Class Polygon
        Inherits BaseAreaShape

        ''' <summary>
        ''' The ring collection starts as an empty Parts, so a polygon made with the default
        ''' constructor has no rings. The Area getter and the closest-point and distance helpers
        ''' read mParts(0) or Parts(0).Points(0), so they need at least one ring with points before
        ''' they are called.
        ''' </summary>
        Private mParts As New Parts

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Uses the given collection directly as this polygon's parts without reordering it by
        ''' block; OrderPartsByBlock does that separately.
        ''' </summary>
        Public Sub New(ByVal Parts As Parts)
            mParts = Parts
        End Sub

        ''' <summary>
        ''' Gets or sets the rings parts for this polygon
        ''' </summary>
        Public Property Parts() As Parts
            Get
                Return mParts
            End Get
            Set(ByVal value As Parts)
                mParts = value
            End Set
        End Property

        ''' <summary>
        ''' Reads the block counter held by the Parts collection itself. Its value is whatever
        ''' CustomAdd or OrderPartsByBlock last stored there, not a count made from the rings.
        ''' </summary>
        Public ReadOnly Property BlockCount() As Integer
            Get
                Return Parts.mBlockCount
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds the ring collection so rings are grouped by block: the outer ring of block 1
        ''' followed by the inner rings of block 1, then block 2, and so on. Both passes build new
        ''' Parts objects and swap them in through the Parts property, so the collection object is
        ''' replaced rather than edited.
        ''' </summary>
        Friend Sub OrderPartsByBlock()
            Dim FromBlockOrderParts As Parts = New Parts
            For Each CurrentMultiPoint As MultiPoint In Parts
                FromBlockOrderParts.CustomAdd(CurrentMultiPoint, Parts.AddMultiPointType.ToGeometricFunction)
            Next
            ' The first pass re-adds every ring through CustomAdd in ToGeometricFunction mode. The
            ' block numbers, block count and ordered flag read below all come from this rebuilt
            ' collection, so the swap has to happen before the check.
            Parts = FromBlockOrderParts
            ' When the rebuilt collection already reports itself block-ordered, it is kept as it
            ' is and the second pass is skipped.
            If Not Parts.mBlockOrdered Then
                Dim ToBlockOrderedParts As Parts = New Parts
                ' The count is captured once, before the nested loops. This local shadows the
                ' BlockCount property. The new collection does not get the count until it is
                ' copied across after the loops.
                Dim BlockCount As Integer = Me.BlockCount
                ' Block numbers are taken to run from 1 up to the count. For each block number the
                ' scan looks through all current rings for an outer ring with that number.
                For i As Integer = 1 To BlockCount
                    For Each CurrentMultiPoint As MultiPoint In Parts
                        If CurrentMultiPoint.mBlock = i And CurrentMultiPoint.mRingType = RingTypeEnum.OuterRing Then
                            ' The outer ring is added first, and then a full scan adds each inner
                            ' ring with the same block number, so holes land directly after the
                            ' outer ring of their block.
                            ToBlockOrderedParts.CustomAdd(CurrentMultiPoint, Parts.AddMultiPointType.FromOrderedBlock)
                            For Each CurrentInnerMultiPoint As MultiPoint In Parts
                                If CurrentInnerMultiPoint.mBlock = i And CurrentInnerMultiPoint.mRingType = RingTypeEnum.InnerRing Then
                                    ToBlockOrderedParts.CustomAdd(CurrentInnerMultiPoint, Parts.AddMultiPointType.FromOrderedBlock)
                                End If
                            Next
                            ' Once the first outer ring of block i and its holes are added, the
                            ' scan moves on to the next block number, so this loop does not visit
                            ' a later outer ring that carries the same block number.
                            Exit For
                        End If
                    Next
                Next
                ' After the FromOrderedBlock adds, the count and the ordered flag are set
                ' explicitly. A later call then finds the flag set and skips this second pass.
                ToBlockOrderedParts.mBlockCount = BlockCount
                ToBlockOrderedParts.mBlockOrdered = True
                Parts = ToBlockOrderedParts
            End If
        End Sub

        ''' <summary>
        ''' Returns the shoelace area in raw coordinate units, with no projection or unit
        ''' conversion. All outer rings are summed into one pair of totals and all other rings into
        ''' another, each pair becomes an absolute area, and the hole area is subtracted. Centroid
        ''' uses this value as a weight when the shape unit is decimal degrees. Example: an outer
        ''' square of area 4 holding a hole of area 1 gives 3.
        ''' </summary>
        Friend ReadOnly Property AreaInUnit() As Double
            Get
                Dim OuterArea As Double
                Dim InnerArea As Double
                Dim correctOfOuter As Double
                Dim correectOfInner As Double
                For Each CurrentMultiPoint As MultiPoint In Parts
                    For i As Integer = 0 To CurrentMultiPoint.Points.Count - 1
                        Dim StartPoint As PointShape
                        Dim EndPoint As PointShape
                        ' The last vertex pairs with vertex 0, which adds the closing edge without
                        ' the ring storing its first point twice. A ring that does repeat its
                        ' first point only adds a zero term, since x0·y0 − x0·y0 = 0.
                        If i < CurrentMultiPoint.Points.Count - 1 Then
                            StartPoint = CurrentMultiPoint.Points(i)
                            EndPoint = CurrentMultiPoint.Points(i + 1)
                        Else
                            StartPoint = CurrentMultiPoint.Points(i)
                            EndPoint = CurrentMultiPoint.Points(0)
                        End If
                        ' Any ring type other than OuterRing is counted with the holes.
                        If CurrentMultiPoint.mRingType = RingTypeEnum.OuterRing Then
                            OuterArea = (OuterArea + (StartPoint.X * EndPoint.Y))
                            correctOfOuter = (correctOfOuter + (EndPoint.X * StartPoint.Y))
                        Else
                            InnerArea = (InnerArea + (StartPoint.X * EndPoint.Y))
                            correectOfInner = (correectOfInner + (EndPoint.X * StartPoint.Y))
                        End If
                    Next
                Next
                Dim OutArea, InArea As Double
                ' Half the absolute difference of the two shoelace sums is the area whatever the
                ' winding. For the square (0,0),(2,0),(2,2),(0,2) the forward sum is 0+4+4+0 = 8
                ' and the cross sum is 0, giving 4. Listing the same square clockwise swaps the
                ' two sums and still gives 4.
                If OuterArea > correctOfOuter Then
                    OutArea = (OuterArea - correctOfOuter) / 2
                Else
                    OutArea = (correctOfOuter - OuterArea) / 2
                End If
                If InnerArea > correectOfInner Then
                    InArea = (InnerArea - correectOfInner) / 2
                Else
                    InArea = (correectOfInner - InnerArea) / 2
                End If
                Return OutArea - InArea
            End Get
        End Property

        ''' <summary>
        ''' Returns the area of this object
        ''' </summary>
        ''' <param name="ShapeUnit">shapeunit of this object</param>
        ''' <param name="DisplayAreaUnit">unit in which the area of this object will be displayed</param>
        Default Public Overrides ReadOnly Property Area(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayAreaUnit As MapAreaUnits) As Double
            Get
                ' Computes the shoelace area one ring at a time and converts it from the area unit
                ' paired with ShapeUnit into DisplayAreaUnit. Holes are subtracted, the result is
                ' stored in mTotalArea, and its absolute value is returned. At least one ring is
                ' required. If the first ring has no points, the calculation is skipped and the
                ' value an earlier call left in mTotalArea is returned.
                MyBase.mCurrentPartCount = mParts.Count
                Dim MapAreaUnit As MapAreaUnits = MapGeometry.GetAreaUnitFromLengthUnit(ShapeUnit)
                Dim TotalOuterArea, TotalInnerArea As Double
                Dim MinXValue, MinYValue, MaxYValue As Double
                Dim OuterSum, OuterCorrection, InnerSum, InnerCorrection As Double
                If mParts(0).Points.Count > 0 Then
                    MinXValue = mParts(0).Points(0).X
                    MinYValue = mParts(0).Points(0).Y
                    MaxYValue = mParts(0).Points(0).Y
                    ' The minimum X and the Y range are taken over all rings, seeded from the
                    ' first point of the first ring. They decide the temporary shifts below and
                    ' are reused to undo those shifts.
                    For Each CurrentMultiPoint As MultiPoint In mParts
                        For j As Integer = 0 To CurrentMultiPoint.Points.Count - 1
                            If CurrentMultiPoint.Points(j).X < MinXValue Then
                                MinXValue = CurrentMultiPoint.Points(j).X
                            End If
                            If CurrentMultiPoint.Points(j).Y < MinYValue Then
                                MinYValue = CurrentMultiPoint.Points(j).Y
                            End If
                            If CurrentMultiPoint.Points(j).Y > MaxYValue Then
                                MaxYValue = CurrentMultiPoint.Points(j).Y
                            End If
                        Next
                    Next
                    ' A negative minimum X moves the shape right by Math.Abs(MinXValue), passed to
                    ' Translate as a decimal-degree distance. For a minimum of -5 the shift is +5.
                    ' The same amount is taken back after the sums.
                    If MinXValue < 0 Then
                        Translate(Math.Abs(MinXValue), 0, ShapeUnit, MapLengthUnits.DecimalDegrees)
                    End If
                    ' When the Y values straddle zero, the shape moves vertically by the smaller
                    ' magnitude, toward the side that holds the larger one. With Y from -10 to 4
                    ' it moves down by 4, so Y runs from -14 to 0. With Y from -3 to 8 it moves up
                    ' by 3, giving 0 to 11. Either way all Y values end up on one side of zero.
                    If MinYValue < 0 And MaxYValue > 0 Then
                        If Math.Abs(MinYValue) > Math.Abs(MaxYValue) Then
                            Translate(0, -(MaxYValue), ShapeUnit, MapLengthUnits.DecimalDegrees)
                        Else
                            Translate(0, Math.Abs(MinYValue), ShapeUnit, MapLengthUnits.DecimalDegrees)
                        End If

                    End If
                    ' Each ring is handled on its own: its two shoelace sums build up below,
                    ' become an absolute area at the end of the ring, and are added to the outer
                    ' total or the hole total.
                    For Each CurrentMultiPoint As MultiPoint In mParts
                        For j As Integer = 0 To CurrentMultiPoint.Points.Count - 1
                            Dim StartPoint As PointShape
                            Dim EndPoint As PointShape
                            If j < CurrentMultiPoint.Points.Count - 1 Then
                                StartPoint = CurrentMultiPoint.Points(j)
                                EndPoint = CurrentMultiPoint.Points(j + 1)
                            Else
                                StartPoint = CurrentMultiPoint.Points(j)
                                EndPoint = CurrentMultiPoint.Points(0)
                            End If
                            Dim FirstX, FirstY, SecondX, SecondY As Double
                            FirstX = StartPoint.X
                            FirstY = StartPoint.Y
                            SecondX = EndPoint.X
                            SecondY = EndPoint.Y
                            Dim FirstX_Calculated, SecondX_Calculated, FirstY_Calculated, SecondY_Calculated As Double
                            ' In decimal degrees each vertex is first projected into metres on a
                            ' sphere, X from both coordinates and Y from the Y coordinate alone,
                            ' so the shoelace sums work on planar metre values. Other units use
                            ' the coordinates unchanged.
                            If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                                FirstX_Calculated = FirstX
                                SecondX_Calculated = SecondX
                                FirstY_Calculated = FirstY
                                SecondY_Calculated = SecondY
                            Else
                                FirstX_Calculated = DecimalDegrees.GetXFromDegreeOnSphere(FirstX, FirstY, MapLengthUnits.metres)
                                SecondX_Calculated = DecimalDegrees.GetXFromDegreeOnSphere(SecondX, SecondY, MapLengthUnits.metres)
                                FirstY_Calculated = DecimalDegrees.GetYFromDegreeOnSphere(FirstY, MapLengthUnits.metres)
                                SecondY_Calculated = DecimalDegrees.GetYFromDegreeOnSphere(SecondY, MapLengthUnits.metres)
                            End If
                            If CurrentMultiPoint.mRingType = RingTypeEnum.OuterRing Then
                                OuterSum = OuterSum + (FirstX_Calculated * SecondY_Calculated)
                                OuterCorrection = OuterCorrection + (SecondX_Calculated * FirstY_Calculated)
                            Else
                                InnerSum = InnerSum + (FirstX_Calculated * SecondY_Calculated)
                                InnerCorrection = InnerCorrection + (SecondX_Calculated * FirstY_Calculated)
                            End If
                        Next
                        ' For a given ring only one pair of sums is non-zero, so one of these two
                        ' areas is zero and the other is the ring's area.
                        Dim OuterArea, InnerArea As Double
                        If OuterSum > OuterCorrection Then
                            OuterArea = (OuterSum - OuterCorrection) / 2
                        Else
                            OuterArea = (OuterCorrection - OuterSum) / 2
                        End If
                        If InnerSum > InnerCorrection Then
                            InnerArea = (InnerSum - InnerCorrection) / 2
                        Else
                            InnerArea = (InnerCorrection - InnerSum) / 2
                        End If
                        TotalOuterArea = TotalOuterArea + OuterArea
                        TotalInnerArea = TotalInnerArea + InnerArea
                        ' Clearing the sums and areas here keeps each ring's area independent of
                        ' the rings before it.
                        OuterSum = 0
                        OuterCorrection = 0
                        InnerSum = 0
                        InnerCorrection = 0
                        OuterArea = 0
                        InnerArea = 0
                    Next
                    ' Reverses the earlier shifts with the opposite amounts. MinXValue is
                    ' negative, so passing it moves the shape left by the same magnitude, which
                    ' returns the points to where they started apart from floating-point rounding.
                    If MinXValue < 0 Then
                        Translate(MinXValue, 0, ShapeUnit, MapLengthUnits.DecimalDegrees)
                    End If
                    If MinYValue < 0 And MaxYValue > 0 Then
                        If Math.Abs(MinYValue) > Math.Abs(MaxYValue) Then
                            Translate(0, MaxYValue, ShapeUnit, MapLengthUnits.DecimalDegrees)
                        Else
                            Translate(0, MinYValue, ShapeUnit, MapLengthUnits.DecimalDegrees)
                        End If
                    End If
                    ' Both totals are converted from the unit that GetAreaUnitFromLengthUnit pairs
                    ' with ShapeUnit into DisplayAreaUnit before the holes are subtracted.
                    TotalOuterArea = Conversion.ConvertMeasureUnits(TotalOuterArea, MapAreaUnit, DisplayAreaUnit)
                    TotalInnerArea = Conversion.ConvertMeasureUnits(TotalInnerArea, MapAreaUnit, DisplayAreaUnit)
                    Me.mTotalArea = TotalOuterArea - TotalInnerArea
                End If
                Return Math.Abs(Me.mTotalArea)
            End Get
        End Property


        ''' <summary>
        ''' Adds up the length of every ring edge, closing edges included, so the result counts the
        ''' boundaries of holes as well as outer rings. The total is stored in mPerimeter and
        ''' returned.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property Perimeter(ByVal ShapeUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits) As Double
            Get
                MyBase.mCurrentPartCount = mParts.Count
                Dim TotalDistanceInUnit As Double
                ' For planar units, straight-line lengths are summed in the shape unit and
                ' converted once at the end. In decimal degrees, each edge length comes from the
                ' spherical distance helper already in DisplayUnit, so no final conversion is
                ' done.
                If Not ShapeUnit = MapLengthUnits.DecimalDegrees Then
                    For Each CurrentMultiPoint As MultiPoint In mParts
                        For i As Integer = 0 To CurrentMultiPoint.Points.Count - 1
                            Dim FirstPoint As PointShape
                            Dim SecondPoint As PointShape
                            If i < CurrentMultiPoint.Points.Count - 1 Then
                                FirstPoint = CurrentMultiPoint.Points(i)
                                SecondPoint = CurrentMultiPoint.Points(i + 1)
                            Else
                                FirstPoint = CurrentMultiPoint.Points(i)
                                SecondPoint = CurrentMultiPoint.Points(0)
                            End If
                            Dim DistInUnit As Double = MapGeometry.GetDistanceBetweenTwoPointShapes(FirstPoint, SecondPoint)
                            TotalDistanceInUnit = TotalDistanceInUnit + DistInUnit
                        Next
                    Next
                    TotalDistanceInUnit = Conversion.ConvertMeasureUnits(TotalDistanceInUnit, ShapeUnit, DisplayUnit)
                Else
                    For Each CurrentMultiPoint As MultiPoint In mParts
                        For i As Integer = 0 To CurrentMultiPoint.Points.Count - 1
                            Dim FirstPoint As PointShape
                            Dim SecondPoint As PointShape
                            If i < CurrentMultiPoint.Points.Count - 1 Then
                                FirstPoint = CurrentMultiPoint.Points(i)
                                SecondPoint = CurrentMultiPoint.Points(i + 1)
                            Else
                                FirstPoint = CurrentMultiPoint.Points(i)
                                SecondPoint = CurrentMultiPoint.Points(0)
                            End If
                            ' Each spherical edge length is requested directly in DisplayUnit and
                            ' added to the running total.
                            Dim DistInUnit As Double = DecimalDegrees.GetDistanceFromDecimalDegrees(FirstPoint.X, _
                                FirstPoint.Y, SecondPoint.X, SecondPoint.Y, DisplayUnit)
                            TotalDistanceInUnit = TotalDistanceInUnit + DistInUnit
                        Next
                    Next
                End If
                mPerimeter = TotalDistanceInUnit
                Return mPerimeter
            End Get
        End Property

        ''' <summary>
        ''' Returns the envelope or the bounding rectangle of this object.
        ''' </summary>
        ''' <value>Returns the bounding rectangle of this polygon object.</value>
        Public Overrides ReadOnly Property Envelope() As StraightRectangle
            Get
                ' Each call makes new corner points, so an envelope returned earlier keeps its own.
                Dim UpperLeftPointShape As New PointShape
                Dim LowerRightPointShape As New PointShape
                Static PolygonMultiPoint As MultiPoint
                Static CurrentPoint As PointShape
                ' The part count is recorded on the base class, and a new rectangle is stored in
                ' mEnvelop on every call.
                mCurrentPartCount = mParts.Count
                mEnvelop = New StraightRectangle
                ' With no rings, an empty StraightRectangle is returned. Otherwise the corners are
                ' seeded from the first point of the first ring, so that ring needs at least one
                ' point.
                If Parts.Count > 0 Then
                    Dim TempPoint As PointShape = mParts(0).Points(0)
                    UpperLeftPointShape.X = TempPoint.X
                    UpperLeftPointShape.Y = TempPoint.Y
                    LowerRightPointShape.X = TempPoint.X
                    LowerRightPointShape.Y = TempPoint.Y
                    TempPoint = Nothing
                    For Each PolygonMultiPoint In mParts
                        For Each CurrentPoint In PolygonMultiPoint.Points
                            ' UpperLeft collects the smallest X and the largest Y, and LowerRight
                            ' collects the largest X and the smallest Y, which treats Y as growing
                            ' upward. For the points (1,5) and (4,2) the corners are (1,5) and
                            ' (4,2).
                            If CurrentPoint.X < UpperLeftPointShape.X Then
                                UpperLeftPointShape.X = CurrentPoint.X
                            End If
                            If CurrentPoint.Y > UpperLeftPointShape.Y Then
                                UpperLeftPointShape.Y = CurrentPoint.Y
                            End If
                            If CurrentPoint.X > LowerRightPointShape.X Then
                                LowerRightPointShape.X = CurrentPoint.X
                            End If
                            If CurrentPoint.Y < LowerRightPointShape.Y Then
                                LowerRightPointShape.Y = CurrentPoint.Y
                            End If
                        Next
                    Next
                    mEnvelop.UpperLeftPoint = (UpperLeftPointShape)
                    mEnvelop.LowerRightPoint = (LowerRightPointShape)
                End If
                Return mEnvelop
            End Get
        End Property

        ''' <summary>
        ''' Returns the centroid of this polygon
        ''' </summary>
        ''' <value>Returns the centroid of this polygon object.</value>
        Public Overrides ReadOnly Property Centroid(ByVal ShapeUnit As MapLengthUnits) As PointShape
            Get
                ' Estimates the centroid as an area-weighted mean of ring centres. A ring's centre
                ' is the plain average of its vertices and its weight is its area. Outer rings add
                ' to the weighted sums and holes subtract from them, and the difference is divided
                ' by outer area minus hole area. The result is stored in mCentroid and returned.
                Dim AuxMultiPoint As New MultiPoint
                Dim AuxPolygon As Polygon
                Dim FirstPart As MultiPoint
                Dim OuterArea, InnerArea As Double
                Dim OuterMultiPointsAvarageX, OuterMultiPointsAvarageY, InnerMultiPointsAvarageX,
                                InnerMultiPointsAvarageY As Double
                Dim OuterCentroidX, OuterCentroidY, InnerCentroidX, InnerCentroidY As Double
                MyBase.mCurrentPartCount = mParts.Count
                MyBase.mCentroid = New PointShape
                Dim MapAreaUnit As MapAreaUnits = MapGeometry.GetAreaUnitFromLengthUnit(ShapeUnit)
                ' Each ring gets a fresh one-ring polygon so the area getter measures that ring
                ' alone. The same AuxMultiPoint object serves every ring; only its point list is
                ' replaced.
                For Each FirstPart In Me.Parts
                    AuxPolygon = New Polygon
                    ' The points are rebuilt from their XML text before going into the auxiliary
                    ' polygon, so the temporary moves made by the area getter act on the rebuilt
                    ' list.
                    AuxMultiPoint.Points = CType(FirstPart.Points.FromXMLString(FirstPart.Points.ToXMLString), Points)
                    AuxPolygon.Parts.Add(AuxMultiPoint)
                    If FirstPart.mRingType = RingTypeEnum.OuterRing Then
                        Dim CurrentAvarageX As Double = 0
                        Dim CurrentAvarageY As Double = 0
                        Dim PointCount As Integer = 0
                        For Each CurrentPoint As PointShape In FirstPart.Points
                            OuterCentroidX = OuterCentroidX + CurrentPoint.X
                            OuterCentroidY = OuterCentroidY + CurrentPoint.Y
                            CurrentAvarageX = CurrentAvarageX + CurrentPoint.X
                            CurrentAvarageY = CurrentAvarageY + CurrentPoint.Y
                            PointCount = PointCount + 1
                        Next
                        ' A ring with no points leaves PointCount at zero, and this division gives
                        ' NaN for that ring's centre.
                        CurrentAvarageX = CurrentAvarageX / PointCount
                        CurrentAvarageY = CurrentAvarageY / PointCount
                        ' Outside decimal degrees the weight is the Area getter in the unit that
                        ' matches ShapeUnit. In decimal degrees it is AreaInUnit, the unprojected
                        ' shoelace area in raw coordinate units. The weight is evaluated up to
                        ' three times per ring.
                        If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                            OuterArea = OuterArea + AuxPolygon(ShapeUnit, MapAreaUnit)
                            OuterMultiPointsAvarageX = OuterMultiPointsAvarageX + (AuxPolygon(ShapeUnit, MapAreaUnit) _
                                * CurrentAvarageX)
                            OuterMultiPointsAvarageY = OuterMultiPointsAvarageY + (AuxPolygon(ShapeUnit, MapAreaUnit) _
                                * CurrentAvarageY)
                        Else
                            OuterArea = OuterArea + AuxPolygon.AreaInUnit
                            OuterMultiPointsAvarageX = OuterMultiPointsAvarageX + (AuxPolygon.AreaInUnit _
                                * CurrentAvarageX)
                            OuterMultiPointsAvarageY = OuterMultiPointsAvarageY + (AuxPolygon.AreaInUnit _
                                * CurrentAvarageY)
                        End If
                    Else
                        Dim OneTimeFlag As Boolean = True
                        Dim CurrentAvarageX As Double = 0
                        Dim CurrentAvarageY As Double = 0
                        Dim PointCount As Integer = 0
                        For Each CurrentPoint As PointShape In FirstPart.Points
                            InnerCentroidX = InnerCentroidX + CurrentPoint.X
                            InnerCentroidY = InnerCentroidY + CurrentPoint.Y
                            CurrentAvarageX = CurrentAvarageX + CurrentPoint.X
                            CurrentAvarageY = CurrentAvarageY + CurrentPoint.Y
                            PointCount = PointCount + 1
                        Next
                        CurrentAvarageX = CurrentAvarageX / PointCount
                        CurrentAvarageY = CurrentAvarageY / PointCount
                        ' Holes follow the same rule as outer rings, but their weighted centres
                        ' and areas go into separate totals that are subtracted at the end.
                        If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                            InnerArea = InnerArea + AuxPolygon(ShapeUnit, MapAreaUnit)
                            InnerMultiPointsAvarageX = InnerMultiPointsAvarageX + (AuxPolygon(ShapeUnit, MapAreaUnit) _
                            * CurrentAvarageX)
                            InnerMultiPointsAvarageY = InnerMultiPointsAvarageY + (AuxPolygon(ShapeUnit, MapAreaUnit) _
                                * CurrentAvarageY)
                        Else
                            InnerArea = InnerArea + AuxPolygon.AreaInUnit
                            InnerMultiPointsAvarageX = InnerMultiPointsAvarageX + (AuxPolygon.AreaInUnit * CurrentAvarageX)
                            InnerMultiPointsAvarageY = InnerMultiPointsAvarageY + (AuxPolygon.AreaInUnit * CurrentAvarageY)
                        End If
                    End If
                Next
                ' Example: an outer square of area 4 with vertex mean (1,1) and a hole of area 1
                ' with vertex mean (1.5,1.5) give X = (4×1 − 1×1.5) / (4 − 1) ≈ 0.833, and Y the
                ' same. When outer and hole areas are equal the divisor is zero, so the
                ' coordinates become NaN or infinity.
                mCentroid.X = ((OuterMultiPointsAvarageX - InnerMultiPointsAvarageX) / (OuterArea - InnerArea))
                mCentroid.Y = ((OuterMultiPointsAvarageY - InnerMultiPointsAvarageY) / (OuterArea - InnerArea))
                Return mCentroid
            End Get
        End Property

        ''' <summary>
        ''' Returns the closest point on this Polygon to a given BaseShape
        ''' </summary>
        ''' <param name="ShapesUnit">shapeunit of this object, the given BaseShape and the returning PointShape</param>
        ''' <param name="BaseShape">shape to which the closest point on this polygon is calculated</param>
        ''' <returns>nearest PointShape of this polygon to the given BaseShape</returns>
        Public Overrides Function GetClosestPointTo(ByVal ShapesUnit As MapLengthUnits, ByVal BaseShape As BaseShape) _
            As PointShape
            ' Dispatches on the runtime type of BaseShape. A StraightRectangle is first converted
            ' to its polygon form, and any type not listed returns Nothing.
            If TypeOf BaseShape Is Polygon Then
                Return GetClosestPointToPolygon(ShapesUnit, CType(BaseShape, Polygon))
            ElseIf TypeOf BaseShape Is Ellipse Then
                Return GetClosestPointToEllipse(ShapesUnit, CType(BaseShape, Ellipse))
            ElseIf TypeOf BaseShape Is StraightRectangle Then
                Return GetClosestPointToPolygon(ShapesUnit, CType(BaseShape, StraightRectangle).ToPolygon())
            ElseIf TypeOf BaseShape Is LineShape Then
                Return GetClosestPointToLineShape(ShapesUnit, CType(BaseShape, LineShape))
            ElseIf TypeOf BaseShape Is MultiLine Then
                Return GetClosestPointToMultiLine(ShapesUnit, CType(BaseShape, MultiLine))
            ElseIf TypeOf BaseShape Is PointShape Then
                Return GetClosestPointToPointShape(ShapesUnit, CType(BaseShape, PointShape))
            ElseIf TypeOf BaseShape Is MultiPoint Then
                Return GetClosestPointToMultiPoint(ShapesUnit, CType(BaseShape, MultiPoint))
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns the point on this polygon's boundary nearest to PointShape. It returns Nothing
        ''' when the point lies inside or the polygon has no rings. The search is seeded with the
        ''' first edge of the first ring, so that ring needs at least two points, and then checks
        ''' every edge of every ring, closing edges included.
        ''' </summary>
        Friend Function GetClosestPointToPointShape(ByVal ShapesUnit As MapLengthUnits, ByVal PointShape As PointShape) As PointShape
            Dim PointShapeDistance, MinDistance As Double
            Dim NearestPoint As PointShape = Nothing
            Dim StartPoint, EndPoint As PointShape
            If Parts.Count > 0 Then
                ' A contained point leaves NearestPoint as Nothing; MinDistance is set to zero but
                ' never returned.
                If Me.Contains(PointShape) Then
                    MinDistance = 0
                ElseIf Not ShapesUnit = MapLengthUnits.DecimalDegrees Then
                    MinDistance = MapGeometry.GetDistanceFromPointShapeToLineSegment(Parts(0).Points(0), _
                                                      Parts(0).Points(1), PointShape)
                    NearestPoint = MapGeometry.GetNearestPointShapeFromPointShapeToLineSegment(Parts(0).Points(0), _
                                                      Parts(0).Points(1), PointShape)
                    For Each CurrentMultiPoint As MultiPoint In Parts
                        For i As Integer = 0 To CurrentMultiPoint.Points.Count - 1
                            If i < CurrentMultiPoint.Points.Count - 1 Then
                                StartPoint = CurrentMultiPoint.Points(i)
                                EndPoint = CurrentMultiPoint.Points(i + 1)
                            Else
                                StartPoint = CurrentMultiPoint.Points(i)
                                EndPoint = CurrentMultiPoint.Points(0)
                            End If
                            PointShapeDistance = MapGeometry.GetDistanceFromPointShapeToLineSegment(StartPoint, _
                                EndPoint, PointShape)
                            ' The strict less-than keeps the earliest edge among equal distances.
                            ' The seed edge is checked again in the loop without changing
                            ' anything.
                            If PointShapeDistance < MinDistance Then
                                MinDistance = PointShapeDistance
                                NearestPoint = MapGeometry.GetNearestPointShapeFromPointShapeToLineSegment(StartPoint, _
                                    EndPoint, PointShape)
                            End If
                        Next
                    Next
                Else
                    ' In decimal degrees, the spherical helpers give the distance to each edge in
                    ' metres and the nearest point on that edge. The distance is used only for the
                    ' comparison.
                    MinDistance = DecimalDegrees.GetDistanceFromDecimalDegreesLine(Parts(0).Points(0), _
                        Parts(0).Points(1), PointShape, MapLengthUnits.metres)
                    NearestPoint = DecimalDegrees.GetNearestPointFromPointShapeDecimalDegreesLine(Parts(0).Points(0), _
                        Parts(0).Points(1), PointShape)
                    For Each CurrentMultiPoint As MultiPoint In Parts
                        For i As Integer = 0 To CurrentMultiPoint.Points.Count - 1
                            If i < CurrentMultiPoint.Points.Count - 1 Then
                                StartPoint = CurrentMultiPoint.Points(i)
                                EndPoint = CurrentMultiPoint.Points(i + 1)
                            Else
                                StartPoint = CurrentMultiPoint.Points(i)
                                EndPoint = CurrentMultiPoint.Points(0)
                            End If
                            PointShapeDistance = DecimalDegrees.GetDistanceFromDecimalDegreesLine(StartPoint, _
                                EndPoint, PointShape, MapLengthUnits.metres)
                            If PointShapeDistance < MinDistance Then
                                MinDistance = PointShapeDistance
                                NearestPoint = DecimalDegrees.GetNearestPointFromPointShapeDecimalDegreesLine(StartPoint, _
                                                      EndPoint, PointShape)
                            End If
                        Next
                    Next
                End If
            End If
            Return NearestPoint
        End Function

        ''' <summary>
        ''' Returns Nothing when either polygon contains the other or their boundaries intersect.
        ''' Otherwise it runs three passes with distances in metres: vertex to vertex, each vertex
        ''' of this polygon to the other polygon, and each vertex of the other polygon to this
        ''' polygon. It keeps the candidate with the smallest distance.
        ''' </summary>
        Friend Function GetClosestPointToPolygon(ByVal ShapesUnit As MapLengthUnits, ByVal Polygon As Polygon) As PointShape
            Dim PointShapeDistance, MinDistance As Double
            Dim NearestPoint As PointShape
            If Me.Contains(Polygon) Or _
            Polygon.Contains(Me) Then
                MinDistance = 0
            ElseIf Me.Intersects(Polygon) Then
                MinDistance = 0
            Else
                ' The first vertex of each polygon gives the starting distance, so both polygons
                ' need a first ring with at least one point.
                MinDistance = Me.Parts(0).Points(0).DistanceTo(Polygon.Parts(0).Points(0), _
                    ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                NearestPoint = Me.Parts(0).Points(0)
                Dim CurrentPolygonPart, PolygonPart As MultiPoint
                For Each CurrentPolygonPart In Me.Parts
                    For Each CurrentPoint As PointShape In CurrentPolygonPart.Points
                        For Each PolygonPart In Polygon.Parts
                            For Each FirstPolygonPoint As PointShape In PolygonPart.Points
                                PointShapeDistance = CurrentPoint.DistanceTo(FirstPolygonPoint, ShapesUnit, _
                                    MapLengthUnits.metres, DistanceTypes.Shortest)
                                If PointShapeDistance < MinDistance Then
                                    MinDistance = PointShapeDistance
                                    ' In the first two passes the candidate kept is one of this
                                    ' polygon's own vertices.
                                    NearestPoint = CurrentPoint
                                End If
                            Next
                        Next
                    Next
                Next
                For Each FirstPolygonPart As MultiPoint In Me.Parts
                    For Each FirstPoint As PointShape In FirstPolygonPart.Points
                        PointShapeDistance = FirstPoint.DistanceTo(Polygon, ShapesUnit, MapLengthUnits.metres, _
                            DistanceTypes.Shortest)
                        If PointShapeDistance < MinDistance Then
                            MinDistance = PointShapeDistance
                            NearestPoint = FirstPoint
                        End If
                    Next

                Next
                For Each SecondPolygonPart As MultiPoint In Polygon.Parts
                    For Each FirstPoint As PointShape In SecondPolygonPart.Points
                        PointShapeDistance = FirstPoint.DistanceTo(Me, ShapesUnit, MapLengthUnits.metres, _
                            DistanceTypes.Shortest)
                        If PointShapeDistance < MinDistance Then
                            MinDistance = PointShapeDistance
                            ' In the third pass the distance is measured from the other polygon's
                            ' vertex. The candidate is therefore the point of this polygon nearest
                            ' to that vertex, found by calling GetClosestPointTo with the vertex
                            ' as a PointShape.
                            NearestPoint = Me.GetClosestPointTo(ShapesUnit, FirstPoint)
                        End If
                    Next
                Next
                Return NearestPoint
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing when the ellipse is contained in or intersects this polygon. Otherwise,
        ''' for each edge it takes the edge point nearest to the centre of the ellipse's envelope
        ''' and asks MapGeometry for the point of the ellipse at the shortest distance from it. It
        ''' keeps the edge point whose distance to that ellipse point is smallest.
        ''' </summary>
        Friend Function GetClosestPointToEllipse(ByVal ShapesUnit As MapLengthUnits, ByVal Ellipse As Ellipse) As PointShape
            Dim MinDistance As Double
            Dim NearestPoint As PointShape = Nothing
            Dim PointShapeFromShortestDistancePointShapeEllipse As PointShape
            Dim CenterPointShape As PointShape = Ellipse.Envelope.Center
            Dim StartPoint As PointShape
            Dim EndPoint As PointShape
            Dim PartCount As Integer
            If Me.ContainsEllipse(Ellipse) Then
                MinDistance = 0
            ElseIf Me.Intersects(Ellipse) Or Me.ContainsEllipse(Ellipse) Then
                MinDistance = 0
            Else
                For Each CurrentMultiPoint As MultiPoint In mParts
                    For i As Integer = 0 To CurrentMultiPoint.Points.Count - 1
                        If i < CurrentMultiPoint.Points.Count - 1 Then
                            StartPoint = CurrentMultiPoint.Points(i)
                            EndPoint = CurrentMultiPoint.Points(i + 1)
                        Else
                            StartPoint = CurrentMultiPoint.Points(i)
                            EndPoint = CurrentMultiPoint.Points(0)
                        End If
                        Dim NearestPointShape As PointShape = _
                            MapGeometry.GetNearestPointShapeFromPointShapeToLineSegment _
                            (StartPoint, EndPoint, CenterPointShape)
                        PointShapeFromShortestDistancePointShapeEllipse = _
                            MapGeometry.GetPointShapeFromShortestDistancePointShapeEllipse _
                            (Ellipse, NearestPointShape, ShapesUnit)
                        ' If it return nothing it means that the linesegment does not intersect the ellipse
                        If PointShapeFromShortestDistancePointShapeEllipse IsNot Nothing Then
                            Dim CurrentMinDistance As Double = PointShapeFromShortestDistancePointShapeEllipse.DistanceTo _
                                (NearestPointShape, ShapesUnit, MapLengthUnits.metres, DistanceTypes.Shortest)
                            ' A distance becomes the starting minimum only when it comes from the
                            ' first edge of the first ring. PartCount counts finished rings for
                            ' this test.
                            If i = 0 And PartCount = 0 Then
                                MinDistance = CurrentMinDistance
                                NearestPoint = NearestPointShape
                            End If
                            If CurrentMinDistance < MinDistance Then
                                MinDistance = CurrentMinDistance
                                NearestPoint = NearestPointShape
                            End If
                        End If
                    Next
                    PartCount = PartCount + 1
                Next
            End If
            Return NearestPoint
        End Function

        ''' <summary>
        ''' Returns Nothing when the line lies inside the polygon or crosses its boundary. Otherwise
        ''' it measures in both directions, from each line vertex to each ring edge and from each
        ''' ring vertex to each line segment. It returns the candidate with the smallest distance in
        ''' metres, starting from the distance between the first ring vertex and the first line
        ''' vertex.
        ''' </summary>
        Friend Function GetClosestPointToLineShape(ByVal ShapesUnit As MapLengthUnits, ByVal LineShape As LineShape) As PointShape
            Dim PointShapeDistance, MinDistance As Double
            Dim NearestPoint As PointShape
            Dim CurrentPoint As PointShape
            If Me.Contains(LineShape) Then
                MinDistance = 0
                Return Nothing
            ElseIf Me.Intersects(LineShape) Then
                MinDistance = 0
                Return Nothing
            Else
                MinDistance = Me.Parts(0).Points(0).DistanceTo(LineShape.Points(0), ShapesUnit, _
                    MapLengthUnits.metres, DistanceTypes.Shortest)
                NearestPoint = Me.Parts(0).Points(0)
                Dim FirstMultiPoint, SecondMultiPoint As MultiPoint
                Dim FirstStartPoint, FirstEndPoint, SecondStartPoint, SecondEndPoint As PointShape
                Dim AuxPoint As PointShape = Nothing
                ' first direction boundary Line - LineShape
                For Each FirstMultiPoint In Me.Parts
                    For i As Integer = 0 To FirstMultiPoint.Points.Count - 1
                        If i < FirstMultiPoint.Points.Count - 1 Then
                            FirstStartPoint = FirstMultiPoint.Points(i)
                            FirstEndPoint = FirstMultiPoint.Points(i + 1)
                        Else
                            FirstStartPoint = FirstMultiPoint.Points(i)
                            FirstEndPoint = FirstMultiPoint.Points(0)
                        End If
                        ' Ring edges include the closing edge back to vertex 0, and every line
                        ' vertex is tested against each of them.
                        For j As Integer = 0 To LineShape.Points.Count - 1
                            CurrentPoint = LineShape.Points(j)
                            If Not ShapesUnit = MapLengthUnits.DecimalDegrees Then
                                AuxPoint = MapGeometry.GetNearestPointShapeFromPointShapeToLineSegment(FirstStartPoint, _
                                    FirstEndPoint, CurrentPoint)
                            Else
                                AuxPoint = DecimalDegrees.GetNearestPointFromPointShapeDecimalDegreesLine(FirstStartPoint, _
                                    FirstEndPoint, CurrentPoint)
                            End If
                            PointShapeDistance = CurrentPoint.DistanceTo(AuxPoint, ShapesUnit, MapLengthUnits.metres, _
                                DistanceTypes.Shortest)
                            If PointShapeDistance < MinDistance Then
                                MinDistance = PointShapeDistance
                                ' In this direction the candidate is the nearest point on the ring
                                ' edge.
                                NearestPoint = AuxPoint
                            End If
                        Next
                    Next
                Next

                'Second Direction from LineShape to boundary Line
                For Each SecondMultiPoint In Me.Parts
                    For Each CurrentPoint In SecondMultiPoint.Points
                        ' The line is open, so its segments stop at the second-to-last point: a
                        ' three-point line has segments 0–1 and 1–2 only.
                        For j As Integer = 0 To LineShape.Points.Count - 2
                            SecondStartPoint = LineShape.Points(j)
                            SecondEndPoint = LineShape.Points(j + 1)
                            If Not ShapesUnit = MapLengthUnits.DecimalDegrees Then
                                AuxPoint = MapGeometry.GetNearestPointShapeFromPointShapeToLineSegment(SecondStartPoint, _
                                    SecondEndPoint, CurrentPoint)
                            Else
                                AuxPoint = DecimalDegrees.GetNearestPointFromPointShapeDecimalDegreesLine(SecondStartPoint, _
                                    SecondEndPoint, CurrentPoint)
                            End If
                            PointShapeDistance = CurrentPoint.DistanceTo(AuxPoint, ShapesUnit, _
                                MapLengthUnits.metres, DistanceTypes.Shortest)
                            If PointShapeDistance < MinDistance Then
                                MinDistance = PointShapeDistance
                                ' In this direction the candidate is the ring vertex itself, since
                                ' the point that was found lies on the line.
                                NearestPoint = CurrentPoint
                            End If
                        Next
                    Next
                Next
                Return NearestPoint
            End If
        End Function

        ''' <summary>
        ''' For each line, this measures the shortest distance in metres from this polygon and asks
        ''' for the closest point, then keeps the point for the line with the smallest distance. At
        ''' least one line is required. The first line is measured twice, as the seed and again in
        ''' the loop, and the strict less-than keeps the earliest of equal distances.
        ''' </summary>
        Friend Function GetClosestPointToMultiLine(ByVal ShapesUnit As MapLengthUnits, ByVal MultiLine As MultiLine) As PointShape
            Dim MinDistance As Double = Me.DistanceTo(MultiLine.Lines(0), ShapesUnit, MapLengthUnits.metres, _
                DistanceTypes.Shortest)
            Dim NearestPoint As PointShape = Me.GetClosestPointTo(ShapesUnit, MultiLine.Lines(0))
            For Each CurrentLine As LineShape In MultiLine.Lines
                Dim CurrentMinDistance As Double = Me.DistanceTo(CurrentLine, ShapesUnit, MapLengthUnits.metres, _
                    DistanceTypes.Shortest)
                Dim CurrentNearestPoint As PointShape = Me.GetClosestPointTo(ShapesUnit, CurrentLine)
                If CurrentMinDistance < MinDistance Then
                    MinDistance = CurrentMinDistance
                    NearestPoint = CurrentNearestPoint
                End If
            Next
            Return NearestPoint
        End Function

        ''' <summary>
        ''' Same approach over the points of the MultiPoint, which needs at least one point. Each
        ''' DistanceTo call on a point goes through DistanceToPointShape to the point's own
        ''' DistanceTo.
        ''' </summary>
        Friend Function GetClosestPointToMultiPoint(ByVal ShapesUnit As MapLengthUnits, ByVal MultiPoint As MultiPoint) As PointShape
            Dim MinDistance As Double = Me.DistanceTo(MultiPoint.Points(0), ShapesUnit, MapLengthUnits.metres, _
                DistanceTypes.Shortest)
            Dim NearestPoint As PointShape = Me.GetClosestPointTo(ShapesUnit, MultiPoint.Points(0))
            For Each CurrentPointShape As PointShape In MultiPoint.Points
                Dim CurrentMinDistance As Double = Me.DistanceTo(CurrentPointShape, ShapesUnit, MapLengthUnits.metres, _
                    DistanceTypes.Shortest)
                Dim CurrentNearestPoint As PointShape = Me.GetClosestPointTo(ShapesUnit, CurrentPointShape)
                If CurrentMinDistance < MinDistance Then
                    MinDistance = CurrentMinDistance
                    NearestPoint = CurrentNearestPoint
                End If
            Next
            Return NearestPoint
        End Function

        Public Overloads Overrides ReadOnly Property DistanceTo(ByVal BaseShape As BaseShape, ByVal ShapesUnit As MapLengthUnits, _
            ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                ' Dispatches on the runtime type, and a StraightRectangle goes through ToPolygon.
                ' For any type not listed no branch returns, so the property gives 0, the default
                ' Double.
                If TypeOf BaseShape Is Polygon Then
                    Return DistanceToPolygon(CType(BaseShape, Polygon), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is Ellipse Then
                    Return DistanceToEllipse(CType(BaseShape, Ellipse), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is StraightRectangle Then
                    Return DistanceToStraightRectangle(CType(BaseShape, StraightRectangle), ShapesUnit, _
                        DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is LineShape Then
                    Return DistanceToLineShape(CType(BaseShape, LineShape), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is MultiLine Then
                    Return DistanceToMultiLine(CType(BaseShape, MultiLine), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is PointShape Then
                    Return DistanceToPointShape(CType(BaseShape, PointShape), ShapesUnit, DisplayUnit, DistanceType)
                ElseIf TypeOf BaseShape Is MultiPoint Then
                    Return DistanceToMultiPoint(CType(BaseShape, MultiPoint), ShapesUnit, DisplayUnit, _
                     DistanceType)
                End If
            End Get
        End Property

        Private ReadOnly Property DistanceToPointShape(ByVal PointShape As PointShape, ByVal ShapesUnit As MapLengthUnits, _
           ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                ' The point measures its own distance to this polygon, so the result comes from
                ' the point's implementation.
                Return PointShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        Private ReadOnly Property DistanceToMultiPoint(ByVal MultiPoint As MultiPoint, ByVal ShapesUnit As MapLengthUnits, _
                ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                ' The MultiPoint measures its own distance to this polygon.
                Return MultiPoint.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        Private ReadOnly Property DistanceToLineShape(ByVal LineShape As LineShape, ByVal ShapesUnit As MapLengthUnits, _
                       ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                ' The line measures its own distance to this polygon, which keeps line-to-polygon
                ' distance in one place.
                Return LineShape.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        ''' <summary>
        ''' Works out the shortest and, when asked, the longest distance, and returns the one that
        ''' matches DistanceType; any other DistanceType gives 0. Containment in either direction
        ''' gives 0 for both kinds.
        ''' </summary>
        Private ReadOnly Property DistanceToPolygon(ByVal Polygon As Polygon, ByVal ShapesUnit As MapLengthUnits, _
                     ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Dim DistanceInDisplayUnit, MaxDistanceInDisplayUnit As Double
                Dim MinDistanceInDisplayUnit As Double
                If Me.Contains(Polygon) Or _
                Polygon.Contains(Me) Then
                    MinDistanceInDisplayUnit = 0
                    MaxDistanceInDisplayUnit = 0
                ElseIf Me.Intersects(Polygon) Then
                    MinDistanceInDisplayUnit = 0
                    ' When the boundaries intersect, the shortest distance is 0 and the longest is
                    ' the largest vertex-to-vertex distance between the two polygons, found by
                    ' comparing every pair.
                    If DistanceType = DistanceTypes.Longest Then
                        For Each PolygonPart As MultiPoint In Polygon.Parts
                            For Each CurrentPoint As PointShape In PolygonPart.Points
                                For Each CurrentMultiPoint As MultiPoint In Me.Parts
                                    For Each FirstPolygonPoint As PointShape In CurrentMultiPoint.Points
                                        Dim CurrentMaxDistance As Double = FirstPolygonPoint.DistanceTo(CurrentPoint, _
                                            ShapesUnit, DisplayUnit, DistanceTypes.Longest)
                                        If CurrentMaxDistance > MaxDistanceInDisplayUnit Then
                                            MaxDistanceInDisplayUnit = CurrentMaxDistance
                                        End If
                                    Next
                                Next
                            Next
                        Next
                    End If
                Else
                    ' For disjoint polygons the shortest distance starts at the first vertex of
                    ' this polygon. It then takes every vertex of each polygon against the other
                    ' polygon as a whole and keeps the smallest value.
                    MinDistanceInDisplayUnit = Me.Parts(0).Points(0).DistanceTo(Polygon, ShapesUnit, _
                        DisplayUnit, DistanceTypes.Shortest)
                    For Each PolygonPart As MultiPoint In Me.Parts
                        For Each FirstPolygonPoint As PointShape In PolygonPart.Points
                            DistanceInDisplayUnit = FirstPolygonPoint.DistanceTo(Polygon, ShapesUnit, DisplayUnit, DistanceTypes.Shortest)
                            If DistanceInDisplayUnit < MinDistanceInDisplayUnit Then
                                MinDistanceInDisplayUnit = DistanceInDisplayUnit
                            End If
                        Next
                    Next
                    For Each PolygonPart As MultiPoint In Polygon.Parts
                        For Each FirstPolygonPoint As PointShape In PolygonPart.Points
                            DistanceInDisplayUnit = FirstPolygonPoint.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceTypes.Shortest)
                            If DistanceInDisplayUnit < MinDistanceInDisplayUnit Then
                                MinDistanceInDisplayUnit = DistanceInDisplayUnit
                            End If
                        Next
                    Next
                    ' The longest distance takes the largest value over all vertex pairs. For unit
                    ' squares at x 0–1 and x 3–4 on the same rows, a pair such as (0,0)–(4,1)
                    ' gives √17 in planar units.
                    If DistanceType = DistanceTypes.Longest Then
                        For Each SecondPolygonPart As MultiPoint In Polygon.Parts
                            For Each CurrentPoint As PointShape In SecondPolygonPart.Points
                                For Each CurrentMultiPoint As MultiPoint In Me.Parts
                                    For Each FirstPolygonPoint As PointShape In CurrentMultiPoint.Points
                                        Dim CurrentMaxDistanceInDisplayUnit As Double = FirstPolygonPoint.DistanceTo(CurrentPoint, ShapesUnit, DisplayUnit, DistanceTypes.Longest)
                                        If CurrentMaxDistanceInDisplayUnit > MaxDistanceInDisplayUnit Then
                                            MaxDistanceInDisplayUnit = CurrentMaxDistanceInDisplayUnit
                                        End If
                                    Next
                                Next
                            Next
                        Next
                    End If
                End If
                If DistanceType = DistanceTypes.Shortest Then
                    Return MinDistanceInDisplayUnit
                ElseIf DistanceType = DistanceTypes.Longest Then
                    Return MaxDistanceInDisplayUnit
                End If
            End Get
        End Property

        Private ReadOnly Property DistanceToStraightRectangle(ByVal StraightRectangle As StraightRectangle, _
                        ByVal ShapesUnit As MapLengthUnits, ByVal DisplayUnit As MapLengthUnits, _
                        ByVal DistanceType As DistanceTypes) As Double
            Get
                ' Measures against the rectangle's polygon form through the public DistanceTo, so
                ' the Polygon path handles it.
                Return Me.DistanceTo(StraightRectangle.ToPolygon(), ShapesUnit, DisplayUnit, DistanceType)
            End Get
        End Property

        ''' <summary>
        ''' For each edge, measures from the edge point nearest the ellipse envelope's centre to an
        ''' ellipse point chosen by the shortest-distance or longest-distance helper. It keeps the
        ''' minimum or maximum of these distances. Containment gives 0 for both kinds, but an
        ''' intersection gives 0 only for Shortest; for Longest the edge scan runs.
        ''' </summary>
        Private ReadOnly Property DistanceToEllipse(ByVal Ellipse As Ellipse, ByVal ShapesUnit As MapLengthUnits, _
                       ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                Dim MinDistance, CurrentMaxDistance As Double
                Dim CenterPointShape As PointShape = Ellipse.Envelope.Center
                Dim StartPoint As PointShape
                Dim EndPoint As PointShape
                Dim PartCount As Integer
                If Me.ContainsEllipse(Ellipse) Then
                    MinDistance = 0
                ElseIf (Me.Intersects(Ellipse) Or Me.ContainsEllipse(Ellipse)) And DistanceType = DistanceTypes.Shortest Then
                    MinDistance = 0
                Else
                    For Each CurrentMultiPoint As MultiPoint In Me.mParts
                        For i As Integer = 0 To CurrentMultiPoint.Points.Count - 1
                            If i < CurrentMultiPoint.Points.Count - 1 Then
                                StartPoint = CurrentMultiPoint.Points(i)
                                EndPoint = CurrentMultiPoint.Points(i + 1)
                            Else
                                StartPoint = CurrentMultiPoint.Points(i)
                                EndPoint = CurrentMultiPoint.Points(0)
                            End If
                            Dim NearestPointShape As PointShape = _
                                MapGeometry.GetNearestPointShapeFromPointShapeToLineSegment(StartPoint, _
                                    EndPoint, CenterPointShape)
                            Dim PointShapeFromShortestDistancePointShapeEllipse As PointShape
                            If DistanceType = DistanceTypes.Shortest Then
                                PointShapeFromShortestDistancePointShapeEllipse = _
                                    MapGeometry.GetPointShapeFromShortestDistancePointShapeEllipse _
                                        (Ellipse, NearestPointShape, ShapesUnit)
                            Else
                                PointShapeFromShortestDistancePointShapeEllipse = _
                                    MapGeometry.GetPointShapeFromLongestDistancePointShapeEllipse _
                                    (Ellipse, NearestPointShape, ShapesUnit)
                            End If
                            ' If it return nothing it means that the linesegment does not intersect the ellipse
                            If PointShapeFromShortestDistancePointShapeEllipse IsNot Nothing Then
                                ' The distance between the two points is requested as Shortest in
                                ' both cases. DistanceType only chooses which ellipse point is
                                ' used and whether the minimum or the maximum is kept.
                                CurrentMaxDistance = PointShapeFromShortestDistancePointShapeEllipse.DistanceTo _
                                    (NearestPointShape, ShapesUnit, DisplayUnit, DistanceTypes.Shortest)
                                ' The first distance, from the first edge of the first ring, seeds
                                ' the running value. When DistanceType is Longest, MinDistance
                                ' holds the maximum despite its name.
                                If i = 0 And PartCount = 0 Then
                                    MinDistance = CurrentMaxDistance
                                End If
                                If DistanceType = DistanceTypes.Shortest Then
                                    If CurrentMaxDistance < MinDistance Then
                                        MinDistance = CurrentMaxDistance
                                    End If
                                Else
                                    If CurrentMaxDistance > MinDistance Then
                                        MinDistance = CurrentMaxDistance
                                    End If
                                End If
                            End If
                        Next
                        PartCount = PartCount + 1
                    Next
                End If
                Return MinDistance
            End Get
        End Property

        Private ReadOnly Property DistanceToMultiLine(ByVal MultiLine As MultiLine, ByVal ShapesUnit As MapLengthUnits, _
                       ByVal DisplayUnit As MapLengthUnits, ByVal DistanceType As DistanceTypes) As Double
            Get
                ' With no lines the property returns 0, the default Double. Shortest keeps the
                ' smallest line distance and Longest the largest, each line measuring itself
                ' against this polygon. Any other DistanceType returns 0.
                If MultiLine.Lines.Count > 0 Then
                    Dim DistanceForSpecificShape, Distance As Double
                    Select Case DistanceType
                        Case DistanceTypes.Shortest
                            DistanceForSpecificShape = MultiLine.Lines(0).DistanceTo _
                                (Me, ShapesUnit, DisplayUnit, DistanceType)
                            For Each CurrentLine As LineShape In MultiLine.Lines
                                Distance = CurrentLine.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                                If Distance < DistanceForSpecificShape Then
                                    DistanceForSpecificShape = Distance
                                End If
                            Next
                        Case DistanceTypes.Longest
                            DistanceForSpecificShape = MultiLine.Lines(0).DistanceTo _
                           (Me, ShapesUnit, DisplayUnit, DistanceType)
                            For Each CurrentLine As LineShape In MultiLine.Lines
                                Distance = CurrentLine.DistanceTo(Me, ShapesUnit, DisplayUnit, DistanceType)
                                If Distance > DistanceForSpecificShape Then
                                    DistanceForSpecificShape = Distance
                                End If
                            Next
                    End Select
                    Return DistanceForSpecificShape
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns this object rotated by the given angle around the given objects center
        ''' </summary>
        ''' <param name="PivotPointShape">the PointShape around which this object is to be rotated</param>
        ''' <param name="DegreeAngle">number of degrees by which this object is rotated</param>
        Public Sub Rotate(ByVal PivotPointShape As PointShape, ByVal DegreeAngle As Single)
            ' Rotates every ring about the pivot by DegreeAngle converted to radians.
            ' MapGeometry.RotatePoints supplies the new coordinates, which are written back by
            ' index into the points already in each ring rather than replacing the list. This
            ' relies on the rotated list keeping the same count and order.
            Dim RadianAngle As Double = Conversion.DegreesToRadians(DegreeAngle)
            Dim NewMultiPoint As MultiPoint
            For Each Part As MultiPoint In mParts
                NewMultiPoint = New MultiPoint
                NewMultiPoint.Points = MapGeometry.RotatePoints(Part.Points, PivotPointShape, RadianAngle)
                Dim i As Integer = 0
                For Each CurrentPoint As PointShape In Part.Points
                    CurrentPoint.X = NewMultiPoint.Points(i).X
                    CurrentPoint.Y = NewMultiPoint.Points(i).Y
                    i = i + 1
                Next
            Next
        End Sub

        ''' <summary>
        ''' scales this object up by the given percentage
        ''' </summary>
        ''' <param name="Percentage">percentage by which this object is scales up</param>
        Public Overrides Sub ScaleUp(ByVal Percentage As Single)
            ' A percentage p gives the factor 1 + p/100, so 10 gives 1.1 and 100 doubles each
            ' point's distance from the centre.
            Dim PercentageMultiplicator As Single = 1 + Percentage / 100
            Scale(PercentageMultiplicator)
        End Sub

        ''' <summary>
        ''' Scales this object down by the given percentage
        ''' </summary>
        ''' <param name="Percentage">Percentage by which this object is scales down</param>
        Public Overrides Sub ScaleDown(ByVal Percentage As Single)
            ' A percentage p gives the factor 1 − p/100, so 10 gives 0.9. A value of 100 gives 0
            ' and collapses every point onto the centre, and values above 100 give a negative
            ' factor that mirrors the shape through the centre.
            Dim PercentageMultiplicator As Single = 1 - Percentage / 100
            Scale(PercentageMultiplicator)
        End Sub

        ''' <summary>
        ''' Scales the object by the given positive multiplying factor 
        ''' by which All points of the object will be multiplied
        ''' </summary>
        ''' <param name="Multiplicator">Multiplicator value</param>
        Private Sub Scale(ByVal Multiplicator As Single)
            ' The centre is the mean of all vertices of all rings, holes included, and each point
            ' moves along its line from that centre by the factor. With no points the mean is NaN,
            ' but no point is touched.
            Dim PointsAvarageX, PointsAvarageY As Double
            Dim i As Integer
            Dim PointsCount As Integer
            For Each CurrentMultiPoint As MultiPoint In mParts
                i = CurrentMultiPoint.Points.Count
                PointsCount = PointsCount + i
                For j As Integer = 0 To i - 1
                    PointsAvarageX = PointsAvarageX + CurrentMultiPoint.Points(j).X
                    PointsAvarageY = PointsAvarageY + CurrentMultiPoint.Points(j).Y
                Next
            Next
            PointsAvarageX = PointsAvarageX / PointsCount
            PointsAvarageY = PointsAvarageY / PointsCount
            For Each CurrentMultiPoint As MultiPoint In mParts
                i = CurrentMultiPoint.Points.Count
                For j As Integer = 0 To i - 1
                    ' For the square (0,0),(2,0),(2,2),(0,2) the mean is (1,1), and a factor of
                    ' 1.1 moves (2,2) to ((2−1)×1.1+1, (2−1)×1.1+1) = (2.1, 2.1).
                    Dim XValue As Double = ((CurrentMultiPoint.Points(j).X - PointsAvarageX) * Multiplicator) _
                        + PointsAvarageX
                    Dim YValue As Double = ((CurrentMultiPoint.Points(j).Y - PointsAvarageY) * Multiplicator) _
                        + PointsAvarageY
                    CurrentMultiPoint.Points(j).X = XValue
                    CurrentMultiPoint.Points(j).Y = YValue
                Next
            Next
        End Sub

        ' <summary>
        ' Translates (Moves) the BaseShape along two axes, X and Y by the given Offset Difference value 
        ' BaseShape may be translated to negative values of Offsets
        ' </summary>
        ' <param name="XOffsetDistance">X-Axis translation amount</param>
        ' <param name="YOffsetDistance">Y-Axis translation amount</param>
        ' <param name="ShapeUnit">Unit of Shape Overse which the translation takes place</param>
        ' <param name="DistanceUnit">Unit of Translation values</param>
        Public Overrides Sub Translate(ByVal XOffsetDistance As Double, ByVal YOffsetDistance As Double, _
             ByVal ShapeUnit As MapLengthUnits, ByVal DistanceUnit As MapLengthUnits)
            ' Moves each ring on its own: the ring's vertex mean goes to a target position and
            ' every vertex keeps its offset from that mean. For planar units, or a decimal-degree
            ' distance on a decimal-degree shape, this equals adding the offsets to every vertex.
            ' With a length distance on a decimal-degree shape, the degree shift is worked out at
            ' each ring's own mean, so rings at different positions can move by different degree
            ' amounts.
            Dim PointsAvarageX, PointsAvarageY As Double
            Dim XValues, YValues As Double
            Dim XOffsetValue, YOffsetValue As Double
            Dim XNewValue, YNewValue As Double
            Dim i As Integer
            Dim PointsCount As Integer
            For Each CurrentMultiPoint As MultiPoint In mParts
                ' A ring with no points gives a NaN mean but has no vertices to move.
                PointsCount = CurrentMultiPoint.Points.Count
                XValues = 0 : YValues = 0
                For i = 0 To PointsCount - 1
                    XValues = XValues + CurrentMultiPoint.Points(i).X
                    YValues = YValues + CurrentMultiPoint.Points(i).Y
                Next
                PointsAvarageX = XValues / PointsCount
                PointsAvarageY = YValues / PointsCount
                If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                    XOffsetValue = PointsAvarageX + Conversion.ConvertMeasureUnits(XOffsetDistance, _
                                        DistanceUnit, ShapeUnit)
                    YOffsetValue = PointsAvarageY + Conversion.ConvertMeasureUnits(YOffsetDistance, _
                        DistanceUnit, ShapeUnit)
                Else
                    ' Distance offsets become longitude and latitude differences. The longitude
                    ' difference is computed with the ring's mean Y, and the latitude difference
                    ' with its mean X.
                    If Not DistanceUnit = MapLengthUnits.DecimalDegrees Then
                        Dim LongitudeDifference As Double = DecimalDegrees.GetLongitudeDifferenceFromDistance(XOffsetDistance, _
                        DistanceUnit, PointsAvarageY)
                        Dim LatitudeDifference As Double = DecimalDegrees.GetLatitudeDifferenceFromDistance(YOffsetDistance, _
                           DistanceUnit, PointsAvarageX)
                        XOffsetValue = PointsAvarageX + LongitudeDifference
                        YOffsetValue = PointsAvarageY + LatitudeDifference
                    Else
                        XOffsetValue = PointsAvarageX + XOffsetDistance
                        YOffsetValue = PointsAvarageY + YOffsetDistance
                    End If
                End If
                For i = 0 To CurrentMultiPoint.Points.Count - 1
                    ' Adding (point − mean) to (mean + shift) gives point + shift, so the ring's
                    ' shape is unchanged. A shift of (3, −1) moves the vertex (2,5) to (5,4).
                    XNewValue = XOffsetValue + (CurrentMultiPoint.Points(i).X - PointsAvarageX)
                    YNewValue = YOffsetValue + (CurrentMultiPoint.Points(i).Y - PointsAvarageY)
                    CurrentMultiPoint.Points(i).X = XNewValue
                    CurrentMultiPoint.Points(i).Y = YNewValue
                Next
            Next
        End Sub

        ''' <summary>
        ''' Translates (Moves) the BaseShape along the given degree angle (measured clockwisely from North)
        ''' for the given distance 
        ''' BaseShape may be translated to negative directions
        ''' </summary>
        ''' <param name="Distance">Translation distance</param>        
        ''' <param name="ShapeUnit">Unit of Shape Overse which the translation takes place</param>
        ''' <param name="DistanceUnit">Unit of Translation values</param>
        ''' <param name="Degree">Degree Of translation whose measurement started from North clock wisely</param>
        Public Overrides Sub Translate(ByVal Distance As Double, ByVal ShapeUnit As MapLengthUnits, _
                ByVal DistanceUnit As MapLengthUnits, ByVal Degree As Double)
            ' Works per ring: it finds where the ring's vertex mean lands after moving Distance
            ' along the bearing Degree, then adds that same displacement to every vertex of the
            ' ring.
            Dim PointsAvarageX, PointsAvarageY As Double
            Dim XValues, YValues As Double
            Dim Result As PointShape
            Dim ResultDistance As Double
            Dim XOffsetValue, YOffsetValue As Double
            Dim i As Integer
            Dim PointsCount As Integer
            Dim XDistance, YDistance As Double
            For Each CurrentMultiPoint As MultiPoint In mParts
                PointsCount = CurrentMultiPoint.Points.Count
                XValues = 0 : YValues = 0
                For i = 0 To PointsCount - 1
                    XValues = XValues + CurrentMultiPoint.Points(i).X
                    YValues = YValues + CurrentMultiPoint.Points(i).Y
                Next
                PointsAvarageX = XValues / PointsCount
                PointsAvarageY = YValues / PointsCount
                Dim CenterPoint As New PointShape(PointsAvarageX, PointsAvarageY)
                If ShapeUnit <> MapLengthUnits.DecimalDegrees Then
                    ' For planar shapes the distance is converted to the shape unit, and the
                    ' destination comes from planar geometry around the ring mean.
                    ResultDistance = Conversion.ConvertMeasureUnits(Distance, DistanceUnit, ShapeUnit)
                    Result = MapGeometry.GetPointShapeFromDistanceAndDegree(CenterPoint, _
                                                                ResultDistance, CSng(Degree))
                Else
                    ' With a length distance on a decimal-degree shape, the helpers return the
                    ' destination's latitude and longitude. These are held in XDistance and
                    ' YDistance respectively and swapped when the point is built, so X gets the
                    ' longitude result and Y the latitude result.
                    If Not DistanceUnit = MapLengthUnits.DecimalDegrees Then
                        XDistance = DecimalDegrees.GetLatitudeFromDistanceAndDegree(CenterPoint.X, _
                                                CenterPoint.Y, Distance, DistanceUnit, Degree)
                        YDistance = DecimalDegrees.GetLongitudeFromDistanceAndDegree(CenterPoint.X, _
                            CenterPoint.Y, Distance, DistanceUnit, Degree)
                        Result = New PointShape(YDistance, XDistance)
                    Else
                        Result = MapGeometry.GetPointShapeFromDistanceAndDegree(CenterPoint, _
                                                    Distance, CSng(Degree))
                    End If
                End If
                ' The displacement is the destination minus the mean, so all vertices of the ring
                ' move by the same amount.
                XOffsetValue = Result.X - PointsAvarageX
                YOffsetValue = Result.Y - PointsAvarageY
                For j As Integer = 0 To CurrentMultiPoint.Points.Count - 1
                    CurrentMultiPoint.Points(j).X = CurrentMultiPoint.Points(j).X + XOffsetValue
                    CurrentMultiPoint.Points(j).Y = CurrentMultiPoint.Points(j).Y + YOffsetValue
                Next
            Next
        End Sub

        ''' <summary>
        ''' Returns the crossing points between this polygon and a given BaseAreaShape
        ''' </summary>
        ''' <param name="BaseAreaShape">shape of which the crossing point with this polygon is calculated</param>
        ''' <returns>Multipoint having all crossing points</returns>
        Public Overrides Function GetCrossings(ByVal BaseAreaShape As BaseAreaShape) As MapSuite.Geometry.MultiPoint
            ' Dispatches on the runtime type; a shape of any other type returns Nothing.
            If TypeOf BaseAreaShape Is Polygon Then
                Return GetCrossingsPolygon(CType(BaseAreaShape, Polygon))
            ElseIf TypeOf BaseAreaShape Is Ellipse Then
                Return GetCrossingsEllipse(CType(BaseAreaShape, Ellipse))
            ElseIf TypeOf BaseAreaShape Is StraightRectangle Then
                Return GetCrossingsStraightRectangle(CType(BaseAreaShape, StraightRectangle))
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function GetCrossings(ByVal BaseLineShape As BaseLineShape) As MultiPoint
            ' Line shapes compute their own crossings against this polygon, and any other line
            ' type returns Nothing.
            If TypeOf BaseLineShape Is LineShape Then
                Return CType(BaseLineShape, LineShape).GetCrossings(Me)
            ElseIf TypeOf BaseLineShape Is MultiLine Then
                Return CType(BaseLineShape, MultiLine).GetCrossings(Me)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Tests every edge of every ring of this polygon against every edge of every ring of the
        ''' other, closing edges included. It collects each intersection point that MapGeometry
        ''' reports; a pair with no intersection returns Nothing and is skipped. The work grows with
        ''' the product of the two edge counts, and an empty MultiPoint means no crossings were
        ''' found.
        ''' </summary>
        Private Function GetCrossingsPolygon(ByVal Polygon As Polygon) As MultiPoint
            Dim FirstPolygonPart, SecondPolygonPart As MultiPoint
            Dim CrossingMultipPoint As MultiPoint = New MultiPoint
            Dim IntersectionPoint As PointShape
            Dim FirstPolygonFistPoint, FirstPolygonSecondPoint As PointShape
            Dim SecondPolygonFistPoint, SecondPolygonSecondPoint As PointShape
            For Each FirstPolygonPart In Me.Parts
                For i As Integer = 0 To FirstPolygonPart.Points.Count - 1
                    If i < FirstPolygonPart.Points.Count - 1 Then
                        FirstPolygonFistPoint = FirstPolygonPart.Points(i)
                        FirstPolygonSecondPoint = FirstPolygonPart.Points(i + 1)
                    Else
                        FirstPolygonFistPoint = FirstPolygonPart.Points(i)
                        FirstPolygonSecondPoint = FirstPolygonPart.Points(0)
                    End If
                    For Each SecondPolygonPart In Polygon.Parts
                        For j As Integer = 0 To SecondPolygonPart.Points.Count - 1
                            If j < SecondPolygonPart.Points.Count - 1 Then
                                SecondPolygonFistPoint = SecondPolygonPart.Points(j)
                                SecondPolygonSecondPoint = SecondPolygonPart.Points(j + 1)
                            Else
                                SecondPolygonFistPoint = SecondPolygonPart.Points(j)
                                SecondPolygonSecondPoint = SecondPolygonPart.Points(0)
                            End If
                            IntersectionPoint = Nothing
                            IntersectionPoint = MapGeometry.GetPointShapeFromLineSegmentIntersection(FirstPolygonFistPoint, _
                                                    FirstPolygonSecondPoint, SecondPolygonFistPoint, SecondPolygonSecondPoint)
                            If IntersectionPoint IsNot Nothing Then
                                CrossingMultipPoint.Points.Add(IntersectionPoint)
                            End If
                        Next
                    Next
                Next
            Next
            Return CrossingMultipPoint
        End Function

        Private Function GetCrossingsEllipse(ByVal Ellipse As Ellipse) As MultiPoint
            ' The ellipse computes its crossings against this polygon.
            Return Ellipse.GetCrossings(Me)
        End Function

        Private Function GetCrossingsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As MultiPoint
            ' Crossings with a rectangle are the crossings with its polygon form.
            Return Me.GetCrossingsPolygon(StraightRectangle.ToPolygon())
        End Function

        Public Overrides Function Intersects(ByVal AreaShape As BaseAreaShape) As Boolean
            ' Dispatches on the runtime type. Any other type falls through without a Return, so
            ' the result is False, the default Boolean.
            If TypeOf AreaShape Is Polygon Then
                Return IntersectsPolygon(CType(AreaShape, Polygon))
            ElseIf TypeOf AreaShape Is Ellipse Then
                Return IntersectsEllipse(CType(AreaShape, Ellipse))
            ElseIf TypeOf AreaShape Is StraightRectangle Then
                Return IntersectsStraightRectangle(CType(AreaShape, StraightRectangle))
            End If
        End Function

        Public Overrides Function Intersects(ByVal BaseLineShape As BaseLineShape) As Boolean
            ' Same dispatch for line shapes; any other type gives False by default.
            If TypeOf BaseLineShape Is LineShape Then
                Return Me.IntersectsLineShape(CType(BaseLineShape, LineShape))
            ElseIf TypeOf BaseLineShape Is MultiLine Then
                Return Me.IntersectsMultiLine(CType(BaseLineShape, MultiLine))
            End If
        End Function

        ''' <summary>
        ''' Returns True as soon as any segment of the open line crosses any ring edge, closing
        ''' edges included. A line lying wholly inside or wholly outside without meeting the
        ''' boundary gives False. The flag is checked after each loop, so one hit ends all three
        ''' loops.
        ''' </summary>
        Private Function IntersectsLineShape(ByVal LineShape As LineShape) As Boolean
            Dim IsIntersect As Boolean
            Dim PolygonPointsCount, FirstStartPointIndex, SecondStartPointIndex As Integer
            Dim FirstStartPoint, FirstEndPoint As PointShape
            ' First part -> Intersection of boundary lines with LineSegment
            For Each CurrentMultiPoint As MultiPoint In mParts
                PolygonPointsCount = CurrentMultiPoint.Points.Count
                For FirstStartPointIndex = 0 To LineShape.Points.Count - 2
                    FirstStartPoint = LineShape.Points(FirstStartPointIndex)
                    FirstEndPoint = LineShape.Points(FirstStartPointIndex + 1)
                    For SecondStartPointIndex = 0 To PolygonPointsCount - 1
                        If SecondStartPointIndex < PolygonPointsCount - 1 Then
                            IsIntersect = _
                             MapGeometry.DoesLineSegmentIntersectLineSegment( _
                                FirstStartPoint, _
                                FirstEndPoint, _
                                CurrentMultiPoint.Points(SecondStartPointIndex), _
                                CurrentMultiPoint.Points.Item(SecondStartPointIndex + 1))
                        Else
                            IsIntersect = _
                                MapGeometry.DoesLineSegmentIntersectLineSegment( _
                                FirstStartPoint, _
                                FirstEndPoint, _
                                CurrentMultiPoint.Points.Item(0), _
                                CurrentMultiPoint.Points(SecondStartPointIndex))
                        End If
                        If IsIntersect Then
                            Exit For
                        End If
                    Next
                    If IsIntersect Then
                        Exit For
                    End If
                Next
                If IsIntersect Then
                    Exit For
                End If
            Next
            Return IsIntersect
        End Function

        ''' <summary>
        ''' Returns True on the first line that crosses the boundary. If none does, or there are no
        ''' lines, the function ends without a Return and gives False.
        ''' </summary>
        Private Function IntersectsMultiLine(ByVal MultiLine As MultiLine) As Boolean
            For Each CurrentLine As LineShape In MultiLine.Lines
                If Me.Intersects(CurrentLine) Then
                    Return True
                End If
            Next
        End Function

        ''' <summary>
        ''' determines whether this polygon is intersected by the given Multipoint
        ''' </summary>
        ''' <param name="MultiPoint">Multipoint object which may intersect the polygon</param>
        Public Overrides Function Intersects(ByVal MultiPoint As MultiPoint) As Boolean
            ' Here intersection means the points fall on both sides of the boundary: the result is
            ' True only when some, but not all, points are inside. With three points, one inside
            ' gives True, while three inside or none inside give False. An empty MultiPoint gives
            ' False.
            Dim Count As Integer
            For Each CurrentPointShape As PointShape In MultiPoint.Points
                If MapGeometry.DoesPolygonContainsPointShape(Me, CurrentPointShape) Then
                    Count = Count + 1
                End If
            Next
            Dim Intersected As Boolean
            If Count > 0 And Count < MultiPoint.Points.Count Then
                Intersected = True
            End If
            Return Intersected
        End Function

        ''' <summary>
        ''' Returns the MultiLine form of this polygon object
        ''' </summary>
        Public Function ToMultiLine() As MultiLine
            ' Builds a closed line from each ring by copying every point into a new PointShape and
            ' appending a copy of the first point, so a four-point ring becomes a five-point line.
            ' Each ring needs at least one point.
            Dim ConvertedMultiLine As New MultiLine
            For Each CurrentMultiPoint As MultiPoint In Me.Parts
                Dim CurrentLineShape As New LineShape
                For Each CurrentPointShape As PointShape In CurrentMultiPoint.Points
                    Dim Point As New PointShape(CurrentPointShape.X, CurrentPointShape.Y)
                    CurrentLineShape.Points.Add(Point)
                Next
                Dim FirstPoint As New PointShape(CurrentMultiPoint.Points(0).X, CurrentMultiPoint.Points(0).Y)
                CurrentLineShape.Points.Add(FirstPoint)
                ConvertedMultiLine.Lines.Add(CurrentLineShape)
            Next
            Return ConvertedMultiLine
        End Function

        ''' <summary>
        ''' checks intersection of lines which DOES NOT include the starting and ending points of linesegments
        ''' </summary>
        Friend Function IntersectsPolygonExclusive(ByVal Polygon As Polygon) As Boolean
            ' Uses the same loop structure as IntersectsPolygon but calls the exclusive segment
            ' test, so contact only at segment end points does not count. ContainsPolygonWithEdges
            ' relies on this to accept an inner polygon whose edges meet this boundary only at
            ' their end points.
            Dim IsIntersect As Boolean
            Dim FirstPolygonPointsCount, SecondPolygonPointsCount, FirstPointIndex, SecondPointIndex As Integer
            Dim FirstStartPoint, FirstEndPoint, SecondStartPoint, SecondEndPoint As PointShape
            'First part -> Intersection of boundary lines with LineSegment
            For Each CurrentMultiPoint As MultiPoint In mParts
                FirstPolygonPointsCount = CurrentMultiPoint.Points.Count
                For FirstPointIndex = 0 To FirstPolygonPointsCount - 1
                    If FirstPointIndex < FirstPolygonPointsCount - 1 Then
                        FirstStartPoint = CurrentMultiPoint.Points(FirstPointIndex)
                        FirstEndPoint = CurrentMultiPoint.Points(FirstPointIndex + 1)
                    Else
                        FirstStartPoint = CurrentMultiPoint.Points(FirstPointIndex)
                        FirstEndPoint = CurrentMultiPoint.Points(0)
                    End If
                    For Each PolygonMultiPoint As MultiPoint In Polygon.Parts
                        SecondPolygonPointsCount = PolygonMultiPoint.Points.Count
                        For SecondPointIndex = 0 To PolygonMultiPoint.Points.Count - 1
                            If SecondPointIndex < SecondPolygonPointsCount - 1 Then
                                SecondStartPoint = PolygonMultiPoint.Points(SecondPointIndex)
                                SecondEndPoint = PolygonMultiPoint.Points(SecondPointIndex + 1)
                            Else
                                SecondStartPoint = PolygonMultiPoint.Points(SecondPointIndex)
                                SecondEndPoint = PolygonMultiPoint.Points(0)
                            End If
                            IsIntersect = MapGeometry.DoesLineSegmentIntersectLineSegmentExclusive(FirstStartPoint, _
                                FirstEndPoint, SecondStartPoint, SecondEndPoint)
                            If IsIntersect Then
                                'Intersection found so it is Intersected.Notifying other loops to be closed
                                Exit For
                            End If
                        Next
                        If IsIntersect Then
                            Exit For
                        End If
                    Next
                    If IsIntersect Then
                        Exit For
                    End If
                Next
                If IsIntersect Then
                    Exit For
                End If
            Next
            Return IsIntersect
        End Function

        ''' <summary>
        ''' Inclusive version: every edge of this polygon, closing edges included, is tested against
        ''' every edge of the other. The first reported intersection ends all four loops through the
        ''' flag checks. ContainsPolygon and the distance and closest-point helpers use this test.
        ''' </summary>
        Private Function IntersectsPolygon(ByVal Polygon As Polygon) As Boolean
            Dim IsIntersect As Boolean
            Dim FirstPolygonPointsCount, SecondPolygonPointsCount, FirstPointIndex, SecondPointIndex As Integer
            Dim FirstStartPoint, FirstEndPoint, SecondStartPoint, SecondEndPoint As PointShape
            'First part -> Intersection of boundary lines with LineSegment
            For Each CurrentMultiPoint As MultiPoint In mParts
                FirstPolygonPointsCount = CurrentMultiPoint.Points.Count
                For FirstPointIndex = 0 To FirstPolygonPointsCount - 1
                    If FirstPointIndex < FirstPolygonPointsCount - 1 Then
                        FirstStartPoint = CurrentMultiPoint.Points(FirstPointIndex)
                        FirstEndPoint = CurrentMultiPoint.Points(FirstPointIndex + 1)
                    Else
                        FirstStartPoint = CurrentMultiPoint.Points(FirstPointIndex)
                        FirstEndPoint = CurrentMultiPoint.Points(0)
                    End If
                    For Each PolygonMultiPoint As MultiPoint In Polygon.Parts
                        SecondPolygonPointsCount = PolygonMultiPoint.Points.Count
                        For SecondPointIndex = 0 To PolygonMultiPoint.Points.Count - 1
                            If SecondPointIndex < SecondPolygonPointsCount - 1 Then
                                SecondStartPoint = PolygonMultiPoint.Points(SecondPointIndex)
                                SecondEndPoint = PolygonMultiPoint.Points(SecondPointIndex + 1)
                            Else
                                SecondStartPoint = PolygonMultiPoint.Points(SecondPointIndex)
                                SecondEndPoint = PolygonMultiPoint.Points(0)
                            End If
                            IsIntersect = MapGeometry.DoesLineSegmentIntersectLineSegment(FirstStartPoint, _
                                FirstEndPoint, SecondStartPoint, SecondEndPoint)
                            If IsIntersect Then
                                'Intersection found so it is Intersected.Notifying other loops to be closed
                                Exit For
                            End If
                        Next
                        If IsIntersect Then
                            Exit For
                        End If
                    Next
                    If IsIntersect Then
                        Exit For
                    End If
                Next
                If IsIntersect Then
                    Exit For
                End If
            Next
            Return IsIntersect
        End Function

        ''' <summary>
        ''' Returns whether this polygon is self intersected
        ''' </summary>
        Friend ReadOnly Property SelfIntersecting() As Boolean
            Get
                ' Checks for crossings in two stages. First, MultiLine's own test runs on the
                ' closed-line form from ToMultiLine. Only if that finds none, each edge of each
                ' ring is compared with the later, non-neighbouring edges of the same ring, using
                ' the completely-intersects test. The second stage compares a ring only with
                ' itself.
                Dim IsSelfIntersecting As Boolean
                Dim FirstPolygonPointsCount As Integer
                Dim FirstPointIndex, SecondPointIndex As Integer
                Dim FirstStartPoint, FirstEndPoint, SecondStartPoint, SecondEndPoint As PointShape
                Dim FirstPolygonPart As MultiPoint
                Dim LinedPolygon As MultiLine = ToMultiLine()
                If LinedPolygon.SelfIntersecting Then
                    IsSelfIntersecting = True
                End If
                If Not IsSelfIntersecting Then
                    For Each FirstPolygonPart In Me.Parts
                        FirstPolygonPointsCount = FirstPolygonPart.Points.Count
                        For FirstPointIndex = 0 To FirstPolygonPointsCount - 2
                            FirstStartPoint = FirstPolygonPart.Points(FirstPointIndex)
                            FirstEndPoint = FirstPolygonPart.Points(FirstPointIndex + 1)
                            ' Find Intersection with the second boundary line, supposing it starts from the next
                            'second boundary line
                            For SecondPointIndex = FirstPointIndex + 2 To FirstPolygonPointsCount - 1
                                ' When the second edge starts at the last vertex, it is the
                                ' closing edge back to vertex 0. For a four-point ring, edge 0–1
                                ' is compared with 2–3 and 3–0, and edge 1–2 with 3–0.
                                If SecondPointIndex <= FirstPolygonPointsCount - 2 Then
                                    SecondStartPoint = FirstPolygonPart.Points(SecondPointIndex)
                                    SecondEndPoint = FirstPolygonPart.Points(SecondPointIndex + 1)
                                Else
                                    SecondStartPoint = FirstPolygonPart.Points(SecondPointIndex)
                                    SecondEndPoint = FirstPolygonPart.Points(0)
                                End If
                                If MapGeometry.DoesLineSegmentCompletelyIntersectLineSegment(FirstStartPoint, _
                                                                FirstEndPoint, SecondStartPoint, SecondEndPoint) Then
                                    IsSelfIntersecting = True
                                    Exit For
                                End If
                            Next
                            If IsSelfIntersecting Then
                                Exit For
                            End If
                        Next
                        If IsSelfIntersecting Then
                            Exit For
                        End If
                    Next
                End If
                Return IsSelfIntersecting
            End Get
        End Property

        ''' <summary>
        ''' Returns True when MapGeometry reports any ring edge, closing edges included, as
        ''' intersecting the ellipse. The flag ends both loops at the first hit.
        ''' </summary>
        Private Function IntersectsEllipse(ByVal Ellipse As Ellipse) As Boolean
            Dim FirstPolygonPointsCount, PolygonPointIndex As Integer
            Dim FirstStartPoint, FirstEndPoint As PointShape
            Dim IsIntersect As Boolean
            For Each CurrentMultiPoint As MultiPoint In Me.mParts
                FirstPolygonPointsCount = CurrentMultiPoint.Points.Count
                For PolygonPointIndex = 0 To FirstPolygonPointsCount - 1
                    If PolygonPointIndex < FirstPolygonPointsCount - 1 Then
                        FirstStartPoint = CurrentMultiPoint.Points(PolygonPointIndex)
                        FirstEndPoint = CurrentMultiPoint.Points(PolygonPointIndex + 1)
                    Else
                        FirstStartPoint = CurrentMultiPoint.Points(PolygonPointIndex)
                        FirstEndPoint = CurrentMultiPoint.Points(0)
                    End If
                    IsIntersect = MapGeometry.DoesLineSegmentIntersectEllipse(Ellipse, _
                            FirstStartPoint, FirstEndPoint)
                    If IsIntersect Then
                        Exit For
                    End If
                Next
                If IsIntersect Then
                    Exit For
                End If
            Next
            Return IsIntersect
        End Function

        Private Function IntersectsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As Boolean
            ' Asks the rectangle's polygon form whether it intersects this polygon, which runs the
            ' polygon-to-polygon edge test from that side.
            Return StraightRectangle.ToPolygon().Intersects(Me)
        End Function

        ''' <summary>
        ''' Returns whether this polygon geometrically contains the given BaseShape
        ''' </summary>
        ''' <param name="BaseShape">BaseShape which is checked to be contained in this polygon</param>
        ''' <returns>true if it is contained and false if it is not</returns>
        Public Overrides Function Contains(ByVal BaseShape As BaseShape) As Boolean
            ' Dispatches on the runtime type. Any other type falls through without a Return and
            ' gives False.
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

        ''' <summary>
        ''' Requires every vertex of the other polygon to be inside this one, returning at the first
        ''' vertex outside. After that, any edge intersection reported by the inclusive test rules
        ''' out containment.
        ''' </summary>
        Private Function ContainsPolygon(ByVal Polygon As Polygon) As Boolean
            Dim IsContained As Boolean
            For Each CurrentMultiPoint As MultiPoint In Polygon.Parts
                For Each CurrentPoint As PointShape In CurrentMultiPoint.Points
                    IsContained = Me.ContainsPointShape(CurrentPoint)
                    If IsContained = False Then
                        Return False
                    End If
                Next
            Next
            If Me.IntersectsPolygon(Polygon) Then
                Return False
            Else
                Return True
            End If
        End Function

        Friend Function ContainsPolygonWithEdges(ByVal Polygon As Polygon) As Boolean
            Dim IsContained As Boolean
            For Each CurrentMultiPoint As MultiPoint In Polygon.Parts
                For Each CurrentPoint As PointShape In CurrentMultiPoint.Points
                    IsContained = Me.ContainsPointShape(CurrentPoint)
                    If IsContained = False Then
                        Return False
                    End If
                Next
            Next
            ' Differs from ContainsPolygon only in using the exclusive edge test, so end-point
            ' contact with this boundary does not rule out containment.
            If Me.IntersectsPolygonExclusive(Polygon) Then
                Return False
            Else
                Return True
            End If
        End Function

        Private Function ContainsEllipse(ByVal Ellipse As Ellipse) As Boolean
            Dim FirstPolygonPointsCount, PolygonPointIndex As Integer
            Dim FirstStartPoint, FirstEndPoint As PointShape
            ' First check that the ellipse center lies inside this polygon,
            ' then that no vertex or boundary line of this polygon falls within the ellipse.
            Dim CenterPoint As PointShape = Ellipse.Envelope.Center
            If Not Me.ContainsPointShape(CenterPoint) Then
                Return False
            End If
            For Each CurrentMultiPoint As MultiPoint In Me.Parts
                For Each Vertex As PointShape In CurrentMultiPoint.Points
                    If MapGeometry.DoesEllipseContainsPointShape(Ellipse, Vertex) Then
                        Return False
                    End If
                Next
            Next
            ' The edge check runs last and returns False at the first ring edge, closing edges
            ' included, that MapGeometry reports as intersecting the ellipse.
            For Each CurrentMultiPoint As MultiPoint In Me.mParts
                FirstPolygonPointsCount = CurrentMultiPoint.Points.Count
                For PolygonPointIndex = 0 To FirstPolygonPointsCount - 1
                    If PolygonPointIndex < FirstPolygonPointsCount - 1 Then
                        FirstStartPoint = CurrentMultiPoint.Points(PolygonPointIndex)
                        FirstEndPoint = CurrentMultiPoint.Points(PolygonPointIndex + 1)
                    Else
                        FirstStartPoint = CurrentMultiPoint.Points(PolygonPointIndex)
                        FirstEndPoint = CurrentMultiPoint.Points(0)
                    End If
                    If MapGeometry.DoesLineSegmentIntersectEllipse(Ellipse, FirstStartPoint, _
                        FirstEndPoint) Then
                        Return False
                    End If
                Next
            Next
            Return True
        End Function

        Private Function ContainsStraightRectangle(ByVal StraightRectangle As StraightRectangle) As Boolean
            Return Me.ContainsPolygon(StraightRectangle.ToPolygon())
        End Function

        ''' <summary>
        ''' The line counts as contained when all its points are inside and none of its segments
        ''' crosses the boundary. The point test goes through Contains, which routes a PointShape to
        ''' ContainsPointShape, and the crossing test runs only when every point has passed.
        ''' </summary>
        Private Function ContainsLineShape(ByVal LineShape As LineShape) As Boolean
            Dim IsContained As Boolean = True
            For Each CurrentPoint As PointShape In LineShape.Points
                If Not Me.Contains(CurrentPoint) Then
                    IsContained = False
                    Exit For
                End If
            Next
            If IsContained Then
                Dim IsIntersect As Boolean = Me.Intersects(LineShape)
                If IsIntersect Then
                    IsContained = False
                End If
            End If
            Return IsContained
        End Function

        ''' <summary>
        ''' Applies the same rule across all lines. The Exit For leaves only the inner loop, so the
        ''' remaining lines are still scanned, but the flag cannot turn back to True. The crossing
        ''' test then covers every line through IntersectsMultiLine.
        ''' </summary>
        Private Function ContainsMultiLine(ByVal MultiLine As MultiLine) As Boolean
            Dim IsContained As Boolean = True
            For Each CurrentLine As LineShape In MultiLine.Lines
                For Each CurrentPoint As PointShape In CurrentLine.Points
                    If Not Me.Contains(CurrentPoint) Then
                        IsContained = False
                        Exit For
                    End If
                Next
            Next
            If IsContained Then
                Dim IsIntersect As Boolean = Me.Intersects(MultiLine)
                If IsIntersect Then
                    IsContained = False
                End If
            End If
            Return IsContained
        End Function

        Private Function ContainsPointShape(ByVal Point As PointShape) As Boolean
            ' The inside test is made by MapGeometry against this whole polygon, so that helper
            ' decides how holes and boundary points count.
            Return MapGeometry.DoesPolygonContainsPointShape(Me, Point)
        End Function

        ''' <summary>
        ''' Returns True for an empty MultiPoint; otherwise it stops at the first point outside.
        ''' </summary>
        Private Function ContainsMultiPoint(ByVal MultiPoint As MultiPoint) As Boolean
            Dim IsContained As Boolean = True
            For Each CurrentPointShape As PointShape In MultiPoint.Points
                If Not MapGeometry.DoesPolygonContainsPointShape(Me, CurrentPointShape) Then
                    IsContained = False
                    Exit For
                End If
            Next
            Return IsContained
        End Function

        ''' <summary>
        ''' Registers this polygon upon the given two points traversing the shift between them to the 
        ''' polygon and return back a polygon
        ''' </summary>
        Public Function Register(ByVal FromPointShape As PointShape, ByVal ToPointShape As PointShape, _
            ByVal FromUnit As MapLengthUnits, ByVal ToUnit As MapLengthUnits) As Polygon
            ' Builds a new polygon, copying the block, ring order and ring type of each ring,
            ' placed so that FromPointShape maps onto ToPointShape. The first vertex of a ring is
            ' placed from its offset to FromPointShape. Each later vertex is placed from its
            ' offset to the previous source vertex, added to the previously placed vertex.
            Dim RegisteredPolygon As New Polygon
            Dim ToX As Double = ToPointShape.X
            Dim ToY As Double = ToPointShape.Y
            Dim CurrentPointShape As PointShape
            ' With a decimal-degree target, offsets in FromUnit become longitude and latitude
            ' differences computed with ToPointShape's coordinates. Otherwise, offsets are
            ' converted between length units with ConvertMeasureUnits.
            If ToUnit = MapLengthUnits.DecimalDegrees Then
                For Each CurrentLatLongMultiPoint As MultiPoint In Me.Parts
                    Dim CurrentMultiPoint As MultiPoint = New MultiPoint
                    CurrentMultiPoint.mBlock = CurrentLatLongMultiPoint.mBlock
                    CurrentMultiPoint.mRingOrder = CurrentLatLongMultiPoint.mRingOrder
                    CurrentMultiPoint.mRingType = CurrentLatLongMultiPoint.mRingType
                    For i As Integer = 0 To CurrentLatLongMultiPoint.Points.Count - 1
                        If i = 0 Then
                            Dim OffSetX As Double = CurrentLatLongMultiPoint.Points(i).X - FromPointShape.X
                            Dim OffSetY As Double = CurrentLatLongMultiPoint.Points(i).Y - FromPointShape.Y
                            Dim LongitudeDifference As Double = DecimalDegrees.GetLongitudeDifferenceFromDistance(OffSetX, _
                                FromUnit, ToPointShape.Y)
                            Dim LatitudeDifference As Double = DecimalDegrees.GetLatitudeDifferenceFromDistance(OffSetY, _
                                FromUnit, ToPointShape.X)
                            ' A NaN difference, or a longitude difference of exactly ±360, is
                            ' replaced by 0, so on that axis the vertex keeps the previous
                            ' position's value (ToPointShape for the first vertex).
                            If Double.IsNaN(LongitudeDifference) OrElse Math.Abs(LongitudeDifference) = 360 Then
                                LongitudeDifference = 0
                            End If
                            If Double.IsNaN(LatitudeDifference) Then
                                LatitudeDifference = 0
                            End If
                            If LongitudeDifference <> 0 Or LatitudeDifference <> 0 Then
                                CurrentPointShape = New PointShape(ToX + LongitudeDifference, ToY + LatitudeDifference)
                            Else
                                CurrentPointShape = New PointShape(ToX, ToY)
                            End If
                            CurrentMultiPoint.Points.Add(CurrentPointShape)
                        Else
                            Dim OffSetX As Double = CurrentLatLongMultiPoint.Points(i).X _
                                        - CurrentLatLongMultiPoint.Points(i - 1).X
                            Dim OffSetY As Double = CurrentLatLongMultiPoint.Points(i).Y _
                                    - CurrentLatLongMultiPoint.Points(i - 1).Y
                            Dim LongitudeDifference As Double = DecimalDegrees.GetLongitudeDifferenceFromDistance(OffSetX, _
                                FromUnit, ToPointShape.Y)
                            Dim LatitudeDifference As Double = DecimalDegrees.GetLatitudeDifferenceFromDistance(OffSetY, _
                                FromUnit, ToPointShape.X)
                            ' Later vertices get the same NaN and ±360 handling before their
                            ' differences are added to the last point placed in this ring.
                            If Double.IsNaN(LongitudeDifference) OrElse Math.Abs(LongitudeDifference) = 360 Then
                                LongitudeDifference = 0
                            End If
                            If Double.IsNaN(LatitudeDifference) Then
                                LatitudeDifference = 0
                            End If
                            CurrentPointShape = New PointShape(CurrentMultiPoint.Points(CurrentMultiPoint.Points.Count - 1).X + _
                                LongitudeDifference, CurrentMultiPoint.Points(CurrentMultiPoint.Points.Count - 1).Y + _
                                LatitudeDifference)
                            CurrentMultiPoint.Points.Add(CurrentPointShape)
                        End If
                    Next
                    ' Rings are added with FromOrderedBlock in their current order, carrying the
                    ' block data copied above.
                    RegisteredPolygon.Parts.CustomAdd(CurrentMultiPoint, Parts.AddMultiPointType.FromOrderedBlock)
                Next
            Else
                For Each CurrentMultiPoint As MultiPoint In Me.Parts
                    Dim AuxMultiPoint As New MultiPoint
                    AuxMultiPoint.mBlock = CurrentMultiPoint.mBlock
                    AuxMultiPoint.mRingOrder = CurrentMultiPoint.mRingOrder
                    AuxMultiPoint.mRingType = CurrentMultiPoint.mRingType
                    For i As Integer = 0 To CurrentMultiPoint.Points.Count - 1
                        If i = 0 Then
                            Dim OffSetX As Double = Conversion.ConvertMeasureUnits(CurrentMultiPoint.Points(i).X - _
                                FromPointShape.X, FromUnit, ToUnit)
                            Dim OffSetY As Double = Conversion.ConvertMeasureUnits(CurrentMultiPoint.Points(i).Y - _
                                FromPointShape.Y, FromUnit, ToUnit)
                            ' Example with equal units: From (10,10) and To (100,200) turn a ring
                            ' starting (12,15),(14,15) into (102,205),(104,205). The first vertex
                            ' comes from its offset (2,5) to From, and the second from its offset
                            ' (2,0) to the previous vertex.
                            CurrentPointShape = New PointShape(ToX + OffSetX, ToY + OffSetY)
                            AuxMultiPoint.Points.Add(CurrentPointShape)
                        Else
                            Dim OffSetX As Double = Conversion.ConvertMeasureUnits(CurrentMultiPoint.Points(i).X - _
                                            CurrentMultiPoint.Points(i - 1).X, FromUnit, ToUnit)
                            Dim OffSetY As Double = Conversion.ConvertMeasureUnits(CurrentMultiPoint.Points(i).Y - _
                                CurrentMultiPoint.Points(i - 1).Y, FromUnit, ToUnit)
                            ' Each later vertex is the previously placed vertex plus the converted
                            ' offset between consecutive source vertices, so the ring's shape
                            ' carries over edge by edge.
                            CurrentPointShape = New PointShape(AuxMultiPoint.Points(AuxMultiPoint.Points.Count - 1).X + _
                                OffSetX, AuxMultiPoint.Points(AuxMultiPoint.Points.Count - 1).Y + OffSetY)
                            AuxMultiPoint.Points.Add(CurrentPointShape)
                        End If
                    Next
                    RegisteredPolygon.Parts.CustomAdd(AuxMultiPoint, Parts.AddMultiPointType.FromOrderedBlock)
                Next
            End If
            Return RegisteredPolygon
        End Function

        ''' <summary>
        ''' Returns the polygonf of this polygon in relation to a canvas coordinate system
        ''' </summary>
        Public Function ToPolygonF(ByVal CurrentExtent As RectangleR, ByVal MapWidth As Integer, _
                             ByVal MapHeight As Integer) As PolygonF
            ' Converts each ring's points to canvas coordinates for the given extent and map size.
            ' The part array and point array grow by one element at a time with ReDim Preserve.
            ' With no rings the loop never runs, so nothing is assigned to the result before it is
            ' returned.
            Dim PolygonPartIndex As Integer
            Dim CurrentPartF As MultiPointF
            Dim ResultPolygonF As PolygonF
            Dim PartIndex As Integer
            For Each CurrentPart As MultiPoint In Parts
                ReDim Preserve ResultPolygonF.Parts(PolygonPartIndex)
                CurrentPartF = New MultiPointF
                PartIndex = 0
                For Each CurrentPoint As PointShape In CurrentPart.Points
                    ReDim Preserve CurrentPartF.Points(PartIndex)
                    CurrentPartF.Points(PartIndex) = MapGeometry.ToCanvasCoordinates _
                        (CurrentExtent, MapWidth, MapHeight, CurrentPoint.X, CurrentPoint.Y)
                    PartIndex = PartIndex + 1
                Next
                ResultPolygonF.Parts(PolygonPartIndex) = CurrentPartF
                PolygonPartIndex = PolygonPartIndex + 1
            Next
            Return ResultPolygonF
        End Function

    End Class
End Namespace
