''' <summary>
''' The company's staff.
''' </summary>
Public Class Staff
End Class
