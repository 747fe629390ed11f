Imports Newtonsoft.Json
''' <summary>
''' One row of the company's bank_accounts table. Printing shows Account and Bank.
''' </summary>
Public Class Bank_Account
    ''' <summary>
    ''' The company the account belongs to.
    ''' </summary>
    <JsonIgnore>
    Public XX As Company
    Public Property ID As Integer
    Public Property Account As String
    Public Property Bank As String
    Public Property IBAN As String
    Public Property Swift As String
    Public Property Note As String
End Class
