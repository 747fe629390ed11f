Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The operator action log and a document's history, written and read back through the library
''' against the command server (the fixture's signed-in user and company).
''' </summary>
Public Class LibraryLogTests
    Implements IClassFixture(Of CommandServerFixture)

    Private ReadOnly Connection As User_Connection

    ''' <summary>
    ''' xUnit gives this class its own fixture instance, so it registers an account and company
    ''' separate from CommandServerTests.
    ''' </summary>
    Public Sub New(fixture As CommandServerFixture)
        Connection = fixture.Connection
    End Sub

    <Fact>
    Public Sub Operator_action_log_entry_is_written_listed_and_not_written_twice()
        ' The same entry object, and so the same EventUid, is written twice.
        Dim entry As New Operator_Action_Log_Data_In With {.ActionCode = "building.create", .ActionTitle = "Нова зграда", .EntityId = "7", .Details = New With {.Floors = 4}}
        Dim written = Write_Operator_Action_Log(Connection, entry)
        Write_Operator_Action_Log(Connection, entry)
        ' Listed by that EventUid; Single below expects the second write to have added no row.
        Dim listed = List_Operator_Action_Logs(Connection.User, New Operator_Action_Log_Filter_Data_In With {.EventUid = entry.EventUid}, Connection.Server_Address)
        ' Read back by the ID of the first write, which must match the listed row's id.
        Dim one = Get_Operator_Action_Log(Connection.User, written.Last_Insert_ID.Value, Connection.Server_Address)

        Assert.True(written.Success, written.Message)
        Dim row = JsonConvert.DeserializeObject(Of List(Of Operator_Action_Log_Data_Out))(listed.Tables_Data(0).Data.ToString()).Single()
        Assert.Equal("building.create", row.Action_Code)
        ' The row records the company database and this machine's name, and, with no category
        ' given, "general".
        Assert.Equal(Connection.Database, row.Company_Database)
        Assert.Equal(Environment.MachineName, row.Machine_Name)
        Assert.Equal("general", row.Category)
        Assert.Equal(row.Id, JArray.Parse(one.Tables_Data(0).Data.ToString())(0).Value(Of Long)("id"))
    End Sub

    <Fact>
    Public Sub Document_history_entries_land_in_log_documents()
        ' The connection is shared with the other tests, so a Company made here stays on it; an
        ' existing one is kept.
        Connection.Company = If(Connection.Company, New Company(Connection))
        ' ID, UID and Number are set by hand; rows are later found by document_uid 931.
        Dim document As New DocumentX(Connection, Item_Direction.Out) With {.ID = 31, .UID = 931, .Number = 12}
        Dim item As New DocumentXItem With {.Name = "Чистење; влез", .Quantity = 2D, .Price_Out = 59D}

        Assert.True(DocumentHistoryLog.Registered(document, "тест").Success)
        Assert.True(DocumentHistoryLog.DeleteItem(document, item).Success)
        ' A DocumentX with nothing set is expected to be refused.
        Assert.False(DocumentHistoryLog.Write(New DocumentX(), "x").Success)

        ' Ordered by id, so the registration row comes before the delete-item row.
        Dim rows = JArray.Parse(Connection.Get_Records("log_documents", "document_uid = 931", "id"))
        Assert.Equal({"register document", "di"}, rows.Select(Function(r) r.Value(Of String)("operation")).ToArray())
        Assert.Equal("12", rows(0).Value(Of String)("new_value"))
        ' The deleted item's quantity 2 and price 59 land as old and new value, and its name, with
        ' the semicolon removed, as value.
        Assert.Equal({"2", "59", "Чистење влез"}, {rows(1).Value(Of String)("old_value"), rows(1).Value(Of String)("new_value"), rows(1).Value(Of String)("value")})
        Assert.Equal("outgoing_invoice_items", rows(1).Value(Of String)("source_table"))
        Assert.Equal(Connection.User.ID, rows(1).Value(Of Integer)("user_id"))
    End Sub
End Class

''' <summary>
''' LocalDataRoute against the local get_data stand-in (stubs/LocalDatabase/setup.sh makes it on
''' this machine's MariaDB): with ROOT_LOCAL_MYSQL set, the library's own Get_Data calls go there.
''' </summary>
Public Class LocalDataRouteTests
    ''' <summary>
    ''' Uses ROOT_LOCAL_STUB_MYSQL and ROOT_LOCAL_STUB_DATABASE when set; otherwise runs the setup
    ''' script and takes both from its output.
    ''' </summary>
    Private Shared Function LocalDatabase() As (Connection As String, Database As String)
        Dim connection = Environment.GetEnvironmentVariable("ROOT_LOCAL_STUB_MYSQL")
        Dim database = Environment.GetEnvironmentVariable("ROOT_LOCAL_STUB_DATABASE")
        If String.IsNullOrWhiteSpace(connection) Then
            Dim top = New DirectoryInfo(AppContext.BaseDirectory)
            Do Until File.Exists(Path.Combine(top.FullName, "VelriMex.slnx"))
                top = top.Parent
            Loop
            Dim start As New ProcessStartInfo("bash", Path.Combine(top.FullName, "stubs", "LocalDatabase", "setup.sh")) With {.RedirectStandardOutput = True}
            Using setup = Process.Start(start)
                ' Reading all the output before WaitForExit keeps a full output pipe from blocking
                ' the script.
                Dim output = setup.StandardOutput.ReadToEnd()
                setup.WaitForExit()
                If setup.ExitCode <> 0 Then Throw New InvalidOperationException("stubs/LocalDatabase/setup.sh failed")
                ' The connection string is taken from between single quotes, and the database name
                ' up to the first whitespace.
                connection = Text.RegularExpressions.Regex.Match(output, "ROOT_LOCAL_STUB_MYSQL='([^']+)'").Groups(1).Value
                database = Text.RegularExpressions.Regex.Match(output, "ROOT_LOCAL_STUB_DATABASE=(\S+)").Groups(1).Value
            End Using
        End If
        Return (connection, database)
    End Function

    <Fact>
    Public Sub Get_Data_reads_and_writes_through_the_local_procedure()
        Dim local = LocalDatabase()
        ' A unique name, so the assertion finds this run's building among rows left by earlier
        ' runs.
        Dim name = "Локална " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Environment.SetEnvironmentVariable("ROOT_LOCAL_MYSQL", local.Connection)
        Try
            Dim buildings As New Managed_Objects(New User_Connection With {.User = New User With {.Username = "local"}, .Database = local.Database})
            buildings.RegisterItem(name, "Илинденска", "3", "Битола", "МК")
            ' Get_Number is expected to be unsupported on the local route and to fail with a
            ' message.
            Dim unsupported = Get_Data(New Data_In(Nothing, Operation_Type.Get_Number), "")
            ' The policy returns refusal text for Delete and Nothing for anything else;
            ' ExecuteLocalData is expected to pass that text back as the message.
            LocalDataPolicy = Function(request) If(request.Operation_Type = Operation_Type.Delete, "само читање", Nothing)
            Dim denied = ExecuteLocalData(New Data_In(Nothing, Operation_Type.Delete))

            Assert.Contains(buildings.List, Function(b) b.Name = name AndAlso b.City = "Битола" AndAlso b.ID > 0)
            Assert.False(unsupported.Success)
            Assert.False(String.IsNullOrWhiteSpace(unsupported.Message))
            Assert.Equal("само читање", denied.Message)
        Finally
            ' Both are process-wide and are reset so later tests do not take the local route or
            ' the policy.
            LocalDataPolicy = Nothing
            Environment.SetEnvironmentVariable("ROOT_LOCAL_MYSQL", Nothing)
        End Try
    End Sub
End Class
