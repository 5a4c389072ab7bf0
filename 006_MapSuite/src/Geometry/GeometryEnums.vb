' Enumerations for measurement units and geometry options. The tracking shapes keep area in square
' metres and lengths in metres, and convert them into the area and length units listed here.
Option Explicit On
Option Strict On

Namespace Geometry
    Public Enum DistanceTypes
        Shortest
        Longest
    End Enum

    Public Enum FromVertex
        First
        Last
    End Enum

    Public Enum MapAreaUnits
        squareinches
        squarecm
        squarefeet
        squaremetres
        squareyards
        ares
        acres
        hectares
        squaremiles
        squarekm
        sqUSsurveyfeet
        UStownships
    End Enum

    Public Enum MapLengthUnits
        inches
        feet
        yards
        centimetres
        miles
        metres
        kilometres
        DecimalDegrees
    End Enum

    Public Enum RingOrderEnum
        ClockWise
        CounterClockWise
    End Enum

    Public Enum RingTypeEnum
        OuterRing
        InnerRing
    End Enum

    Public Enum TemperatureUnits
        Fahrenheit
        Celsius
    End Enum

    ''' <summary>
    ''' The first eight names repeat MapLengthUnits in the same order, so their numeric values
    ''' match; Scale and None come after them.
    ''' </summary>
    Public Enum ThresholdUnits
        inches
        feet
        yards
        centimetres
        miles
        metres
        kilometres
        DecimalDegrees
        Scale
        None
    End Enum

    Public Enum UnitSystem
        Imperial
        Metric
    End Enum
End Namespace
