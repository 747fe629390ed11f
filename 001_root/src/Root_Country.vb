''' <summary>
''' A catalog country. Code is the ISO letter code, e.g. MK.
''' </summary>
Public Class Root_Country
    Public Property ID As Integer
    Public Property Code As String
    Public Property Name As String
    Public Property Name_MK As String
    Public Property Name_EN As String
    Public Property Name_SQ As String
    Public Property Active As Boolean
    Public Property Sort_Order As Integer
End Class
