Imports Newtonsoft.Json
''' <summary>
''' The articles of one company, read from its Prefix & "articles" table (no prefix for a company
''' built from a live connection).
''' </summary>
Public Class Articles
    Private ReadOnly Parent_Company As Company
    Private Loaded As Boolean

    Public Sub New(Company As Company)
        Parent_Company = Company
    End Sub

    ''' <summary>
    ''' Starts empty, so a caller can fill it by hand; a read replaces it outright.
    ''' </summary>
    Public Property List As New List(Of Article)

    ''' <summary>
    ''' Without Force the table is read only when the list was never read and is still empty, so
    ''' a list a caller filled is kept. A failed read throws and leaves List as it was.
    ''' </summary>
    Public Sub Reload(Force As Boolean)
        If Not Force AndAlso (Loaded OrElse List.Count > 0) Then Return
        Dim connection = Parent_Company?.Parent_Connection
        If connection Is Nothing Then Throw New InvalidOperationException("Конекцијата за артиклите не е достапна.")

        Dim rows = connection.Get_Records(Parent_Company.Prefix & "articles", , "id")
        Dim loadedList = If(String.IsNullOrWhiteSpace(rows), Nothing, JsonConvert.DeserializeObject(Of List(Of Article))(rows))
        List = If(loadedList, New List(Of Article))
        Loaded = True
    End Sub
End Class
