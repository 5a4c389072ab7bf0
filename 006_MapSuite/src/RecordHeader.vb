' Header of one shape record: its number, content length, shape type code and bounding extent.
Option Explicit On
Option Strict On

Friend Structure RecordHeader
    Dim RecordNumber As Integer
    Dim ContentLength As Integer
    Dim ShapeType As Integer
    Dim XMin As Double
    Dim YMin As Double
    Dim XMax As Double
    Dim YMax As Double
End Structure
