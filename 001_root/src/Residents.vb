' Keeps a list of residents and writes inserts, edits and deletes for the residents table. Read
' fetches the whole table once and then serves the cache until a reload is requested. Each loaded
' resident is given this collection's Parent_Object, which is Nothing when the collection was
' created by a payment lookup. Each write throws on server failure and then calls Read(True), so
' List is always rebuilt from the server after a change rather than patched in place.
Imports Newtonsoft.Json
Public Class Residents
    Private Parent_Connection As User_Connection
    ''' <summary>
    ''' Given to every loaded resident, whatever that resident's object_id is, since Read applies no
    ''' filter by building.
    ''' </summary>
    Private Parent_Object As Managed_Object
    Public List As New List(Of Resident)
    Private Loaded As Boolean
    Private LastActive As ActiveStatus = ActiveStatus.All

    Sub New(Connection As User_Connection, Managed_Object As Managed_Object)
        Parent_Connection = Connection
        Parent_Object = Managed_Object
    End Sub

    Public Sub Read(Reload As Boolean)
        ' The first call always loads; later calls load again only when Reload is True.
        If Not Loaded Or Reload Then
            Dim Get_Request As Data_Out =
                Get_Data(New Data_In(Parent_Connection.User, Operation_Type.ReadData) With {
                          .Tables_To_Read = New List(Of Table_To_Read) From {
                                New Table_To_Read With {
                                    .Database_Name = Parent_Connection.Database,
                                    .Table_Name = "residents"}}}, Parent_Connection.Server_Address)
            If Not Get_Request.Success Then Throw New Exception(Get_Request.Message)

            List = JsonConvert.DeserializeObject(Of List(Of Resident))(Get_Request.Tables_Data(0).Data.ToString())

            For Each Item In List
                Item.Parent_Object = Parent_Object
            Next
            ' Set only after a successful load, so an exception in Read leaves the next
            ' Read(False) free to retry.
            Loaded = True
        End If
    End Sub
    ''' <param name="PID">ЕМБГ</param>
    ''' <param name="Phone">Телефон(и)</param>
    ''' <param name="Object_ID">ID на објект</param>
    Public Sub RegisterItem(Name As String, Surname As String, PID As String, HouseNumber As String, Phone As String, Object_ID As Integer, Archived As Boolean)
        ' Every value is sent as text: the object ID via CStr and Archived as "1" or "0", for
        ' example True is stored as "1".
        Dim List As New List(Of Insert_Pair) From {
            New Insert_Pair("name", Name),
            New Insert_Pair("surname", Surname),
            New Insert_Pair("pid", PID),
            New Insert_Pair("house_number", HouseNumber),
            New Insert_Pair("phone", Phone),
            New Insert_Pair("object_id", CStr(Object_ID)),
            New Insert_Pair("archived", CStr(If(Archived, 1, 0)))
        }

        Dim Data_Result As Data_Out = Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Insert) With {
                                               .Insert_Data = New Insert_Data With {
                                                   .Database = Parent_Connection.Database,
                                                   .Table = "residents",
                                                   .List = List
                                               }
                                               }, Parent_Connection.Server_Address)
        If Not Data_Result.Success Then Throw New Exception(Data_Result.Message)
        Read(True)
    End Sub

    ''' <summary>
    ''' Edits only the five personal columns; object_id and archived cannot be changed through this
    ''' method.
    ''' </summary>
    Public Sub EditItem(Name As String, Surname As String, PID As String, HouseNumber As String, Phone As String, ID As Integer)
        Dim List As New List(Of Insert_Pair) From {
            New Insert_Pair("name", Name),
            New Insert_Pair("surname", Surname),
            New Insert_Pair("pid", PID),
            New Insert_Pair("house_number", HouseNumber),
            New Insert_Pair("phone", Phone)
        }
        Dim Data_Result As Data_Out = Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Update) With {
                                               .Update_Data = New Update_Data With {
                                                   .Database = Parent_Connection.Database,
                                                   .Tables = New List(Of String) From {"residents"},
                                                   .Columns = List,
                                                   .ID = ID
                                               }
                                               }, Parent_Connection.Server_Address)
        ' Assumes Get_Data returned a result, unlike DeleteItem, which also guards against
        ' Nothing.
        If Not Data_Result.Success Then Throw New Exception(Data_Result.Message)
        Read(True)
    End Sub

    Public Sub DeleteItem(ID As Integer)
        Dim Data_Result As Data_Out = Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Delete) With {
                                               .Delete_Data = New Delete_Data With {
                                                   .Database = Parent_Connection.Database,
                                                   .Tables = New List(Of String) From {"residents"},
                                                   .ID = ID
                                               }
                                               }, Parent_Connection.Server_Address)

        ' When there is no result or no server message, the fixed text is used so the exception
        ' always carries a message.
        If Data_Result Is Nothing OrElse Not Data_Result.Success Then Throw New Exception(If(Data_Result?.Message, "Станарот не е избришан."))
        Read(True)
    End Sub


End Class
