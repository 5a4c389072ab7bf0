Option Explicit On
Option Strict On
''' <summary>
''' Chooses which range of colours a layer may draw from.
''' </summary>
Public Enum ColorType
    All 'this means user wants all colors to be available for a layer. It goes for fascinating colors also, such as white color
    Pastel 'only pastel like colors without high contrast
    Bright 'only bright and strong colors 
End Enum
