''' <summary>
''' The company's fixed assets.
''' </summary>
Public Class Fixed_Assets
End Class
