''' <summary>
''' The currencies the company works with.
''' </summary>
Public Class Currencies
End Class
