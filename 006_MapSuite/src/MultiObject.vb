' Holds one record's geometry in map coordinates and converts it to canvas coordinates through
' MapGeometry.ToCanvasCoordinates for a given extent and canvas size. A record is either a single
' Point, or a flat Points array split into parts by the start indexes in Parts. Separate methods
' build a screen point, a multipoint, lines, or polygons. The generalized polygon method also
' passes each part through MapGeometry.GeneralizePointFs and drops weak parts, and the clipped
' method then clips that result to the canvas. NumberOfParts, NumberOfPoints, Parts and Points
' must be filled consistently before any multi-part method is called.
Imports MapSuite.Geometry
Imports GalriLix
Friend Structure MultiObject

    Dim RecordNumber As Integer
    Dim ContentLength As Integer
    Dim ShapeType As ShapeTypeEnum
    Dim XMin As Double
    Dim YMin As Double
    Dim XMax As Double
    Dim YMax As Double
    Dim Point As PointR
    Dim NumberOfParts As Integer
    Dim NumberOfPoints As Integer
    ''' <summary>
    ''' Each entry is the index in Points where a part starts. With Parts = {0, 4} and
    ''' NumberOfPoints = 9, part 0 is points 0..3 and part 1 is points 4..8.
    ''' </summary>
    Dim Parts() As Integer
    Dim Points() As PointR

    Public Function ToScreenPointF(ByVal CurrentExtent As RectangleR, ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer) As GalriLix.Drawing.PointF
        ' Uses only the single Point and ignores Points and Parts.
        Return MapGeometry.ToCanvasCoordinates(CurrentExtent, CanvasWidth, CanvasHeight, Point.X, Point.Y)
    End Function

    Public Function ToScreenMultiPointF(ByVal CurrentExtent As RectangleR, ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer) As MultiPointF
        Dim myMultiPointF As New MultiPointF
        ' Produces one screen point per Points entry and ignores Parts. An empty Points array
        ' gives an empty result.
        ReDim myMultiPointF.Points(Points.Length - 1)
        For i As Integer = 0 To Points.Length - 1
            myMultiPointF.Points(i) = MapGeometry.ToCanvasCoordinates(CurrentExtent, CanvasWidth, CanvasHeight, Points(i).X, Points(i).Y)
        Next
        Return myMultiPointF
    End Function

    Public Function ToScreenMultiLineF(ByVal CurrentExtent As RectangleR, ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer) As MultiLineF
        Dim myMultiLineF As New MultiLineF
        Dim myMultiPointF As MultiPointF
        Dim myCount As Integer
        Dim myPartIndex As Integer
        Dim myPointIndex As Integer
        Dim myPointIndex2 As Integer

        'Dimension the Lines to the number of Parts
        ReDim myMultiLineF.Parts(NumberOfParts - 1)

        'Loop through the Parts
        For myPartIndex = 0 To NumberOfParts - 1
            myMultiPointF = New MultiPointF

            'Loop through the Points
            myCount = 0
            ' Only the last part has no following start index, so it runs to NumberOfPoints - 1
            ' instead.
            If myPartIndex < NumberOfParts - 1 Then
                For myPointIndex = Parts(myPartIndex) To Parts(myPartIndex + 1) - 1
                    ' The array grows by one element per point. A part whose start equals the next
                    ' start gets no points and keeps Points as Nothing.
                    ReDim Preserve myMultiPointF.Points(myCount)
                    myMultiPointF.Points(myCount) = MapGeometry.ToCanvasCoordinates(CurrentExtent, CanvasWidth, CanvasHeight, Points(myPointIndex).X, Points(myPointIndex).Y)
                    myCount += 1
                Next
            Else
                For myPointIndex2 = Parts(myPartIndex) To NumberOfPoints - 1
                    ReDim Preserve myMultiPointF.Points(myCount)
                    myMultiPointF.Points(myCount) = MapGeometry.ToCanvasCoordinates(CurrentExtent, CanvasWidth, CanvasHeight, Points(myPointIndex2).X, Points(myPointIndex2).Y)
                    myCount += 1
                Next
            End If
            myMultiLineF.Parts(myPartIndex) = myMultiPointF
        Next

        Return myMultiLineF
    End Function

    Public Function ToScreenPolygonF(ByVal CurrentExtent As RectangleR, ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer) As PolygonF
        Dim myPolygonF As New PolygonF
        Dim myMultiPointF As MultiPointF
        Dim myCount As Integer
        Dim myPartIndex As Integer
        Dim myPointIndex As Integer
        Dim myPointIndex2 As Integer


        'Dimension the Polygon to the number of Parts
        ReDim myPolygonF.Parts(NumberOfParts - 1)

        'Loop through the Parts
        For myPartIndex = 0 To NumberOfParts - 1

            If myPartIndex < NumberOfParts - 1 Then
                ' The size Parts(i+1) - Parts(i) - 2 leaves out the last stored point of each
                ' part. With Parts = {0, 5} and NumberOfPoints = 9, part 0 takes indexes 0..3 and
                ' part 1 takes 5..7.
                ReDim myMultiPointF.Points(Parts(myPartIndex + 1) - Parts(myPartIndex) - 2)
                myCount = 0

                'Loop through the Points
                For myPointIndex = Parts(myPartIndex) To Parts(myPartIndex + 1) - 2
                    myMultiPointF.Points(myCount) = MapGeometry.ToCanvasCoordinates(CurrentExtent, CanvasWidth, CanvasHeight, Points(myPointIndex).X, Points(myPointIndex).Y)
                    myCount += 1
                Next
                myPolygonF.Parts(myPartIndex) = myMultiPointF
            Else
                ReDim myMultiPointF.Points(NumberOfPoints - Parts(myPartIndex) - 2)
                myCount = 0

                'Loop through the Points
                For myPointIndex2 = Parts(myPartIndex) To NumberOfPoints - 2
                    myMultiPointF.Points(myCount) = MapGeometry.ToCanvasCoordinates(CurrentExtent, CanvasWidth, CanvasHeight, Points(myPointIndex2).X, Points(myPointIndex2).Y)
                    myCount += 1
                Next
                myPolygonF.Parts(myPartIndex) = myMultiPointF
            End If


        Next

        Return myPolygonF
    End Function

    ''' <summary>
    ''' Kept parts are packed into the result in order through myNewPartCount, so output part
    ''' indexes can differ from input part indexes. If no part survives, Parts is never dimensioned
    ''' and stays Nothing.
    ''' </summary>
    Friend Function ToGeneralizedScreenPolygonF(ByVal CurrentExtent As RectangleR, ByVal CanvasWidth As Integer, ByVal CanvasHeight As Integer, ByVal Tolerance As Integer) As PolygonF
        Dim myPolygonF As New PolygonF
        Dim myCount As Integer
        Dim myPartIndex As Integer
        Dim myPointIndex As Integer
        Dim myPointIndex2 As Integer
        Dim myNewPartCount As Integer
        Dim myMultiPointF As MultiPointF
        Dim myPointFs() As GalriLix.Drawing.PointF


        'Loop through the Parts
        For myPartIndex = 0 To NumberOfParts - 1

            If myPartIndex < NumberOfParts - 1 Then
                ReDim myPointFs(Parts(myPartIndex + 1) - Parts(myPartIndex) - 2)
                myCount = 0

                'Loop through the Points
                For myPointIndex = Parts(myPartIndex) To Parts(myPartIndex + 1) - 2
                    myPointFs(myCount) = MapGeometry.ToCanvasCoordinates(CurrentExtent, CanvasWidth, CanvasHeight, _
                        Points(myPointIndex).X, Points(myPointIndex).Y)
                    myCount += 1
                Next
                ' A part is kept only if generalization returns an array of at least two points; a
                ' Nothing result or a single point drops the part.
                myMultiPointF.Points = MapGeometry.GeneralizePointFs(myPointFs, Tolerance)
                If myMultiPointF.Points IsNot Nothing Then
                    If myMultiPointF.Points.GetLength(0) >= 2 Then
                        ReDim Preserve myPolygonF.Parts(myNewPartCount)
                        myPolygonF.Parts(myNewPartCount) = myMultiPointF
                        myNewPartCount += 1
                    End If
                End If
            Else
                ReDim myPointFs(NumberOfPoints - Parts(myPartIndex) - 1)
                myCount = 0

                'Loop through the Points
                For myPointIndex2 = Parts(myPartIndex) To NumberOfPoints - 1
                    myPointFs(myCount) = MapGeometry.ToCanvasCoordinates(CurrentExtent, CanvasWidth, CanvasHeight, Points(myPointIndex2).X, Points(myPointIndex2).Y)
                    myCount += 1
                Next
                myMultiPointF.Points = MapGeometry.GeneralizePointFs(myPointFs, Tolerance)
                If myMultiPointF.Points IsNot Nothing Then
                    If myMultiPointF.Points.GetLength(0) >= 2 Then
                        ReDim Preserve myPolygonF.Parts(myNewPartCount)
                        myPolygonF.Parts(myNewPartCount) = myMultiPointF
                        myNewPartCount += 1
                    End If
                End If
            End If


        Next

        Return myPolygonF
    End Function

    Friend Function ToGeneralizedAndClippedScreenPolygonF(ByVal CurrentExtent As RectangleR, ByVal Canvaswidth As Integer, ByVal CanvasHeight As Integer, ByVal Tolerance As Integer) As PolygonF
        Dim myPolygonF As PolygonF = ToGeneralizedScreenPolygonF(CurrentExtent, Canvaswidth, CanvasHeight, Tolerance)
        ' The clip rectangle runs from (0, 0) to the canvas width and height, so only the visible
        ' canvas area remains after generalization.
        Dim myClipRectangleF As New DrawingFP.RectangleFP(0, 0, Canvaswidth, CanvasHeight)
        Return MapGeometry.ClipPolygonFToRectangleF(myPolygonF, myClipRectangleF)
    End Function

End Structure
