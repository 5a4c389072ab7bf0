' Pairs one record's map object with its arrays of symbol and text-symbol collections.
Option Explicit On
Option Strict On

Friend Structure DrawingObject
    Dim RecordNumber As Integer
    Dim MapObject As MultiObject
    Dim Symbols() As SymbolCollection
    Dim TextSymbols() As TextSymbolCollection
End Structure
