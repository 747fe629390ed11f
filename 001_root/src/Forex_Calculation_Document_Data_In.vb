''' <summary>
''' One document of a FOREX calculation batch (Forex_Calculation_Data_In.List).
''' </summary>
Public Class Forex_Calculation_Document_Data_In
End Class
