''' <summary>
''' A business partner a document is issued to: a company, or a person (Is_Company False) named by
''' Person_Name and Person_Surname.
''' </summary>
Public Class Client
    Private ReadOnly Parent_Company As Company
    Private _Display_Name As String

    Public Sub New(company As Company)
        Parent_Company = company
    End Sub

    Public Property ID As Integer
    Public Property Is_Company As Boolean
    Public Property Short_Name As String
    Public Property Person_Name As String
    Public Property Person_Surname As String
    ''' <summary>
    ''' ЕМБГ of a person or ЕМБС of a company.
    ''' </summary>
    Public Property PID As String
    Public Property Address As String
    ''' <summary>
    ''' House or street number, printed after Address.
    ''' </summary>
    Public Property Number As String
    Public Property Postal_Code As String
    Public Property City As String
    Public Property Country As String
    Public Property Phone As String
    Public Property Phone1 As String

    ''' <summary>
    ''' A name set here wins. Otherwise a company shows Short_Name and a person "name surname",
    ''' trimmed, so a person entered only with Person_Name still prints a name.
    ''' </summary>
    Public Property Display_Name As String
        Get
            If Not String.IsNullOrWhiteSpace(_Display_Name) Then Return _Display_Name
            If Is_Company Then Return Short_Name
            Return (Person_Name & " " & Person_Surname).Trim()
        End Get
        Set(value As String)
            _Display_Name = value
        End Set
    End Property
End Class
