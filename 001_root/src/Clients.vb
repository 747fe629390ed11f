''' <summary>
''' The clients known to one company. DocumentX.Client looks a document's client up here.
''' </summary>
Public Class Clients
    Private ReadOnly Parent_Company As Company

    Public Sub New(Company As Company)
        Parent_Company = Company
    End Sub

    Public Property List As New List(Of Client)
End Class
