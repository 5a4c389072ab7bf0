' Reads records from a loaded shape file, turns them into geometry objects, and answers spatial
' queries about which records relate to a search shape. Public record numbers are 1-based, and
' every reader subtracts one before calling ShapeFileFunctions. Most public methods check
' ShapeFileLoaded first, then switch on the layer's ShapeType to pick a per-geometry builder or
' query helper. The canvas queries convert a screen rectangle or circle into world coordinates
' through MapGeometry. They try a Contained query and fall back to Containing when it finds
' nothing. The circle version also reorders its hits nearest first, fetching each one through
' GetShape.
Imports MapSuite.Geometry
Imports GalriLix.Drawing

Partial Public Class Layer
    Inherits BaseLayer
    Implements IDisposable

#Region " Shapefile Methods "
    ''' <summary>
    ''' Wraps one record number in a one-element array and hands it to the DataQuery overload that
    ''' takes an array, so both share one code path; IncludeShape passes through unchanged.
    ''' </summary>
    Public Function DataQuery(ByVal RecordNumber As Integer, ByVal IncludeShape As Boolean) As DataTable
        If Not ShapeFileFunctions.ShapeFileLoaded Then
            Throw New Exception("Shape file not loaded.")
        End If

        Dim RecordNumbers(0) As Integer
        RecordNumbers(0) = RecordNumber
        Return DataQuery(RecordNumbers, IncludeShape)
    End Function

    ''' <summary>
    ''' Plain get and set over mMapShapes with no validation; whatever is assigned, Nothing
    ''' included, is stored and returned as is.
    ''' </summary>
    Public Property MapShapes() As BaseMapShapeCollection
        Get
            Return mMapShapes
        End Get
        Set(ByVal value As BaseMapShapeCollection)
            mMapShapes = value
        End Set
    End Property

    ''' <summary>
    ''' Builds every record number of the file, 1 through RecordCount, and converts them all with
    ''' the same builders as the array overload, so the result is in record order.
    ''' </summary>
    Public Function GetShapes() As BaseShape()
        Dim BaseShapes() As BaseShape

        If Not ShapeFileFunctions.ShapeFileLoaded Then
            Throw New Exception("Shape file not loaded.")
        End If

        ' Example: with RecordCount 3 the array is {1, 2, 3}, and the builders read indices 0, 1
        ' and 2. With RecordCount 0 the array is empty, and each builder returns an empty array.
        Dim RecordNumbers(ShapeFileFunctions.RecordCount - 1) As Integer
        For Ctr As Integer = 0 To ShapeFileFunctions.RecordCount - 1
            RecordNumbers(Ctr) = Ctr + 1
        Next

        Try
            ' The layer's ShapeType picks the builder. The plain, M and Z variants share one
            ' builder, and the builders copy only X and Y. If ShapeType matches none of these
            ' cases, BaseShapes stays Nothing and Nothing is returned.
            Select Case ShapeType
                Case ShapeTypeEnum.Polygon, ShapeTypeEnum.PolygonM, ShapeTypeEnum.PolygonZ
                    BaseShapes = GetShapesPolygon(RecordNumbers)
                Case ShapeTypeEnum.PolyLine, ShapeTypeEnum.PolyLineM, ShapeTypeEnum.PolyLineZ
                    BaseShapes = GetShapesMultiLine(RecordNumbers)
                Case ShapeTypeEnum.Point, ShapeTypeEnum.PointM, ShapeTypeEnum.PointZ
                    BaseShapes = GetShapesPointShape(RecordNumbers)
                Case ShapeTypeEnum.MultiPoint, ShapeTypeEnum.MultiPointM, ShapeTypeEnum.MultiPointZ
                    BaseShapes = GetShapesMultiPoint(RecordNumbers)
            End Select
        Catch
            ' A bare Throw rethrows the original exception with its stack trace intact.
            Throw
        End Try

        Return BaseShapes
    End Function

    ''' <summary>
    ''' Same dispatch as the parameterless overload, but for caller-given 1-based record numbers.
    ''' The result has one shape per entry, in the same order, and a duplicate number produces a
    ''' duplicate shape.
    ''' </summary>
    Public Function GetShapes(ByVal RecordNumbers() As Integer) As BaseShape()
        Dim BaseShapes() As BaseShape

        If Not ShapeFileFunctions.ShapeFileLoaded Then
            Throw New Exception("Shape file not loaded.")
        End If

        Try
            Select Case ShapeType
                Case ShapeTypeEnum.Polygon, ShapeTypeEnum.PolygonM, ShapeTypeEnum.PolygonZ
                    BaseShapes = GetShapesPolygon(RecordNumbers)
                Case ShapeTypeEnum.PolyLine, ShapeTypeEnum.PolyLineM, ShapeTypeEnum.PolyLineZ
                    BaseShapes = GetShapesMultiLine(RecordNumbers)
                Case ShapeTypeEnum.Point, ShapeTypeEnum.PointM, ShapeTypeEnum.PointZ
                    BaseShapes = GetShapesPointShape(RecordNumbers)
                Case ShapeTypeEnum.MultiPoint, ShapeTypeEnum.MultiPointM, ShapeTypeEnum.MultiPointZ
                    BaseShapes = GetShapesMultiPoint(RecordNumbers)
            End Select
        Catch
            Throw
        End Try

        Return BaseShapes
    End Function

    ''' <summary>
    ''' Returns the bounding box ShapeFileFunctions reports for one record, converting the 1-based
    ''' RecordNumber to its zero-based index, so record 1 reads index 0.
    ''' </summary>
    Public Function GetShapeExtent(ByVal RecordNumber As Integer) As StraightRectangle
        If Not ShapeFileFunctions.ShapeFileLoaded Then
            Throw New Exception("Shape file not loaded.")
        End If

        Try
            Return ShapeFileFunctions.QueryBoundingBoxByRecordNumber(RecordNumber - 1)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Single-record form of GetShapes: the number is wrapped in a one-element array, the matching
    ''' builder fills a one-element result, and its first item is returned.
    ''' GetClosestRecordToPointShape calls this once for each candidate record.
    ''' </summary>
    Public Function GetShape(ByVal RecordNumber As Integer) As BaseShape
        Dim RecordNumbers(0) As Integer
        ' The preallocated slot is replaced by the builder's result. It only survives when no case
        ' matches, and then BaseShapes(0) is Nothing and Nothing is returned.
        Dim BaseShapes(0) As BaseShape
        Dim BaseShape As BaseShape

        ' The array is filled before the loaded check, but nothing is read from the file until the
        ' check has passed.
        RecordNumbers(0) = RecordNumber

        If Not ShapeFileFunctions.ShapeFileLoaded Then
            Throw New Exception("Shape file not loaded.")
        End If

        Try
            Select Case ShapeType
                Case ShapeTypeEnum.Polygon, ShapeTypeEnum.PolygonM, ShapeTypeEnum.PolygonZ
                    BaseShapes = GetShapesPolygon(RecordNumbers)
                Case ShapeTypeEnum.PolyLine, ShapeTypeEnum.PolyLineM, ShapeTypeEnum.PolyLineZ
                    BaseShapes = GetShapesMultiLine(RecordNumbers)
                Case ShapeTypeEnum.Point, ShapeTypeEnum.PointM, ShapeTypeEnum.PointZ
                    BaseShapes = GetShapesPointShape(RecordNumbers)
                Case ShapeTypeEnum.MultiPoint, ShapeTypeEnum.MultiPointM, ShapeTypeEnum.MultiPointZ
                    BaseShapes = GetShapesMultiPoint(RecordNumbers)
            End Select

            ' Only the first element is read. The builder's array has exactly one entry because
            ' RecordNumbers has one.
            BaseShape = BaseShapes(0)
        Catch
            Throw
        End Try

        Return BaseShape
    End Function
#End Region

#Region "Spaital Queries"
    ''' <summary>
    ''' Merges the bounding boxes of the given records into one world rectangle. The boxes are Y-up:
    ''' UpperLeftPoint holds min X and max Y, and LowerRightPoint holds max X and min Y. The merge
    ''' therefore keeps the smallest left and bottom and the largest top and right. Unlike the other
    ''' shape-file methods here, it doesn't check ShapeFileLoaded first.
    ''' </summary>
    Public Function GetRecordsExtents(ByVal RecordNumbers() As Integer) As RectangleR
        Dim MinX As Double
        Dim MaxX As Double
        Dim MinY As Double
        Dim MaxY As Double

        Dim LeftX As Double
        Dim TopY As Double
        Dim RightX As Double
        Dim BottomY As Double

        Dim BoundingBoxes() As StraightRectangle = GetBoundingBoxes(RecordNumbers)

        ' Seeds the running edges from the first box so the comparisons start from real values.
        ' With no records the four edges keep their default of 0, and a zero-size rectangle at the
        ' origin is returned.
        If BoundingBoxes.Length > 0 Then
            LeftX = BoundingBoxes(0).UpperLeftPoint.X
            TopY = BoundingBoxes(0).UpperLeftPoint.Y
            RightX = BoundingBoxes(0).LowerRightPoint.X
            BottomY = BoundingBoxes(0).LowerRightPoint.Y


            ' Example: boxes (0,10)-(5,2) and (3,12)-(8,-1) give Left 0, Top 12, Right 8, Bottom
            ' -1. The loop starts at 0, so the first box is compared against itself with no
            ' effect.
            For Ctr As Integer = 0 To BoundingBoxes.Length - 1
                MinX = BoundingBoxes(Ctr).UpperLeftPoint.X
                MaxY = BoundingBoxes(Ctr).UpperLeftPoint.Y

                MaxX = BoundingBoxes(Ctr).LowerRightPoint.X
                MinY = BoundingBoxes(Ctr).LowerRightPoint.Y

                If MinX < LeftX Then
                    LeftX = MinX
                End If

                If MaxY > TopY Then
                    TopY = MaxY
                End If

                If MaxX > RightX Then
                    RightX = MaxX
                End If

                If MinY < BottomY Then
                    BottomY = MinY
                End If
            Next
        End If

        ' RectangleR takes left, top, right, bottom in that order, matching the Y-up edges
        ' gathered above.
        Dim GeoRectangle As New RectangleR(LeftX, TopY, RightX, BottomY)

        Return GeoRectangle
    End Function

    ''' <summary>
    ''' Looks up one box for each 1-based record number, in input order. Point layers reshape the
    ''' boxes. Other layer types keep the box as ShapeFileFunctions returns it.
    ''' </summary>
    Private Function GetBoundingBoxes(ByVal RecordNumbers() As Integer) As StraightRectangle()
        Dim StraightRectangles(RecordNumbers.Length - 1) As StraightRectangle

        Select Case ShapeType
            Case ShapeTypeEnum.Point, ShapeTypeEnum.PointM, ShapeTypeEnum.PointZ
                Dim NeighboursOffSet As Double

                For Ctr As Integer = 0 To RecordNumbers.Length - 1
                    StraightRectangles(Ctr) = ShapeFileFunctions.QueryBoundingBoxByRecordNumber(RecordNumbers(Ctr) - 1)
                    ' These two assignments move both corners to the same spot, (UpperLeft X,
                    ' LowerRight Y), so each point record's box ends up with zero width and
                    ' height.
                    StraightRectangles(Ctr).UpperLeftPoint.Y = StraightRectangles(Ctr).LowerRightPoint.Y
                    StraightRectangles(Ctr).LowerRightPoint.X = StraightRectangles(Ctr).UpperLeftPoint.X
                Next

                ' A lone point would give a zero-size extent, so it is padded on every side by one
                ' hundredth of the layer Extent's width, or by 1 when that width isn't positive.
                ' Example: an Extent width of 500 gives an offset of 5, turning the point into a
                ' 10 by 10 box. With two or more points no padding is added.
                If RecordNumbers.GetLength(0) = 1 Then
                    If Extent.Width > 0 Then
                        NeighboursOffSet = Extent.Width / 100
                    Else
                        NeighboursOffSet = 1
                    End If

                    StraightRectangles(0).UpperLeftPoint.Y += NeighboursOffSet
                    StraightRectangles(0).UpperLeftPoint.X -= NeighboursOffSet
                    StraightRectangles(0).LowerRightPoint.Y -= NeighboursOffSet
                    StraightRectangles(0).LowerRightPoint.X += NeighboursOffSet
                End If
            Case Else
                For Ctr As Integer = 0 To RecordNumbers.Length - 1
                    StraightRectangles(Ctr) = ShapeFileFunctions.QueryBoundingBoxByRecordNumber(RecordNumbers(Ctr) - 1)
                Next
        End Select

        Return StraightRectangles
    End Function

    ''' <summary>
    ''' Builds one Polygon per record, with each ring of the record becoming one MultiPoint part.
    ''' Parts holds each ring's start index in the flat Points array. Ring k runs up to the point
    ''' before Parts(k+1), and the last ring runs up to NumberOfPoints - 1. Only X and Y are copied.
    ''' </summary>
    Private Function GetShapesPolygon(ByVal RecordNumbers() As Integer) As Polygon()
        Dim Polygons(RecordNumbers.Length - 1) As Polygon
        Dim ThePoint As PointR
        Dim MultiPolys As MultiObject

        Dim NewMultiPoint As MultiPoint
        Dim NewPointShape As PointShape

        For Ctr1 As Integer = 0 To RecordNumbers.Length - 1
            ' QueryPolyTypeByRecordNumberFast takes the zero-based index, hence the - 1 on the
            ' 1-based record number.
            MultiPolys = ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(RecordNumbers(Ctr1) - 1)
            Polygons(Ctr1) = New Polygon

            For Ctr As Integer = 0 To MultiPolys.NumberOfParts - 1
                NewMultiPoint = New MultiPoint()
                ' The upper bound stops one point short of the ring's end, dropping its last
                ' vertex; a shape file ring repeats its first point as its last to close it.
                ' Example: Parts {0, 4} with 9 points gives rings over indices 0..2 and 4..7.
                If Ctr < MultiPolys.NumberOfParts - 1 Then
                    For Ctr2 As Integer = MultiPolys.Parts(Ctr) To MultiPolys.Parts(Ctr + 1) - 2
                        ThePoint = MultiPolys.Points(Ctr2)
                        NewPointShape = New PointShape()
                        With NewPointShape
                            .X = ThePoint.X
                            .Y = ThePoint.Y
                        End With

                        NewMultiPoint.Points.Add(NewPointShape)
                    Next
                Else
                    For Ctr2 As Integer = MultiPolys.Parts(Ctr) To MultiPolys.NumberOfPoints - 2
                        ThePoint = MultiPolys.Points(Ctr2)
                        NewPointShape = New PointShape()
                        With NewPointShape
                            .X = ThePoint.X
                            .Y = ThePoint.Y
                        End With

                        NewMultiPoint.Points.Add(NewPointShape)
                    Next
                End If

                ' Rings are added in the order they appear in the record, so part k of the Polygon
                ' comes from ring k, added in FromShapeFile mode.
                Polygons(Ctr1).Parts.CustomAdd(NewMultiPoint, Geometry.Parts.AddMultiPointType.FromShapeFile)
            Next
        Next

        Return Polygons
    End Function

    ''' <summary>
    ''' Same ring walk as GetShapesPolygon, dropping each ring's closing vertex the same way. The
    ''' only difference is that parts are added with FromOrderedBlock instead of FromShapeFile, so
    ''' any change to ring extraction belongs in both.
    ''' </summary>
    Private Function GetShapesPolygonForSpatialQuery(ByVal RecordNumbers() As Integer) As Polygon()
        Dim Polygons(RecordNumbers.Length - 1) As Polygon
        Dim ThePoint As PointR
        Dim MultiPolys As MultiObject

        Dim NewMultiPoint As MultiPoint
        Dim NewPointShape As PointShape

        For Ctr1 As Integer = 0 To RecordNumbers.Length - 1
            MultiPolys = ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(RecordNumbers(Ctr1) - 1)
            Polygons(Ctr1) = New Polygon

            For Ctr As Integer = 0 To MultiPolys.NumberOfParts - 1
                NewMultiPoint = New MultiPoint()
                If Ctr < MultiPolys.NumberOfParts - 1 Then
                    For Ctr2 As Integer = MultiPolys.Parts(Ctr) To MultiPolys.Parts(Ctr + 1) - 2
                        ThePoint = MultiPolys.Points(Ctr2)
                        NewPointShape = New PointShape()
                        With NewPointShape
                            .X = ThePoint.X
                            .Y = ThePoint.Y
                        End With

                        NewMultiPoint.Points.Add(NewPointShape)
                    Next
                Else
                    For Ctr2 As Integer = MultiPolys.Parts(Ctr) To MultiPolys.NumberOfPoints - 2
                        ThePoint = MultiPolys.Points(Ctr2)
                        NewPointShape = New PointShape()
                        With NewPointShape
                            .X = ThePoint.X
                            .Y = ThePoint.Y
                        End With

                        NewMultiPoint.Points.Add(NewPointShape)
                    Next
                End If

                Polygons(Ctr1).Parts.CustomAdd(NewMultiPoint, Geometry.Parts.AddMultiPointType.FromOrderedBlock)
            Next
        Next

        Return Polygons
    End Function

    ''' <summary>
    ''' Builds one MultiLine per record, with one LineShape per part. Part bounds come from Parts as
    ''' in GetShapesPolygon, but the loops run to Parts(k+1) - 1 and NumberOfPoints - 1, keeping
    ''' every vertex. Example: Parts {0, 4} with 9 points gives lines over indices 0..3 and 4..8.
    ''' </summary>
    Private Function GetShapesMultiLine(ByVal RecordNumbers() As Integer) As MultiLine()
        Dim Lines As LineShape
        Dim MultiLines(RecordNumbers.Length - 1) As MultiLine
        ' ThePoint is a scratch value reused for every vertex. Each PointShape receives its own
        ' copy of the X and Y doubles, so the reuse doesn't link vertices together.
        Dim ThePoint As PointR = New PointR()
        Dim MultiPolys As MultiObject

        For Ctr1 As Integer = 0 To RecordNumbers.Length - 1
            MultiPolys = ShapeFileFunctions.QueryPolyTypeByRecordNumberFast(RecordNumbers(Ctr1) - 1)
            MultiLines(Ctr1) = New MultiLine

            For Ctr As Integer = 0 To MultiPolys.NumberOfParts - 1
                Lines = New LineShape()

                If Ctr < MultiPolys.NumberOfParts - 1 Then
                    For Ctr2 As Integer = MultiPolys.Parts(Ctr) To MultiPolys.Parts(Ctr + 1) - 1
                        Dim PointShape As New PointShape
                        ThePoint.X = MultiPolys.Points(Ctr2).X
                        ThePoint.Y = MultiPolys.Points(Ctr2).Y
                        With PointShape
                            .X = ThePoint.X
                            .Y = ThePoint.Y
                        End With
                        Lines.Points.Add(PointShape)
                    Next
                Else
                    For Ctr2 As Integer = MultiPolys.Parts(Ctr) To MultiPolys.NumberOfPoints - 1
                        Dim PointShape As New PointShape
                        ThePoint.X = MultiPolys.Points(Ctr2).X
                        ThePoint.Y = MultiPolys.Points(Ctr2).Y
                        With PointShape
                            .X = ThePoint.X
                            .Y = ThePoint.Y
                        End With
                        Lines.Points.Add(PointShape)
                    Next
                End If

                MultiLines(Ctr1).Lines.Add(Lines)
            Next
        Next

        Return MultiLines
    End Function

    ''' <summary>
    ''' Builds one PointShape per record from the single Point that QueryPointByRecordNumber returns
    ''' for the zero-based index; only X and Y are taken.
    ''' </summary>
    Private Function GetShapesPointShape(ByVal RecordNumbers() As Integer) As PointShape()
        Dim MultiPoints As MultiObject
        Dim PointShapes(RecordNumbers.Length - 1) As PointShape
        For Ctr As Integer = 0 To RecordNumbers.Length - 1
            MultiPoints = ShapeFileFunctions.QueryPointByRecordNumber(RecordNumbers(Ctr) - 1)
            PointShapes(Ctr) = New PointShape
            With PointShapes(Ctr)
                .X = MultiPoints.Point.X
                .Y = MultiPoints.Point.Y
            End With
        Next

        Return PointShapes
    End Function

    ''' <summary>
    ''' Builds one MultiPoint per record, copying every entry of the record's Points array in order.
    ''' A record whose Points array is empty yields an empty MultiPoint.
    ''' </summary>
    Private Function GetShapesMultiPoint(ByVal RecordNumbers() As Integer) As MultiPoint()
        Dim MultiPoints As MultiObject
        Dim TheMultiPoints(RecordNumbers.Length - 1) As MultiPoint

        For Ctr As Integer = 0 To RecordNumbers.Length - 1
            MultiPoints = ShapeFileFunctions.QueryMultiPointTypeByRecordNumber(RecordNumbers(Ctr) - 1)
            TheMultiPoints(Ctr) = New MultiPoint()
            For Ctr2 As Integer = 0 To MultiPoints.Points.Length - 1
                TheMultiPoints(Ctr).Points.Add(New PointShape(MultiPoints.Points(Ctr2).X, MultiPoints.Points(Ctr2).Y))
            Next
        Next

        Return TheMultiPoints
    End Function

    ''' <summary>
    ''' Returns the 1-based record numbers that relate to SearchingBaseShape as
    ''' SpatialQueryContainment asks, always with VisibleRecordsOnly set to False.
    ''' </summary>
    Public Function SpatialQuery(ByVal SearchingBaseShape As BaseShape, ByVal SpatialQueryContainment As SpatialQueryContainment) As Integer()
        Dim RecordNumbers() As Integer

        If Not ShapeFileFunctions.ShapeFileLoaded Then
            Throw New Exception("Shape file not loaded.")
        End If

        Try
            RecordNumbers = GetRecordNumbersBySpatialQuery(SearchingBaseShape, SpatialQueryContainment, False)
        Catch
            Throw
        End Try

        Return RecordNumbers
    End Function

    ''' <summary>
    ''' Same as the two-argument overload, but the caller's VisibleRecordsOnly is passed down to the
    ''' per-layer query helper.
    ''' </summary>
    Public Function SpatialQuery(ByVal SearchingBaseShape As BaseShape, ByVal SpatialQueryContainment As SpatialQueryContainment, ByVal VisibleRecordsOnly As Boolean) As Integer()
        Dim RecordNumbers() As Integer

        If Not ShapeFileFunctions.ShapeFileLoaded Then
            Throw New Exception("Shape file not loaded.")
        End If

        Try
            RecordNumbers = GetRecordNumbersBySpatialQuery(SearchingBaseShape, SpatialQueryContainment, VisibleRecordsOnly)
        Catch
            Throw
        End Try

        Return RecordNumbers
    End Function

    ''' <summary>
    ''' Finds records under a screen rectangle. The rectangle's top-left pixel becomes the world
    ''' corner. Its pixel width and height become world lengths by measuring, in world units, from
    ''' the top-left corner to the top-right and bottom-left corners. The resulting world rectangle
    ''' drives GetRecordNumbersBySpatialQuery.
    ''' </summary>
    Public Function CanvasQuery(ByVal MapExtent As RectangleR, ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer, ByVal SearchRectangleF As System.Drawing.RectangleF, Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim RecordNumbers() As Integer

        If Not ShapeFileFunctions.ShapeFileLoaded Then
            Throw New Exception("Shape file not loaded.")
        End If

        Try
            Dim ThePointF1 As New PointF
            Dim ThePointF2 As New PointF
            Dim TheRectangle As New StraightRectangle

            ' ThePointF1 is the top-right corner. Its world distance from the top-left corner is
            ' the search width, held in WorldRadius.
            ThePointF1.X = SearchRectangleF.X + SearchRectangleF.Width
            ThePointF1.Y = SearchRectangleF.Y

            ' The screen point at the bottom end of the left edge gives the height in world units.
            ThePointF2.X = SearchRectangleF.X
            ThePointF2.Y = SearchRectangleF.Y + SearchRectangleF.Height

            ' CInt rounds the corner to whole pixels before conversion, while the two distances
            ' are measured from the exact float corner. A fractional X or Y can therefore shift
            ' the world box by up to half a pixel.
            Dim SearchPoint As PointR = MapGeometry.ToWorldCoordinates(MapExtent, CanvasWidth, CanvasHeight, CInt(SearchRectangleF.X), CInt(SearchRectangleF.Y), 0)
            Dim WorldRadius As Double = MapGeometry.GetDistanceWorldCoordinates(MapExtent, CanvasWidth, CanvasHeight, ThePointF1, SearchRectangleF.Left, SearchRectangleF.Top, 0)
            Dim WorldHeight As Double = MapGeometry.GetDistanceWorldCoordinates(MapExtent, CanvasWidth, CanvasHeight, ThePointF2, SearchRectangleF.Left, SearchRectangleF.Top, 0)

            TheRectangle.UpperLeftPoint = New PointShape(SearchPoint)
            ' The world search area has the converted width and height. It grows to the
            ' right and downward, with Y decreasing, from the top-left corner.
            TheRectangle.LowerRightPoint = New PointShape(SearchPoint.X + WorldRadius, SearchPoint.Y - WorldHeight)

            ' Line, polygon and multipoint layers first ask for Contained records and widen to
            ' Containing only when none are found. Point layers go straight to Containing. All
            ' three variants of each family follow the same rule. A ShapeType outside these twelve
            ' cases leaves RecordNumbers Nothing.
            Select Case ShapeType
                Case ShapeTypeEnum.PolyLine
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.PolyLineZ
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.PolyLineM
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.Polygon
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.PolygonZ
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.PolygonM
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.MultiPoint
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.MultiPointM
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.MultiPointZ
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.Point
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                Case ShapeTypeEnum.PointZ
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                Case ShapeTypeEnum.PointM
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheRectangle, SpatialQueryContainment.Containing, VisibleRecordsOnly)
            End Select
        Catch
            Throw
        End Try

        Return RecordNumbers
    End Function

    ''' <summary>
    ''' Finds records near a screen point within a pixel radius. The centre is converted to world
    ''' coordinates. The radius becomes a world length by measuring to a point Radius pixels to its
    ''' right. Example: a 5-pixel radius on a canvas where one pixel spans 2 world units across
    ''' gives a world radius of 10, used for both axes of the Ellipse.
    ''' </summary>
    Public Function CanvasQuery(ByVal MapExtent As RectangleR, ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer, ByVal SearchPointF As PointF, ByVal Radius As Single, Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim RecordNumbers() As Integer

        If Not ShapeFileFunctions.ShapeFileLoaded Then
            Throw New Exception("Shape file not loaded.")
        End If

        Try
            Dim ThePointF As New PointF
            Dim ThePointF2 As New PointF
            Dim TheEllipse As New Ellipse

            ' The offset is horizontal only, so the world radius follows the horizontal scale, and
            ' the circle uses the same value for both axes.
            ThePointF.X = SearchPointF.X + Radius
            ThePointF.Y = SearchPointF.Y

            Dim SearchPoint As PointR = MapGeometry.ToWorldCoordinates(MapExtent, CanvasWidth, CanvasHeight, CInt(SearchPointF.X), CInt(SearchPointF.Y), 0)
            Dim WorldRadius As Double = MapGeometry.GetDistanceWorldCoordinates(MapExtent, CanvasWidth, CanvasHeight, ThePointF, SearchPointF, 0)

            TheEllipse = New Ellipse(New PointShape(SearchPoint), WorldRadius, WorldRadius)

            ' Line and polygon layers use the same Contained-then-Containing fallback as the
            ' rectangle overload. Here multipoint layers go straight to Containing, as point
            ' layers do.
            Select Case ShapeType
                Case ShapeTypeEnum.PolyLine
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.PolyLineZ
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.PolyLineM
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.Polygon
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.PolygonZ
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.PolygonM
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Contained, VisibleRecordsOnly)

                    If RecordNumbers.GetLength(0) = 0 Then
                        RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                    End If
                Case ShapeTypeEnum.MultiPoint
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                Case ShapeTypeEnum.MultiPointZ
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                Case ShapeTypeEnum.MultiPointM
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                Case ShapeTypeEnum.Point
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                Case ShapeTypeEnum.PointZ
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Containing, VisibleRecordsOnly)
                Case ShapeTypeEnum.PointM
                    RecordNumbers = GetRecordNumbersBySpatialQuery(TheEllipse, SpatialQueryContainment.Containing, VisibleRecordsOnly)
            End Select

            ' With more than one hit, the array is reordered nearest first by distance from the
            ' search centre; a single hit or none is returned unchanged. The whole reordered array
            ' is returned, not just the nearest record.
            If RecordNumbers.GetLength(0) > 1 Then
                RecordNumbers = GetClosestRecordToPointShape(RecordNumbers, New PointShape(SearchPoint), ShapeType)
            End If
        Catch
            Throw
        End Try

        Return RecordNumbers
    End Function

    ''' <summary>
    ''' Measures each record's shortest distance to PointShape, fetching its geometry through
    ''' GetShape one record at a time. It then sorts Records ascending by that distance with an
    ''' exchange sort that swaps records and distances together. Records is reordered in place and
    ''' returned, so the caller's array and the result are the same array.
    ''' </summary>
    Private Function GetClosestRecordToPointShape(ByVal Records() As Integer, ByVal PointShape As PointShape, ByVal ShapeType As ShapeTypeEnum) As Integer()
        Dim Distances(Records.Length - 1) As Double
        Dim TempDistanceLoop As Double
        Dim TempRecord As Integer

        For Ctr As Integer = 0 To Records.Length - 1
            ' Both unit arguments are metres and the measure is the shortest distance; the values
            ' only need to be comparable with one another for the sort.
            Distances(Ctr) = GetShape(Records(Ctr)).DistanceTo(PointShape, Geometry.MapLengthUnits.metres, Geometry.MapLengthUnits.metres, DistanceTypes.Shortest)
        Next

        ' Example: records {10, 20, 30} at distances {3, 1, 2}. The pass for Ctr 0 swaps 20 to the
        ' front, and the pass for Ctr 1 swaps 30 forward, giving {20, 30, 10}. Each outer pass
        ' leaves the smallest remaining distance at position Ctr.
        For Ctr As Integer = 0 To Records.Length - 1
            For Ctr2 As Integer = Ctr + 1 To Records.Length - 1
                If Ctr <> Ctr2 Then
                    If Distances(Ctr) > Distances(Ctr2) Then
                        TempRecord = Records(Ctr)
                        Records(Ctr) = Records(Ctr2)
                        Records(Ctr2) = TempRecord

                        TempDistanceLoop = Distances(Ctr)
                        Distances(Ctr) = Distances(Ctr2)
                        Distances(Ctr2) = TempDistanceLoop
                    End If
                End If
            Next
        Next

        Return Records
    End Function

    ''' <summary>
    ''' Routes a query to the helper for the layer's geometry family, with the plain, M and Z
    ''' variants sharing one helper. Both SpatialQuery overloads and both CanvasQuery overloads end
    ''' here. A ShapeType outside these cases returns Nothing.
    ''' </summary>
    Private Function GetRecordNumbersBySpatialQuery(ByVal SearchingBaseShape As BaseShape, ByVal SpatialQueryContainment As SpatialQueryContainment, Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim RecordNumbers() As Integer

        Select Case ShapeType
            Case ShapeTypeEnum.Polygon, ShapeTypeEnum.PolygonM, ShapeTypeEnum.PolygonZ
                RecordNumbers = PolygonLayerSpatialQuery(SearchingBaseShape, SpatialQueryContainment, VisibleRecordsOnly)
            Case ShapeTypeEnum.PolyLine, ShapeTypeEnum.PolyLineM, ShapeTypeEnum.PolyLineZ
                RecordNumbers = PolyLineLayerSpatialQuery(SearchingBaseShape, SpatialQueryContainment, VisibleRecordsOnly)
            Case ShapeTypeEnum.Point, ShapeTypeEnum.PointM, ShapeTypeEnum.PointZ
                RecordNumbers = PointLayerSpatialQuery(SearchingBaseShape, SpatialQueryContainment, VisibleRecordsOnly)
            Case ShapeTypeEnum.MultiPoint, ShapeTypeEnum.MultiPointM, ShapeTypeEnum.MultiPointZ
                RecordNumbers = MultiPointLayerSpatialQuery(SearchingBaseShape, SpatialQueryContainment, VisibleRecordsOnly)
        End Select

        Return RecordNumbers
    End Function

#Region "Polygon"
    ''' <summary>
    ''' Picks the polygon-layer query by the runtime type of SearchingBaseShape. Polygons and
    ''' ellipses go straight to the shared area-shape helper, and a StraightRectangle is first
    ''' turned into a Polygon by ToPolygon so it takes the same path. The TypeOf tests run in order
    ''' and the first match wins. A shape matching none of them leaves ReturnedRecords Nothing.
    ''' </summary>
    Private Function PolygonLayerSpatialQuery(ByVal SearchingBaseShape As BaseShape, ByVal SpatialQueryContainment As SpatialQueryContainment, Optional ByVal VisibleRecordsOnly As Boolean = False) As Integer()
        Dim ReturnedRecords() As Integer
        If TypeOf SearchingBaseShape Is Polygon Then
            Dim Polygon As Polygon = CType(SearchingBaseShape, Polygon)

            ReturnedRecords = BaseAreaShapeToPolygonLayerSpatialQueryContainment(Polygon, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is Ellipse Then
            Dim Ellipse As Ellipse = CType(SearchingBaseShape, Ellipse)

            ReturnedRecords = BaseAreaShapeToPolygonLayerSpatialQueryContainment(Ellipse, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is StraightRectangle Then
            Dim Rectangle As StraightRectangle = CType(SearchingBaseShape, StraightRectangle)

            ReturnedRecords = BaseAreaShapeToPolygonLayerSpatialQueryContainment(Rectangle.ToPolygon, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is LineShape Then
            Dim LineShape As LineShape = CType(SearchingBaseShape, LineShape)

            ReturnedRecords = LineShapeToPolygonLayerSpatialQueryContainment(LineShape, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is MultiLine Then
            Dim MultiLine As MultiLine = CType(SearchingBaseShape, MultiLine)

            ReturnedRecords = MultiLineToPolygonLayerSpatialQueryContainment(MultiLine, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is PointShape Then
            Dim PointShape As PointShape = CType(SearchingBaseShape, PointShape)

            ReturnedRecords = PointShapeToPolygonLayerSpatialQueryContainment(PointShape, SpatialQueryContainment, VisibleRecordsOnly)
        ElseIf TypeOf SearchingBaseShape Is MultiPoint Then
            Dim MultiPoint As MultiPoint = CType(SearchingBaseShape, MultiPoint)

            ReturnedRecords = MultiPointToPolygonLayerSpatialQueryContainment(MultiPoint, SpatialQueryContainment, VisibleRecordsOnly)
        End If

        Return ReturnedRecords
    End Function
#End Region
#End Region
End Class
