Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

''' <summary>
''' One company the user may open: where its data lives and the user's role in it. Reads go through
''' Get_Data with the user's credentials; AccountSQL opens the database directly.
''' </summary>
Public Class User_Connection
    Public Property ID As Integer
    Public Property Internal_ID As Integer
    Public Property User_ID As Integer
    Public Property Company_Row_ID As Integer?
    ''' <summary>
    ''' The company GUID.
    ''' </summary>
    Public Property Company_ID As String
    Public Property User_OK As Boolean?
    Public Property Company_OK As Boolean?
    Public Property Role As User_Role
    Public Property Warehouse_ID As Integer?
    Public Property Short_Name As String
    Public Property Server_Address As String
    Public Property Database As String
    Public Property Database_Username As String
    Public Property Database_Password As String
    Public Property Local_IP As String
    Public Property Description As String
    Public Property Address As String
    Public Property City As String
    Public Property Country As String
    Public Property Phone As String
    Public Property Mail As String
    Public Property Logo As String
    Public Property Expire_Date As Date?
    Public Property Archived As Boolean?
    Public Property [Public] As Boolean?
    Public Property Requested As Integer?
    Public Property Industry As Short?
    Public Property Connection_Type As Connection_Company_Type?
    Public Property Bank_Amount As Decimal
    Public Property Hadisen_Amount As Decimal
    Public Property Cost As Integer

    <JsonIgnore>
    Public Property User As User
    <JsonIgnore>
    Public Property Company As Company

    ''' <summary>
    ''' Caches the readers create on first use and share through the connection.
    ''' </summary>
    <JsonIgnore>
    Public Property Common_Invoice_Items As Common_invoice_Items
    <JsonIgnore>
    Public Property ManagedObjects As Managed_Objects
    <JsonIgnore>
    Public Property Residents As Residents

    ''' <summary>
    ''' The Macedonian name of Role, or Nothing for a role without one.
    ''' </summary>
    Public ReadOnly Property Role_MK As String
        Get
            Select Case Role
                Case User_Role.Owner : Return "Сопственик"
                Case User_Role.Direktor : Return "Директор"
                Case User_Role.Manager : Return "Менаџер"
                Case User_Role.LotAdmin : Return "LOT администратор"
                Case User_Role.LotOperator : Return "LOT оператор"
            End Select
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' A MySQL connection string for the company database on Server_Address.
    ''' </summary>
    Public ReadOnly Property AccountSQL As String
        Get
            Dim builder As New MySqlConnectionStringBuilder()
            If Not String.IsNullOrWhiteSpace(Server_Address) Then builder.Server = Server_Address.Trim()
            If Not String.IsNullOrWhiteSpace(Database) Then builder.Database = Database.Trim()
            If Database_Username IsNot Nothing Then builder.UserID = Database_Username
            If Database_Password IsNot Nothing Then builder.Password = Database_Password
            Return builder.ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Reads one table of this connection's database and returns its rows as JSON text, ready for
    ''' JsonConvert.DeserializeObject. No table data gives "". A failed read throws the server's
    ''' message.
    ''' </summary>
    Public Function Get_Records(table As String, Optional filter As String = "", Optional order As String = "", Optional limit As String = "") As String
        Dim result = Get_Data(New Data_In(User, Operation_Type.Read) With {
            .Tables_To_Read = New List(Of Table_To_Read) From {
                New Table_To_Read With {
                    .Database_Name = Database,
                    .Table_Name = table,
                    .Filter = filter,
                    .Order = order,
                    .Limit = limit
                }
            }
        }, Server_Address)
        If result Is Nothing OrElse Not result.Success Then Throw New Exception(If(result?.Message, "Табелата " & table & " не е прочитана."))
        Dim data = result.Tables_Data?.FirstOrDefault()?.Data
        Return If(data Is Nothing, "", data.ToString())
    End Function
End Class
