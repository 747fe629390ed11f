Imports Newtonsoft.Json
''' <summary>
''' One row of the company's articles table.
''' </summary>
Public Class Article
    Private ReadOnly Parent_Company As Company

    Public Sub New()
    End Sub

    Public Sub New(company As Company)
        Parent_Company = company
    End Sub

    Public Property ID As Integer
    ''' <summary>
    ''' A NULL code is skipped on read and stays 0.
    ''' </summary>
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Code As Integer
    Public Property Name As String
    Public Property Unit As String
    ''' <summary>
    ''' Quantity on stock as last read; Register_Magmat_Incoming adds incoming quantities to it,
    ''' counting Nothing as 0.
    ''' </summary>
    Public Property On_Stock As Decimal?
End Class
