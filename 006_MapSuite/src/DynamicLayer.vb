' Keeps a named layer of map shapes with an active flag and a render time, and answers spatial
' queries over those shapes. SpatialQuery checks the kind of the query geometry and hands it to
' one of three private functions. Each function walks MapShapes in list order, applies the chosen
' containment mode through the geometry's Contains and Intersects calls, and adds each hit to a
' new BaseMapShapeCollection. The results hold the same shape objects as the layer. Dispose
' disposes every shape and then empties the collection.
Imports MapSuite.Geometry

Public Class DynamicLayer
    Inherits GeneralBase
    Implements IDisposable
    Private mName As String = ""
    Private mActive As Boolean = True
    ''' <summary>
    ''' Created with the layer, so MapShapes is ready to use unless the setter replaces it.
    ''' </summary>
    Private mMapShapes As BaseMapShapeCollection = New BaseMapShapeCollection

    ''' <summary>
    ''' Stays 0 until setRenderTime is called.
    ''' </summary>
    Private mRenderTime As Double

    ''' <summary>
    ''' This is the Layer's name
    ''' </summary>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    ''' <summary>
    ''' The time it takes for a layer to render
    ''' </summary>
    Public ReadOnly Property RenderTime() As Double
        Get
            Return mRenderTime
        End Get
    End Property

    ''' <summary>
    ''' Friend, so only code in this assembly sets the value that RenderTime reports.
    ''' </summary>
    Friend Sub setRenderTime(ByVal Value As Double)
        mRenderTime = Value
    End Sub

    ''' <summary>
    ''' True if layer is active, false if it is not
    ''' </summary>
    Public Property Active() As Boolean
        Get
            Return mActive
        End Get
        Set(ByVal Value As Boolean)
            mActive = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the MapShapes that this layer will hold
    ''' </summary>
    Public Property MapShapes() As BaseMapShapeCollection
        Get
            Return mMapShapes
        End Get
        Set(ByVal Value As BaseMapShapeCollection)
            ' Replaces the whole collection, and SpatialQuery and Dispose use whatever collection
            ' is set at the time.
            mMapShapes = Value
        End Set
    End Property

    Public Function SpatialQuery(ByVal SearchingBaseShape As BaseShape, ByVal SpatialQueryContainment As SpatialQueryContainment) As BaseMapShapeCollection
        ' Area is tested before line and point. A query shape of any other kind returns Nothing
        ' rather than an empty collection, so callers must check for Nothing.
        If TypeOf SearchingBaseShape Is BaseAreaShape Then
            Return GetMapShapeFromBaseAreaShapeQuery(CType(SearchingBaseShape, BaseAreaShape), SpatialQueryContainment)
        ElseIf TypeOf SearchingBaseShape Is BaseLineShape Then
            Return GetMapShapeFromBaseLineShapeQuery(CType(SearchingBaseShape, BaseLineShape), SpatialQueryContainment)
        ElseIf TypeOf SearchingBaseShape Is BasePointShape Then
            Return GetMapShapeFromBasePointShapeQuery(CType(SearchingBaseShape, BasePointShape), SpatialQueryContainment)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty collection when no shape matches or the layer is empty.
    ''' </summary>
    Private Function GetMapShapeFromBaseAreaShapeQuery(ByVal QueryBaseAreaShape As BaseAreaShape, ByVal SpatialQueryContainment As SpatialQueryContainment) As BaseMapShapeCollection
        Dim result As New BaseMapShapeCollection
        ' Each hit is added under its own Key. Two matching shapes with the same Key therefore
        ' make the result's Hashtable.Add throw, even if the layer stored them under different
        ' keys.
        For Each MapShape As BaseMapShape In MapShapes
            Select Case SpatialQueryContainment
                Case SpatialQueryContainment.Contained
                    ' Under Contained only area shapes can enclose the query area, so lines and
                    ' points never match here.
                    If TypeOf MapShape.BaseShape Is BaseAreaShape Then
                        Dim searchingBaseAreaShape As BaseAreaShape = CType(MapShape.BaseShape, BaseAreaShape)
                        If searchingBaseAreaShape.Contains(QueryBaseAreaShape) Then
                            result.Add(MapShape)
                        End If
                    End If
                Case SpatialQueryContainment.Containing
                    If TypeOf MapShape.BaseShape Is BaseAreaShape Then
                        Dim searchingBaseAreaShape As BaseAreaShape = CType(MapShape.BaseShape, BaseAreaShape)
                        ' Or evaluates both Contains and Intersects every time. Point shapes
                        ' further down are tested with Contains alone.
                        If QueryBaseAreaShape.Contains(searchingBaseAreaShape) Or _
                        QueryBaseAreaShape.Intersects(searchingBaseAreaShape) Then
                            result.Add(MapShape)
                        End If
                    ElseIf TypeOf MapShape.BaseShape Is BaseLineShape Then
                        Dim searchingBaseLineShape As BaseLineShape = CType(MapShape.BaseShape, BaseLineShape)
                        If QueryBaseAreaShape.Contains(searchingBaseLineShape) Or _
                        QueryBaseAreaShape.Intersects(searchingBaseLineShape) Then
                            result.Add(MapShape)
                        End If
                    ElseIf TypeOf MapShape.BaseShape Is BasePointShape Then
                        Dim searchingBasePointShape As BasePointShape = CType(MapShape.BaseShape, BasePointShape)
                        If QueryBaseAreaShape.Contains(searchingBasePointShape) Then
                            result.Add(MapShape)
                        End If
                    End If

                Case SpatialQueryContainment.ContainingCentroid
                    ' Tests the center of the shape's bounding envelope, which for a concave shape
                    ' may fall outside the shape itself. Example: an envelope from (0, 0) to (10,
                    ' 4) gives the point (5, 2).
                    If QueryBaseAreaShape.Contains(MapShape.BaseShape.Envelope.Center) Then
                        result.Add(MapShape)
                    End If

                Case SpatialQueryContainment.FullyContaining
                    ' Unlike Containing, this leaves out a shape that only crosses the boundary.
                    If QueryBaseAreaShape.Contains(MapShape.BaseShape) Then
                        result.Add(MapShape)
                    End If

                Case SpatialQueryContainment.FullyOutside
                    ' FullyOutside keeps shapes the query neither contains nor intersects. Point
                    ' geometry is checked only as PointShape or MultiPoint, so other point types
                    ' are never added in this mode.
                    If TypeOf MapShape.BaseShape Is BaseAreaShape Then
                        Dim searchingBaseAreaShape As BaseAreaShape = CType(MapShape.BaseShape, BaseAreaShape)
                        ' And also evaluates both calls for every shape.
                        If Not QueryBaseAreaShape.Contains(searchingBaseAreaShape) And Not QueryBaseAreaShape.Intersects(searchingBaseAreaShape) Then
                            result.Add(MapShape)
                        End If
                    ElseIf TypeOf MapShape.BaseShape Is BaseLineShape Then
                        Dim searchingBaseLineShape As BaseLineShape = CType(MapShape.BaseShape, BaseLineShape)
                        If Not QueryBaseAreaShape.Contains(searchingBaseLineShape) And Not QueryBaseAreaShape.Intersects(searchingBaseLineShape) Then
                            result.Add(MapShape)
                        End If
                    ElseIf TypeOf MapShape.BaseShape Is PointShape Then
                        Dim searchingPointShape As PointShape = CType(MapShape.BaseShape, PointShape)
                        If Not QueryBaseAreaShape.Contains(searchingPointShape) Then
                            result.Add(MapShape)
                        End If
                    ElseIf TypeOf MapShape.BaseShape Is MultiPoint Then
                        Dim searchingMultiPoint As MultiPoint = CType(MapShape.BaseShape, MultiPoint)
                        If Not QueryBaseAreaShape.Contains(searchingMultiPoint) And Not QueryBaseAreaShape.Intersects(searchingMultiPoint) Then
                            result.Add(MapShape)
                        End If
                    End If
                Case SpatialQueryContainment.Intersecting
                    ' A plain PointShape is not tested in this mode, so it never appears in an
                    ' Intersecting result.
                    If TypeOf MapShape.BaseShape Is BaseAreaShape Then
                        Dim searchingBaseAreaShape As BaseAreaShape = CType(MapShape.BaseShape, BaseAreaShape)
                        If QueryBaseAreaShape.Intersects(searchingBaseAreaShape) Then
                            result.Add(MapShape)
                        End If
                    ElseIf TypeOf MapShape.BaseShape Is BaseLineShape Then
                        Dim searchingBaseLineShape As BaseLineShape = CType(MapShape.BaseShape, BaseLineShape)
                        If QueryBaseAreaShape.Intersects(searchingBaseLineShape) Then
                            result.Add(MapShape)
                        End If
                    ElseIf TypeOf MapShape.BaseShape Is MultiPoint Then
                        Dim searchingMultiPoint As MultiPoint = CType(MapShape.BaseShape, MultiPoint)
                        If QueryBaseAreaShape.Intersects(searchingMultiPoint) Then
                            result.Add(MapShape)
                        End If
                    End If
                Case SpatialQueryContainment.Outside
                    ' Only Contains is tested, so a shape straddling the boundary counts as
                    ' Outside, whereas FullyOutside drops it.
                    If Not QueryBaseAreaShape.Contains(MapShape.BaseShape) Then
                        result.Add(MapShape)
                    End If
            End Select

        Next
        Return result
    End Function

    Private Function GetMapShapeFromBaseLineShapeQuery(ByVal QueryBaseLineShape As BaseLineShape, ByVal SpatialQueryContainment As SpatialQueryContainment) As BaseMapShapeCollection
        Dim result As New BaseMapShapeCollection
        For Each MapShape As BaseMapShape In MapShapes
            Select Case SpatialQueryContainment
                ' Keeps the layer's area shapes that enclose the query line.
                Case SpatialQueryContainment.Contained
                    If TypeOf MapShape.BaseShape Is BaseAreaShape Then
                        Dim searchingBaseAreaShape As BaseAreaShape = CType(MapShape.BaseShape, BaseAreaShape)
                        If searchingBaseAreaShape.Contains(QueryBaseLineShape) Then
                            result.Add(MapShape)
                        End If
                    End If
                Case SpatialQueryContainment.Containing

                Case SpatialQueryContainment.ContainingCentroid

                Case SpatialQueryContainment.FullyContaining

                Case SpatialQueryContainment.FullyOutside

                Case SpatialQueryContainment.Intersecting
                    ' Tests only area and line shapes, so point shapes are never added when
                    ' querying with a line.
                    If TypeOf MapShape.BaseShape Is BaseAreaShape Then
                        Dim searchingBaseAreaShape As BaseAreaShape = CType(MapShape.BaseShape, BaseAreaShape)
                        If QueryBaseLineShape.Intersects(searchingBaseAreaShape) Then
                            result.Add(MapShape)
                        End If
                    ElseIf TypeOf MapShape.BaseShape Is BaseLineShape Then
                        Dim searchingBaseLineShape As BaseLineShape = CType(MapShape.BaseShape, BaseLineShape)
                        If QueryBaseLineShape.Intersects(searchingBaseLineShape) Then
                            result.Add(MapShape)
                        End If
                    End If
            End Select

        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns a new collection, empty when nothing matches.
    ''' </summary>
    Private Function GetMapShapeFromBasePointShapeQuery(ByVal QueryBasePointShape As BasePointShape, ByVal SpatialQueryContainment As SpatialQueryContainment) As BaseMapShapeCollection
        Dim result As New BaseMapShapeCollection
        For Each MapShape As BaseMapShape In MapShapes
            Select Case SpatialQueryContainment
                ' Keeps the layer's area shapes that enclose the query point.
                Case SpatialQueryContainment.Contained
                    If TypeOf MapShape.BaseShape Is BaseAreaShape Then
                        Dim searchingBaseAreaShape As BaseAreaShape = CType(MapShape.BaseShape, BaseAreaShape)
                        If searchingBaseAreaShape.Contains(QueryBasePointShape) Then
                            result.Add(MapShape)
                        End If
                    End If
                Case SpatialQueryContainment.Containing

                Case SpatialQueryContainment.ContainingCentroid

                Case SpatialQueryContainment.FullyContaining

                Case SpatialQueryContainment.FullyOutside

            End Select
        Next
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim count As Integer
        ' Disposes by index, then Clear empties the list and, through OnClearComplete, the key
        ' table. A second call finds an empty collection and does nothing. Shapes handed out in
        ' earlier query results are disposed too, since they are the same objects.
        For count = 0 To MapShapes.Count - 1
            MapShapes(count).Dispose()
        Next
        MapShapes.Clear()
    End Sub

End Class
