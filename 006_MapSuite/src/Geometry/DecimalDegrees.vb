Namespace Geometry
    ''' <summary>
    ''' Measures on a sphere of radius Conversion.EarthRadius for coordinates in decimal degrees,
    ''' X being the longitude and Y the latitude. Bearings are in degrees clockwise from north, as
    ''' in MapGeometry.GetPointShapeFromDistanceAndDegree.
    ''' </summary>
    Public Module DecimalDegrees

        ''' <summary>
        ''' Great-circle distance between two lon/lat points, in Unit.
        ''' </summary>
        Public Function GetDistanceFromDecimalDegrees(ByVal Longitude1 As Double, ByVal Latitude1 As Double, ByVal Longitude2 As Double, ByVal Latitude2 As Double, ByVal Unit As MapLengthUnits) As Double
            Dim Lat1 As Double = DegreesToRadians(Latitude1)
            Dim Lat2 As Double = DegreesToRadians(Latitude2)
            Dim SinHalfLat As Double = Math.Sin((Lat2 - Lat1) / 2)
            Dim SinHalfLon As Double = Math.Sin(DegreesToRadians(Longitude2 - Longitude1) / 2)
            ' Haversine formula; Min keeps rounding from pushing the root past 1.
            Dim H As Double = SinHalfLat * SinHalfLat + Math.Cos(Lat1) * Math.Cos(Lat2) * SinHalfLon * SinHalfLon
            Dim Angle As Double = 2 * Math.Asin(Math.Min(1, Math.Sqrt(H)))
            Return FromMetres(Angle * EarthRadius, Unit)
        End Function

        Public Function GetDistanceFromDecimalDegrees(ByVal PointShape1 As PointShape, ByVal PointShape2 As PointShape, ByVal Unit As MapLengthUnits) As Double
            Return GetDistanceFromDecimalDegrees(PointShape1.X, PointShape1.Y, PointShape2.X, PointShape2.Y, Unit)
        End Function

        ''' <summary>
        ''' Distance in Unit from PointShape to the nearest point of the great-circle segment from
        ''' LineStart to LineEnd.
        ''' </summary>
        Public Function GetDistanceFromDecimalDegreesLine(ByVal LineStart As PointShape, ByVal LineEnd As PointShape, ByVal PointShape As PointShape, ByVal Unit As MapLengthUnits) As Double
            Dim Nearest As PointShape = GetNearestPointFromPointShapeDecimalDegreesLine(LineStart, LineEnd, PointShape)
            Return GetDistanceFromDecimalDegrees(PointShape, Nearest, Unit)
        End Function

        ''' <summary>
        ''' The point of the great-circle segment from LineStart to LineEnd nearest to PointShape:
        ''' the foot of the perpendicular when it falls within the segment, else the nearer end.
        ''' </summary>
        Public Function GetNearestPointFromPointShapeDecimalDegreesLine(ByVal LineStart As PointShape, ByVal LineEnd As PointShape, ByVal PointShape As PointShape) As PointShape
            Dim A() As Double = ToVector(LineStart)
            Dim B() As Double = ToVector(LineEnd)
            Dim P() As Double = ToVector(PointShape)
            Dim N() As Double = Cross(A, B)
            Dim NormLength As Double = Math.Sqrt(Dot(N, N))
            If NormLength > 0.000000000001 Then
                ' Project P onto the plane of the great circle through A and B; the foot lies on
                ' the segment when it is on the B side of A and on the A side of B.
                Dim Along As Double = Dot(P, N) / (NormLength * NormLength)
                Dim Q() As Double = {P(0) - Along * N(0), P(1) - Along * N(1), P(2) - Along * N(2)}
                Dim QLength As Double = Math.Sqrt(Dot(Q, Q))
                If QLength > 0.000000000001 AndAlso Dot(Cross(A, Q), N) >= 0 AndAlso Dot(Cross(Q, B), N) >= 0 Then
                    Return ToPointShape(New Double() {Q(0) / QLength, Q(1) / QLength, Q(2) / QLength})
                End If
            End If
            If Dot(P, A) >= Dot(P, B) Then
                Return New PointShape(LineStart.X, LineStart.Y)
            Else
                Return New PointShape(LineEnd.X, LineEnd.Y)
            End If
        End Function

        ''' <summary>
        ''' Degrees of longitude spanned by Distance (in Unit) along the parallel at Latitude.
        ''' </summary>
        Public Function GetLongitudeDifferenceFromDistance(ByVal Distance As Double, ByVal Unit As MapLengthUnits, ByVal Latitude As Double) As Double
            Dim Metres As Double = ConvertMeasureUnits(Distance, Unit, MapLengthUnits.metres)
            Return RadiansToDegrees(Metres / (EarthRadius * Math.Cos(DegreesToRadians(Latitude))))
        End Function

        ''' <summary>
        ''' Degrees of latitude spanned by Distance (in Unit) along a meridian. Every meridian is
        ''' the same, so the longitude does not change the result.
        ''' </summary>
        Public Function GetLatitudeDifferenceFromDistance(ByVal Distance As Double, ByVal Unit As MapLengthUnits, ByVal Longitude As Double) As Double
            Dim Metres As Double = ConvertMeasureUnits(Distance, Unit, MapLengthUnits.metres)
            Return RadiansToDegrees(Metres / EarthRadius)
        End Function

        ''' <summary>
        ''' X of a lon/lat point on the sinusoidal (equal-area) projection of the sphere, in Unit.
        ''' Polygon areas in decimal degrees are summed on this projection.
        ''' </summary>
        Public Function GetXFromDegreeOnSphere(ByVal Longitude As Double, ByVal Latitude As Double, ByVal Unit As MapLengthUnits) As Double
            Return FromMetres(EarthRadius * DegreesToRadians(Longitude) * Math.Cos(DegreesToRadians(Latitude)), Unit)
        End Function

        ''' <summary>
        ''' Y of a latitude on the same projection as GetXFromDegreeOnSphere, in Unit.
        ''' </summary>
        Public Function GetYFromDegreeOnSphere(ByVal Latitude As Double, ByVal Unit As MapLengthUnits) As Double
            Return FromMetres(EarthRadius * DegreesToRadians(Latitude), Unit)
        End Function

        ''' <summary>
        ''' Latitude of the point Distance (in Unit) from (Longitude, Latitude) along Bearing.
        ''' </summary>
        Public Function GetLatitudeFromDistanceAndDegree(ByVal Longitude As Double, ByVal Latitude As Double, ByVal Distance As Double, ByVal Unit As MapLengthUnits, ByVal Bearing As Double) As Double
            Dim Lat1 As Double = DegreesToRadians(Latitude)
            Dim Angle As Double = ConvertMeasureUnits(Distance, Unit, MapLengthUnits.metres) / EarthRadius
            Return RadiansToDegrees(Math.Asin(Math.Sin(Lat1) * Math.Cos(Angle) + Math.Cos(Lat1) * Math.Sin(Angle) * Math.Cos(DegreesToRadians(Bearing))))
        End Function

        ''' <summary>
        ''' Longitude of the point Distance (in Unit) from (Longitude, Latitude) along Bearing,
        ''' between -180 and 180.
        ''' </summary>
        Public Function GetLongitudeFromDistanceAndDegree(ByVal Longitude As Double, ByVal Latitude As Double, ByVal Distance As Double, ByVal Unit As MapLengthUnits, ByVal Bearing As Double) As Double
            Dim Lat1 As Double = DegreesToRadians(Latitude)
            Dim Angle As Double = ConvertMeasureUnits(Distance, Unit, MapLengthUnits.metres) / EarthRadius
            Dim Lat2 As Double = DegreesToRadians(GetLatitudeFromDistanceAndDegree(Longitude, Latitude, Distance, Unit, Bearing))
            Dim Lon2 As Double = DegreesToRadians(Longitude) + Math.Atan2(Math.Sin(DegreesToRadians(Bearing)) * Math.Sin(Angle) * Math.Cos(Lat1), Math.Cos(Angle) - Math.Sin(Lat1) * Math.Sin(Lat2))
            Return NormalizeLongitude(RadiansToDegrees(Lon2))
        End Function

        ''' <summary>
        ''' The great circle from StartPoint to EndPoint as NumberOfPoints points, both ends
        ''' included. Where the path crosses the 180th meridian a new line begins, so each line of
        ''' the MultiLine stays within -180 to 180.
        ''' </summary>
        Public Function GetGreatCircle(ByVal StartPoint As PointShape, ByVal EndPoint As PointShape, ByVal NumberOfPoints As Integer) As MultiLine
            Dim A() As Double = ToVector(StartPoint)
            Dim B() As Double = ToVector(EndPoint)
            Dim Angle As Double = Math.Acos(Math.Max(-1, Math.Min(1, Dot(A, B))))
            Dim Result As New MultiLine()
            Dim CurrentLine As New LineShape()
            Result.Lines.Add(CurrentLine)
            Dim Previous As PointShape = Nothing
            For i As Integer = 0 To NumberOfPoints - 1
                Dim Fraction As Double = i / Math.Max(1, NumberOfPoints - 1)
                Dim Current As PointShape
                If Angle < 0.000000000001 Then
                    Current = New PointShape(StartPoint.X, StartPoint.Y)
                Else
                    ' Spherical linear interpolation between the two unit vectors.
                    Dim WeightA As Double = Math.Sin((1 - Fraction) * Angle) / Math.Sin(Angle)
                    Dim WeightB As Double = Math.Sin(Fraction * Angle) / Math.Sin(Angle)
                    Current = ToPointShape(New Double() {WeightA * A(0) + WeightB * B(0), WeightA * A(1) + WeightB * B(1), WeightA * A(2) + WeightB * B(2)})
                End If
                If Not Previous Is Nothing AndAlso Math.Abs(Current.X - Previous.X) > 180 Then
                    CurrentLine = New LineShape()
                    Result.Lines.Add(CurrentLine)
                End If
                CurrentLine.Points.Add(Current)
                Previous = Current
            Next
            Return Result
        End Function

        Private Function FromMetres(ByVal Metres As Double, ByVal Unit As MapLengthUnits) As Double
            Return ConvertMeasureUnits(Metres, MapLengthUnits.metres, Unit)
        End Function

        Private Function NormalizeLongitude(ByVal Longitude As Double) As Double
            While Longitude > 180
                Longitude -= 360
            End While
            While Longitude < -180
                Longitude += 360
            End While
            Return Longitude
        End Function

        ''' <summary>Unit vector from the centre of the sphere to a lon/lat point.</summary>
        Private Function ToVector(ByVal PointShape As PointShape) As Double()
            Dim Lon As Double = DegreesToRadians(PointShape.X)
            Dim Lat As Double = DegreesToRadians(PointShape.Y)
            Return New Double() {Math.Cos(Lat) * Math.Cos(Lon), Math.Cos(Lat) * Math.Sin(Lon), Math.Sin(Lat)}
        End Function

        Private Function ToPointShape(ByVal Vector() As Double) As PointShape
            Dim Length As Double = Math.Sqrt(Dot(Vector, Vector))
            Return New PointShape(RadiansToDegrees(Math.Atan2(Vector(1), Vector(0))), RadiansToDegrees(Math.Asin(Math.Max(-1, Math.Min(1, Vector(2) / Length)))))
        End Function

        Private Function Dot(ByVal U() As Double, ByVal V() As Double) As Double
            Return U(0) * V(0) + U(1) * V(1) + U(2) * V(2)
        End Function

        Private Function Cross(ByVal U() As Double, ByVal V() As Double) As Double()
            Return New Double() {U(1) * V(2) - U(2) * V(1), U(2) * V(0) - U(0) * V(2), U(0) * V(1) - U(1) * V(0)}
        End Function

    End Module
End Namespace
