' Keeps a per-connection cache of shared invoice items and lets each item be archived or restored.
' Common_invoice_Items.Read fetches the whole common_invoice_items table through
' Zallavex_Module.Get_Data. It deserializes the rows with Newtonsoft.Json and attaches the owning
' User_Connection to every row. RegisterItem inserts a row and then forces a reload, while each
' Common_Invoice_Item sends its own update keyed by its ID. Every server call here throws an
' Exception carrying the server message when Success is false.
Imports Newtonsoft.Json
Public Class Common_invoice_Items

    Public Property Parent_Connection As User_Connection
    Public Property List As New List(Of Common_Invoice_Item)
    Dim Loaded As Boolean


    Public Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub

    Public Sub Read(Reload As Boolean)

        ' Hits the server only on the first call or when Reload is True; later calls with False
        ' keep the cached List as it is.
        If Loaded = False Or Reload = True Then
            Dim x As Data_Out = Zallavex_Module.Get_Data(New Data_In(Parent_Connection.User, Operation_Type.ReadData) With {.Tables_To_Read = New List(Of Table_To_Read) From {
                New Table_To_Read With {.Database_Name = Parent_Connection.Database, .Table_Name = "common_invoice_items"}}}, Parent_Connection.Server_Address)
            If Not x.Success Then Throw New Exception(x.Message)
            ' Only the first returned table is used; the JSON rows carry no connection, so the
            ' loop below sets it on each one before the list is marked loaded.
            List = JsonConvert.DeserializeObject(Of List(Of Common_Invoice_Item))(x.Tables_Data(0).Data.ToString())
            For Each row In List
                row.Parent_Connection = Parent_Connection
            Next

            Loaded = True
        End If
    End Sub
    Public Sub RegisterItem(
                    Name As String,
                   Price As Decimal,
                   Tax As Decimal
                   )

        Dim a = New List(Of Insert_Pair) From {
        New Insert_Pair("name", Name),
         New Insert_Pair("price", Price),
         New Insert_Pair("tax", Tax)
         }

        Dim x As Data_Out = Zallavex_Module.Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = New Insert_Data With {.Database = Parent_Connection.Database, .Table = "common_invoice_items", .List = a}}, Parent_Connection.Server_Address)
        If Not x.Success Then Throw New Exception(x.Message)
        ' Reloads so List includes the newly inserted row; without this the cached List would stay
        ' as it was before the insert.
        Read(True)

    End Sub

End Class

Public Class Common_Invoice_Item

    Public Property Parent_Connection As User_Connection
    Public Property ID As Integer
    Public Property Name As String
    Public Property Price As Decimal
    Public Property Tax As Decimal
    Public Property Account As String
    Public Property Archived As Boolean
    Public Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub

    Public Sub ChangeStatus()

        ' Writes the opposite of the current flag as 1 or 0, e.g. Archived False sends 1; the
        ' local flag flips only after the server reports success, so a failed call leaves it
        ' unchanged.
        Dim list = New List(Of Insert_Pair) From {
        New Insert_Pair("archived", If(Archived = False, 1, 0))
         }

        Dim x As Data_Out = Zallavex_Module.Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Update) With {.Update_Data = New Update_Data With {.Database = Parent_Connection.Database, .Tables = New List(Of String) From {"common_invoice_items"}, .Columns = list, .ID = ID}}, Parent_Connection.Server_Address)
        If Not x.Success Then Throw New Exception(x.Message)
        Archived = Not Archived
    End Sub

End Class
