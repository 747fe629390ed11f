' Loads the payments whose date falls in a given range and hands each one the connection it came
' through, so its building and resident lookups can reach the server.
Imports Newtonsoft.Json
Public Class Managed_Object_Payments
    Public Parent_Connection As User_Connection
    Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub
    Public List As New List(Of Managed_Object_Payment)

    Public Sub Read(From_Date As Date, To_Date As Date)
        Dim Tables_To_Read As New List(Of Table_To_Read) From {
            New Table_To_Read With {
                .Database_Name = Parent_Connection.Database,
                .Table_Name = "managed_object_payments",
                .Filter = $"date between '{From_Date.ToString("yyyy-MM-dd")}' and '{To_Date.ToString("yyyy-MM-dd")}'"
            }
        }

        Dim Data_Result As Data_Out = Get_Data(New Data_In(Parent_Connection.User, Operation_Type.ReadData) With {
                                               .Tables_To_Read = Tables_To_Read}, Parent_Connection.Server_Address)

        If Not Data_Result.Success Then Throw New Exception(Data_Result.Message)
        ' Replaces the whole list; payments from an earlier range are discarded, not merged.
        List = JsonConvert.DeserializeObject(Of List(Of Managed_Object_Payment))(Data_Result.Tables_Data(0).Data.ToString())

        For Each item In List
            item.Parent_Connection = Parent_Connection
        Next
    End Sub

End Class
