Imports Newtonsoft.Json

''' <summary>
''' A catalog city. Some callers know its fields under other names: ID_Country is Country_ID,
''' Country is Country_Code, and Code is Name, because the catalog has no separate city code.
''' </summary>
Public Class Root_City
    Public Property ID As Integer
    Public Property Country_ID As Integer
    Public Property Country_Code As String
    Public Property Municipality_id As Integer?
    Public Property Name As String
    Public Property Name_MK As String
    Public Property Name_EN As String
    Public Property Name_SQ As String
    Public Property Active As Boolean
    Public Property Sort_Order As Integer

    <JsonIgnore>
    Public Property ID_Country As Integer
        Get
            Return Country_ID
        End Get
        Set(value As Integer)
            Country_ID = value
        End Set
    End Property

    <JsonIgnore>
    Public Property Country As String
        Get
            Return Country_Code
        End Get
        Set(value As String)
            Country_Code = value
        End Set
    End Property

    <JsonIgnore>
    Public Property Code As String
        Get
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property
End Class
