''' <summary>
''' The company's article groups.
''' </summary>
Public Class ArticlesGroups
End Class
