''' <summary>
''' The orientation of a printed page.
''' </summary>
Public Enum PrintPage_Orientation
    Portrait
    Landscape
End Enum
