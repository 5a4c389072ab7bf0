' Interaction modes for map input: selecting, panning, centring, zooming and tracking shapes,
' several of which match the tracker classes.
Option Explicit On
Option Strict On

Namespace PocketPCEdition
    Public Enum ModeType
        Selection
        SelectFeatures
        SelectMapShapes
        Pan
        Center
        ZoomIn
        ZoomOut
        TrackRectangle
        TrackEllipse
        TrackCircle
        TrackLine
        TrackPoint
        TrackPolygon
        TrackFreehand
        SelectFeaturesAndMapShapes
    End Enum
End Namespace
