' Keeps the connection's list of managed buildings and writes inserts, edits and deletes for the
' managed_objects table. Read loads the full table once and then serves the cached list until a
' reload is requested. Each write method sends its request, throws with the server message on
' failure, and then calls Read(True). That makes List a new set of instances, so callers holding
' older Managed_Object references, such as a payment's cached building, keep the pre-write copies.
Imports Newtonsoft.Json
Public Class Managed_Objects
    Dim Parent_Connection As User_Connection
    ''' <summary>
    ''' Set only after a successful read, so a failed first read leaves it False and the next
    ''' Read(False) tries again.
    ''' </summary>
    Dim Loaded As Boolean

    Public Property List As New List(Of Managed_Object)
    Public Residents As List(Of Resident)

    Public Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub

    Public Sub Read(Reload As Boolean)
        ' Reload forces a fetch even when the list is cached; Read(False) after one success does
        ' nothing.
        If Reload Or Not Loaded Then
            Dim Data_Result As Data_Out = Get_Data(New Data_In(Parent_Connection.User, Operation_Type.ReadData) With {
                                                   .Tables_To_Read = New List(Of Table_To_Read) From {
                                                       New Table_To_Read With {
                                                           .Database_Name = Parent_Connection.Database,
                                                           .Table_Name = "managed_objects"}}}, Parent_Connection.Server_Address)

            If Not Data_Result.Success Then Throw New Exception(Data_Result.Message)
            ' Deserialized objects come from the parameterless constructor, so the loop below must
            ' supply the connection and their Residents remain Nothing.
            List = JsonConvert.DeserializeObject(Of List(Of Managed_Object))(Data_Result.Tables_Data(0).Data.ToString())

            For Each Client In List
                Client.Parent_Connection = Parent_Connection
            Next

            Loaded = True

        End If

    End Sub

    ''' <summary>
    ''' Sends only these five columns; any other building fields are left to the database defaults.
    ''' </summary>
    Public Sub RegisterItem(Name As String, Address As String, Number As String, City As String, Country As String)
        Dim List As New List(Of Insert_Pair) From {
            New Insert_Pair("name", Name),
            New Insert_Pair("address", Address),
            New Insert_Pair("number", Number),
            New Insert_Pair("city", City),
            New Insert_Pair("country", Country)
        }
        Dim Data_Result As Data_Out = Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Insert) With {
                                               .Insert_Data = New Insert_Data With {
                                                   .Database = Parent_Connection.Database,
                                                   .Table = "managed_objects",
                                                   .List = List
                                               }
                                               }, Parent_Connection.Server_Address)
        If Not Data_Result.Success Then Throw New Exception(Data_Result.Message)
        ' Reloading brings in the new row together with its server-assigned ID, which this method
        ' does not return.
        Read(True)
    End Sub

    ''' <summary>
    ''' Updates the same five columns of the row with this ID and leaves the other fields of the
    ''' building unchanged.
    ''' </summary>
    Public Sub EditItem(Name As String, Address As String, Number As String, City As String, Country As String, ID As Integer)
        Dim List As New List(Of Insert_Pair) From {
            New Insert_Pair("name", Name),
            New Insert_Pair("address", Address),
            New Insert_Pair("number", Number),
            New Insert_Pair("city", City),
            New Insert_Pair("country", Country)
        }
        Dim Data_Result As Data_Out = Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Update) With {
                                               .Update_Data = New Update_Data With {
                                                   .Database = Parent_Connection.Database,
                                                   .Tables = New List(Of String) From {"managed_objects"},
                                                   .ID = ID,
                                                   .Columns = List}}, Parent_Connection.Server_Address)
        ' Unlike RegisterItem, this also handles a Nothing result, using the fixed message
        ' whenever the server gives none.
        If Data_Result Is Nothing OrElse Not Data_Result.Success Then Throw New Exception(If(Data_Result?.Message, "Објектот не е изменет."))
        Read(True)
    End Sub

    ''' <summary>
    ''' After a successful delete the reload drops the row from List, but payment objects that
    ''' already cached this building still hold it.
    ''' </summary>
    Public Sub DeleteItem(ID As Integer)
        Dim Data_Result As Data_Out = Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Delete) With {
                                               .Delete_Data = New Delete_Data With {
                                                   .Database = Parent_Connection.Database,
                                                   .Tables = New List(Of String) From {"managed_objects"},
                                                   .ID = ID
                                               }
                                               }, Parent_Connection.Server_Address)
        If Data_Result Is Nothing OrElse Not Data_Result.Success Then Throw New Exception(If(Data_Result?.Message, "Објектот не е избришан."))
        Read(True)
    End Sub


End Class
