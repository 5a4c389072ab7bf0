Option Explicit On
Option Strict On

Imports System.Drawing

Public Enum AreaType
    Ellipse
    StraightRectangle
End Enum

Public Enum PointPlacement
    UpperLeft
    UpperCenter
    UpperRight
    RightCenter
    Center
    CenterLeft
    LowerLeft
    LowerCenter
    LowerRight
End Enum

Public Enum StyleType
    Regular
    Custom
End Enum

''' <summary>
''' Values are explicit and have gaps (2, 4, 6 and others are absent), so code that casts stored
''' integers depends on these exact numbers. Do not renumber.
''' </summary>
Public Enum ShapeTypeEnum
    Null = 0
    Point = 1
    PolyLine = 3
    Polygon = 5
    MultiPoint = 8
    PointZ = 11
    PolyLineZ = 13
    PolygonZ = 15
    MultiPointZ = 18
    PointM = 21
    PolyLineM = 23
    PolygonM = 25
    MultiPointM = 28
    MultiPatch = 31
End Enum

Public Enum FieldDataType
    fdtInteger
    fdtDouble
    fdtLogical
    fdtString
    fdtMemo
    fdtDate
End Enum

''' <summary>
''' Cross is fixed at 4, so no member has the value 3. Character is 5, and every later member
''' counts on from it.
''' </summary>
Public Enum PointStyleEnum
    Circle
    Square
    Triangle
    Cross = 4
    Character
    BitMap
    Custom
    Diamond
    Diamond2
    Star
    Star2
    ThickArrow
    ThinArrow
End Enum

Public Enum PanDirection
Up
Down
Left
Right		
End Enum

''' <summary>
''' None is 0, so an unassigned value means no scale bar.
''' </summary>
Public Enum ScaleBarLocationEnum
    None
    UpperLeft
    Lowerleft
    UpperRight
    LowerRight
End Enum

Public Enum SpatialQueryContainment
    FullyContaining ' Intersecting and geomopject contains the matching geometry.
    Containing ' Intersecting and geomoject contains any part of the matching geometry. It may not contain the whole geometry.
    Contained ' Intersecting and intersected part of the matching geometry is contained by object.
    Intersecting ' Intersecting yet none of the Containing, Sharing, Contained horizontal/vertical condition exists
    ContainingCentroid ' object's centroid is contained inside of the matching geometry
    Outside 'Intersecting/Skip disjoint shapes. Process the rest. You would have to work with those with Spatial Indexing to use effectively.
    FullyOutside ' Disjoint. objects bounding rectangle has no relation with the rectangle of the search geometry.
    None ' AS is. Work with all shapes in the given layer without checking for anything
End Enum
