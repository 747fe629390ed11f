Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

''' <summary>
''' A new user of the VB library against the running command server (XNET_API_ENDPOINT, started by
''' stubs/XNetServer/start.sh): registers, confirms the e-mail, signs in, creates a company, then
''' works in the company's database through the library's own classes.
''' </summary>
Public Class CommandServerFixture
    Public ReadOnly Property User As User
    Public ReadOnly Property Connection As User_Connection

    Public Sub New()
        Dim endpoint = Environment.GetEnvironmentVariable("XNET_API_ENDPOINT")
        If String.IsNullOrWhiteSpace(endpoint) Then Throw New InvalidOperationException("XNET_API_ENDPOINT is not set: start the server with stubs/XNetServer/start.sh.")

        Dim username = "vb" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim password = "Pw-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim registered = Get_Data(New Data_In(Nothing, Operation_Type.Register_User) With {
            .New_User_Data = New New_User_Data_In With {
                .Name = "Ана", .Surname = "Тест", .Username = username, .Password = password,
                .Phone = "070000000", .Email = username & "@example.mk", .Language_ID = "1"}}, "")
        If Not registered.Success Then Throw New InvalidOperationException("register: " & registered.Message)

        ConfirmEmail(endpoint, username, password)

        Dim signedIn = Login(username, password)
        If Not signedIn.Success OrElse signedIn.User.Confirmed <> True Then Throw New InvalidOperationException("login: " & signedIn.Message)

        Dim created = Get_Data(New Data_In(signedIn.User, Operation_Type.New_Company) With {
            .New_Company_Data = New New_Company_Data_In With {.Short_Name = "Тест Управител", .City = "Скопје", .Tax_Number = "4030000000001"}}, "")
        If Not created.Success OrElse String.IsNullOrWhiteSpace(created.New_Company_Result?.GUID) Then Throw New InvalidOperationException("company: " & created.Message)

        signedIn = Login(username, password)
        User = signedIn.User
        Connection = User.Connections.Single(Function(c) c.Company_ID = created.New_Company_Result.GUID)
    End Sub

    ''' <summary>
    ''' The library has no e-mail confirmation of its own (the app confirms through its C# client),
    ''' so this sends user.confirm-email in the same envelope, with the code the server wrote to its
    ''' log (XNET_STUB_LOG) in place of the e-mail.
    ''' </summary>
    Private Shared Sub ConfirmEmail(endpoint As String, username As String, password As String)
        Dim logPath = If(Environment.GetEnvironmentVariable("XNET_STUB_LOG"), "/tmp/xnet-stub/server.log")
        Dim code As String = Nothing
        For attempt = 1 To 20
            Dim text As String
            Using stream As New FileStream(logPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), reader As New StreamReader(stream)
                text = reader.ReadToEnd()
            End Using
            Dim match = Regex.Match(text, Regex.Escape(username) & " <[^>]+>: ([A-Z0-9]+)")
            If match.Success Then code = match.Groups(1).Value : Exit For
            Threading.Thread.Sleep(100)
        Next
        If code Is Nothing Then Throw New InvalidOperationException("no confirmation code in " & logPath)

        Dim envelope As New JObject From {
            {"schemaVersion", 1},
            {"requestId", Guid.NewGuid()},
            {"authentication", New JObject From {{"username", username}, {"password", password}}},
            {"operation", "user.confirm-email"},
            {"expiresAtUtc", DateTimeOffset.UtcNow.AddMinutes(2).ToString("O")},
            {"data", New JObject From {{"username", username}, {"code", code}}}
        }
        Using http As New HttpClient(), content As New StringContent(envelope.ToString(), Encoding.UTF8, "application/json")
            Dim answer = JObject.Parse(http.PostAsync(endpoint, content).Result.Content.ReadAsStringAsync().Result)
            If answer.Value(Of String)("status") <> "completed" Then Throw New InvalidOperationException("confirm: " & answer.ToString())
        End Using
    End Sub
End Class

Public Class CommandServerTests
    Implements IClassFixture(Of CommandServerFixture)

    Private ReadOnly Connection As User_Connection

    Public Sub New(fixture As CommandServerFixture)
        Connection = fixture.Connection
    End Sub

    <Fact>
    Public Sub SignedInUserHasTheNewCompany()
        Assert.False(String.IsNullOrWhiteSpace(Connection.Database))
        Assert.Equal("Тест Управител", Connection.Short_Name)
        Assert.Equal(User_Role.Owner, Connection.Role)
    End Sub

    <Fact>
    Public Sub BuildingsInsertUpdateDeleteAndReadBack()
        Dim buildings As New Managed_Objects(Connection)
        buildings.RegisterItem("Партизанска 12", "Партизанска", "12", "Скопје", "МК")
        buildings.RegisterItem("Илинденска 3", "Илинденска", "3", "Битола", "МК")
        Dim first = buildings.List.Single(Function(b) b.Name = "Партизанска 12")

        buildings.EditItem("Партизанска 12А", "Партизанска", "12А", "Скопје", "МК", first.ID)
        Assert.Equal("12А", buildings.List.Single(Function(b) b.ID = first.ID).Number)

        buildings.DeleteItem(first.ID)
        Assert.DoesNotContain(buildings.List, Function(b) b.ID = first.ID)
        Assert.Contains(buildings.List, Function(b) b.Name = "Илинденска 3")
    End Sub

    <Fact>
    Public Sub ReadWithFilterOrderAndLimit()
        Dim residents As New Residents(Connection, Nothing)
        For Each house In {"3", "1", "2"}
            residents.RegisterItem("Станар" & house, "Тест", "", house, "", 77, False)
        Next
        residents.RegisterItem("Архивиран", "Тест", "", "9", "", 77, True)

        Dim result = Get_Data(New Data_In(Connection.User, Operation_Type.ReadData) With {
            .Tables_To_Read = New List(Of Table_To_Read) From {
                New Table_To_Read With {.Database_Name = Connection.Database, .Table_Name = "residents",
                    .Filter = "object_id = 77 and coalesce(archived,0)=0", .Order = "house_number desc", .Limit = "2"}}}, Connection.Server_Address)
        Assert.True(result.Success, result.Message)
        Dim rows = JArray.Parse(result.Tables_Data(0).Data.ToString())
        Assert.Equal({"3", "2"}, rows.Select(Function(r) r.Value(Of String)("house_number")).ToArray())
        Assert.Equal("residents", result.Tables_Data(0).Table_Name)
    End Sub

    <Fact>
    Public Sub InvoicePaymentPostsToTheBuildingFund()
        Dim buildings As New Managed_Objects(Connection)
        buildings.RegisterItem("Фонд 1", "Гоце Делчев", "1", "Скопје", "МК")
        Dim building = buildings.List.Single(Function(b) b.Name = "Фонд 1")

        Dim invoice As New New_Invoice_Data With {
            .Base_Table = "outgoing_invoices", .Items_Table = "outgoing_invoice_items", .Client_ID = 1,
            .Ident = "vb-test-" & building.ID, .Date = Date.Today, .Document_Date = Date.Today, .Expire_Date = Date.Today.AddDays(15),
            .Subject_ID = building.ID, .Subject_Type = 3, .PC_Name = "test"}
        invoice.Items.Add(New New_Invoice_Item_Data With {.Article_ID = 1, .Name = "Чистење", .Quantity = 1, .Price_Base = 150D, .Price_Out = 150D, .Date = Date.Today})
        invoice.Items.Add(New New_Invoice_Item_Data With {.Article_ID = -1, .Name = "Фонд за згради", .Quantity = 1, .Price_Base = 50D, .Price_Out = 50D, .Date = Date.Today})
        Dim created = Get_Data(New Data_In(Connection.User, Operation_Type.New_Invoices) With {
            .New_Invoices_Data = New New_Invoices_Data With {.Database = Connection.Database, .List = New List(Of New_Invoice_Data) From {invoice}}}, Connection.Server_Address)
        Assert.True(created.Success, created.Message)

        Dim posted = Get_Data(New Data_In(Connection.User, Operation_Type.Managed_Object_Fund) With {
            .Managed_Object_Fund_Data = New Managed_Object_Fund_Data_In With {.Database = Connection.Database, .Action = "post_invoice",
                .Invoice_UID = created.First_UID, .Statement_Number = 5, .Statement_Date = Date.Today, .Amount = 100D, .Payment_Reference = "VB-1"}}, Connection.Server_Address)
        Assert.True(posted.Success, posted.Message)

        Dim fund = Get_Data(New Data_In(Connection.User, Operation_Type.Managed_Object_Fund) With {
            .Managed_Object_Fund_Data = New Managed_Object_Fund_Data_In With {.Database = Connection.Database, .Action = "read",
                .From_Date = Date.Today.AddDays(-1), .To_Date = Date.Today}}, Connection.Server_Address)
        Assert.True(fund.Success, fund.Message)
        Dim row = JArray.Parse(fund.Tables_Data(0).Data.ToString()).OfType(Of JObject)().Single(Function(r) r.Value(Of Integer)("object_id") = building.ID)
        Assert.Equal(200D, row.Value(Of Decimal)("charged_fund"))
        Assert.Equal(100D, row.Value(Of Decimal)("paid_fund"))
        Assert.Equal(100D, row.Value(Of Decimal)("unpaid_fund"))
        ' A payment of 100 on an invoice that is one quarter reserve puts 25 in the reserve fund.
        Dim cached = JArray.Parse(Connection.Get_Records("managed_objects", $"id = {building.ID}"))(0)
        Assert.Equal(100D, cached.Value(Of Decimal)("fund"))
        Assert.Equal(25D, cached.Value(Of Decimal)("reserve_fund"))
    End Sub
End Class
