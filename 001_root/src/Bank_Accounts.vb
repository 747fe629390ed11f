Imports Newtonsoft.Json
''' <summary>
''' The bank accounts of one company, read from its Prefix & "bank_accounts" table (no prefix for a
''' company built from a live connection).
''' </summary>
Public Class Bank_Accounts
    Private ReadOnly Parent_Company As Company
    Private Loaded As Boolean

    Public Sub New(Company As Company)
        Parent_Company = Company
    End Sub

    ''' <summary>
    ''' Starts empty, so a caller can fill it by hand; a read replaces it outright.
    ''' </summary>
    Public Property List As New List(Of Bank_Account)

    ''' <summary>
    ''' Without Force the table is read only when the list was never read and is still empty, so
    ''' accounts a caller added (the print copy's snapshot accounts) are kept. A failed read throws
    ''' and leaves List as it was. Every account read gets XX set to the company.
    ''' </summary>
    Public Sub Reload(Force As Boolean)
        If Not Force AndAlso (Loaded OrElse List.Count > 0) Then Return
        Dim connection = Parent_Company?.Parent_Connection
        If connection Is Nothing Then Throw New InvalidOperationException("Конекцијата за жиро сметките не е достапна.")

        Dim rows = connection.Get_Records(Parent_Company.Prefix & "bank_accounts", , "id")
        Dim loadedList = If(String.IsNullOrWhiteSpace(rows), Nothing, JsonConvert.DeserializeObject(Of List(Of Bank_Account))(rows))
        loadedList = If(loadedList, New List(Of Bank_Account))
        For Each account In loadedList
            account.XX = Parent_Company
        Next
        List = loadedList
        Loaded = True
    End Sub
End Class
