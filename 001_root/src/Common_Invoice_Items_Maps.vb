' Manages the rows of common_invoice_items_map that belong to one Managed_Object, each pairing an
' Item_ID with that object's own price and account. Common_Invoice_Items_Maps reads only the rows
' whose object_id matches OO.ID. Its insert and delete calls reload the list once the server
' succeeds, so List follows the server after each change. Each Common_Invoice_Items_Map resolves
' its shared item lazily through the Common_Invoice_Items cache kept on the connection.
Imports Newtonsoft.Json
Public Class Common_Invoice_Items_Maps
    Dim OO As Managed_Object
    Public Property List As New List(Of Common_Invoice_Items_Map)
    Dim Loaded As Boolean
    Public Sub New(Managed_Object As Managed_Object)
        OO = Managed_Object
    End Sub

    Public Sub Read(Reload As Boolean)


        ' Builds the filter by concatenation, e.g. OO.ID 42 gives object_id=42; a fresh query runs
        ' on each call, and neither Reload nor Loaded is consulted.
        Dim x As Data_Out = Zallavex_Module.Get_Data(New Data_In(OO.Parent_Connection.User, Operation_Type.ReadData) With {.Tables_To_Read = New List(Of Table_To_Read) From {
        New Table_To_Read With {
            .Database_Name = OO.Parent_Connection.Database, .Table_Name = "common_invoice_items_map", .Filter = "object_id=" & OO.ID}}}, OO.Parent_Connection.Server_Address)
        If Not x.Success Then Throw New Exception(x.Message)
        List = JsonConvert.DeserializeObject(Of List(Of Common_Invoice_Items_Map))(x.Tables_Data(0).Data.ToString())

        For Each row In List
            row.Parent_Connection = OO.Parent_Connection
        Next

    End Sub

    ''' <summary>
    ''' object_id is written as given rather than taken from OO, so the reload afterwards shows the
    ''' new row only when it equals OO.ID.
    ''' </summary>
    Public Sub RegisterItem(object_id As Integer, Item_ID As Integer,
                   Price As Decimal, Account As String)


        Dim list = New List(Of Insert_Pair) From {
        New Insert_Pair("object_id", object_id),
         New Insert_Pair("item_id", Item_ID),
                 New Insert_Pair("price", Price),
                 New Insert_Pair("account", Account)
         }
        Dim x = New Insert_Data With {.Database = OO.Parent_Connection.Database, .Table = "common_invoice_items_map", .List = list}
        Dim y As Data_Out = Zallavex_Module.Get_Data(New Data_In(OO.Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = x}, OO.Parent_Connection.Server_Address)
        If Not y.Success Then Throw New Exception(y.Message)
        Read(True)

    End Sub


    ''' <summary>
    ''' ID is the map row's own ID, not Item_ID, and common_invoice_items_map is the only table
    ''' named in Tables.
    ''' </summary>
    Public Sub DeleteItem(ID As Integer)

        Dim x = New Delete_Data With {
            .Database = OO.Parent_Connection.Database,
            .Tables = {"common_invoice_items_map"}.ToList,
            .ID = ID}

        Dim y As Data_Out = Zallavex_Module.Get_Data(New Data_In(OO.Parent_Connection.User, Operation_Type.Delete) With {.Delete_Data = x}, OO.Parent_Connection.Server_Address)
        If Not y.Success Then Throw New Exception(y.Message)
        Read(True)
    End Sub

End Class


Public Class Common_Invoice_Items_Map
    Public Property Parent_Connection As User_Connection
    Public Property ID As Integer
    Public Property Item_ID As Integer
    Public Property Object_ID As Integer
    Public Property Name As String
    Public Property Price As Decimal?
    Public Property Tax As Decimal
    Public Property Account As String
    ''' <summary>
    ''' These initial values stay when a deserialized row has no matching key; Price is nullable, so
    ''' a null price from the server is kept as Nothing.
    ''' </summary>
    Public Property Allocation_Method As String = "ownership_share"
    Public Property Fund_Kind As String = "other"
    Public Property Legal_Basis As String = "Закон за домување, членови 15-17"
    Public Property Decision_Reference As String
    Public Property Evidence_Reference As String
    Public Property Supplier_Name As String
    Public Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub
    Public ReadOnly Property Item As Common_Invoice_Item
        Get
            ' Creates the shared cache on the connection on first use; Read(False) then loads it
            ' only once, so lookups from every map row on that connection reuse the same List.
            If Parent_Connection.Common_Invoice_Items Is Nothing Then
                Parent_Connection.Common_Invoice_Items = New Common_invoice_Items(Parent_Connection)
            End If
            Parent_Connection.Common_Invoice_Items.Read(False)
            Try
                ' Gives a placeholder item when no shared item has Item_ID.
                Return If(Parent_Connection.Common_Invoice_Items.List.Find(Function(x) x.ID = Item_ID),
                          New Common_Invoice_Item(Parent_Connection) With {.Name = "deleted common item"})
            Catch ex As Exception
                ' Read throws when the server call fails, so a failed load also yields the
                ' placeholder instead of an exception.
                Return New Common_Invoice_Item(Parent_Connection) With {.Name = "deleted common item"}
            End Try

        End Get
    End Property

    Public ReadOnly Property Item_Name As String
        Get
            ' Goes through Item, so the first call on a connection can trigger the server load.
            Return Item.Name
        End Get
    End Property

End Class
