' Holds one managed building as read from the managed_objects table, with its address, contract,
' register and contact fields and a Fund balance. The parameterless constructor is used when
' Managed_Objects.Read turns JSON into objects; that path then sets only Parent_Connection, so
' Residents stays Nothing on those instances. The connection-taking constructor binds a Residents
' collection to both the connection and this object, and makes sure the connection has one shared
' Common_invoice_Items instance.
Imports Newtonsoft.Json
Public Class Managed_Object
    Public Parent_Connection As User_Connection
    Public Residents As Residents
    Public Common_Invoice_Items_Maps As Common_Invoice_Items_Maps
    Public Property Payments_Count As Object
    Public Property Payments_Amount As Object
    ''' <summary>
    ''' Leaves Parent_Connection, Residents and the connection's invoice items untouched, so callers
    ''' must assign Parent_Connection before using anything that needs it.
    ''' </summary>
    Sub New()
    End Sub
    Sub New(Connection As User_Connection)
        Parent_Connection = Connection
        Residents = New Residents(Parent_Connection, Me)
        ' The items live on the connection, so the check lets every object built on one connection
        ' share one instance instead of replacing it.
        If Parent_Connection.Common_Invoice_Items Is Nothing Then
            Parent_Connection.Common_Invoice_Items = New Common_invoice_Items(Parent_Connection)
        End If
    End Sub
    Public Property ID As Integer
    Public Property Name As String
    Public Property Address As String
    Public Property Number As String
    Public Property City As String
    Public Property Country As String
    Public Property Floors As Integer?
    Public Property Construction_Year As Integer?
    Public Property Last_Renovation_Year As Integer?
    Public Property Last_Renovation_Scope As String
    Public Property Building_Usage_Type As String
    Public Property Mutual_Relations_Contract_Number As String
    Public Property Mutual_Relations_Contract_Date As Date?
    Public Property Mutual_Relations_Document_Reference As String
    Public Property Management_Mode As String
    Public Property Management_Contract_Number As String
    Public Property Management_Contract_Date As Date?
    Public Property Management_Contract_End_Date As Date?
    Public Property Manager_Register_Reference As String
    Public Property Municipal_Register_Status As String
    Public Property Municipal_Submission_Date As Date?
    Public Property Municipal_Register_Reference As String
    Public Property Contact_Person As String
    Public Property Phone As String
    Public Property Email As String
    Public Property Fund As Decimal
End Class
