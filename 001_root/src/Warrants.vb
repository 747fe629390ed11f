''' <summary>
''' The company's warrants (accounting entries).
''' </summary>
Public Class Warrants
End Class
