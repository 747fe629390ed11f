''' <summary>
''' The JSON answer of the book-transfer endpoint.
''' </summary>
Public Class WebResponseMessage
End Class
