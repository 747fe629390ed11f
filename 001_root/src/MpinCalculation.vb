''' <summary>
''' The company's MPIN calculation (the monthly payroll contributions return).
''' </summary>
Public Class MpinCalculation
End Class
