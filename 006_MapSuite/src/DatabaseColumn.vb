' Describes one table column by its name, data type, length and decimal length.
Option Explicit On
Option Strict On

Public Structure DatabaseColumn
    Dim Name As String
    Dim FieldType As FieldDataType
    Dim Length As Short
    Dim DecimalLength As Short
End Structure
