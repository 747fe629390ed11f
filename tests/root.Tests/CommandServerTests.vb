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
    ''' <summary>
    ''' One account per test class: xUnit makes one instance of this fixture for each class that
    ''' asks for it, and all that class's tests share the user and company made below.
    ''' </summary>
    Public ReadOnly Property User As User
    Public ReadOnly Property Connection As User_Connection

    ''' <summary>
    ''' Each step throws if it fails, so a failed sign-up fails every test of the class.
    ''' Confirmation must come before sign-in, and the company must exist before the second sign-in.
    ''' </summary>
    Public Sub New()
        Dim endpoint = Environment.GetEnvironmentVariable("XNET_API_ENDPOINT")
        If String.IsNullOrWhiteSpace(endpoint) Then Throw New InvalidOperationException("XNET_API_ENDPOINT is not set: start the server with stubs/XNetServer/start.sh.")

        ' A fresh random username and password each run, so repeated runs against the same server
        ' never meet an existing account. The username also forms the e-mail address and is what
        ' ConfirmEmail searches the log for.
        Dim username = "vb" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim password = "Pw-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim registered = Get_Data(New Data_In(Nothing, Operation_Type.Register_User) With {
            .New_User_Data = New New_User_Data_In With {
                .Name = "Ана", .Surname = "Тест", .Username = username, .Password = password,
                .Phone = "070000000", .Email = username & "@example.mk", .Language_ID = "1"}}, "")
        If Not registered.Success Then Throw New InvalidOperationException("register: " & registered.Message)

        ConfirmEmail(endpoint, username, password)

        Dim signedIn = Login(username, password)
        ' A sign-in that succeeds but still reports the account unconfirmed is treated as a
        ' failure.
        If Not signedIn.Success OrElse signedIn.User.Confirmed <> True Then Throw New InvalidOperationException("login: " & signedIn.Message)

        Dim created = Get_Data(New Data_In(signedIn.User, Operation_Type.New_Company) With {
            .New_Company_Data = New New_Company_Data_In With {.Short_Name = "Тест Управител", .City = "Скопје", .Tax_Number = "4030000000001"}}, "")
        ' The new company's GUID is needed below to pick its connection, so a missing GUID counts
        ' as failure even when Success is set.
        If Not created.Success OrElse String.IsNullOrWhiteSpace(created.New_Company_Result?.GUID) Then Throw New InvalidOperationException("company: " & created.Message)

        ' Signs in again because the first sign-in's User was read before the company existed;
        ' only the fresh one is expected to list a connection for it.
        signedIn = Login(username, password)
        User = signedIn.User
        ' Single throws unless exactly one connection carries the new company's GUID as
        ' Company_ID.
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
        ' Polls up to 20 times, 100 ms apart (about two seconds in all), since the code may reach
        ' the log a little after registration returns. The whole log is reread on each attempt.
        For attempt = 1 To 20
            Dim text As String
            ' FileShare.ReadWrite lets the log be opened while the server still holds it open for
            ' writing.
            Using stream As New FileStream(logPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), reader As New StreamReader(stream)
                text = reader.ReadToEnd()
            End Using
            ' Escaping keeps the username literal. The pattern wants the username, a space, an
            ' address in angle brackets, a colon and a code of capitals and digits, captured as
            ' group 1; for "vbabc <a@b>: K7Q2" the code is K7Q2.
            Dim match = Regex.Match(text, Regex.Escape(username) & " <[^>]+>: ([A-Z0-9]+)")
            If match.Success Then code = match.Groups(1).Value : Exit For
            Threading.Thread.Sleep(100)
        Next
        If code Is Nothing Then Throw New InvalidOperationException("no confirmation code in " & logPath)

        ' A new requestId for each call, the new account's own credentials, and an expiry two
        ' minutes ahead written in round-trip ("O") format.
        Dim envelope As New JObject From {
            {"schemaVersion", 1},
            {"requestId", Guid.NewGuid()},
            {"authentication", New JObject From {{"username", username}, {"password", password}}},
            {"operation", "user.confirm-email"},
            {"expiresAtUtc", DateTimeOffset.UtcNow.AddMinutes(2).ToString("O")},
            {"data", New JObject From {{"username", username}, {"code", code}}}
        }
        Using http As New HttpClient(), content As New StringContent(envelope.ToString(), Encoding.UTF8, "application/json")
            ' Blocks on .Result for both the post and the body read, since a constructor cannot
            ' await. Only status "completed" passes; any other status throws with the whole
            ' answer.
            Dim answer = JObject.Parse(http.PostAsync(endpoint, content).Result.Content.ReadAsStringAsync().Result)
            If answer.Value(Of String)("status") <> "completed" Then Throw New InvalidOperationException("confirm: " & answer.ToString())
        End Using
    End Sub
End Class

Public Class CommandServerTests
    Implements IClassFixture(Of CommandServerFixture)

    Private ReadOnly Connection As User_Connection
    Private ReadOnly Company As Company

    ''' <summary>
    ''' xUnit creates a new instance of this class for each test, so Company is fresh per test while
    ''' Connection is the one shared from the fixture.
    ''' </summary>
    Public Sub New(fixture As CommandServerFixture)
        Connection = fixture.Connection
        Company = New Company(Connection)
    End Sub

    <Fact>
    Public Sub BuildingsInsertUpdateDeleteAndReadBack()
        ' List is read again after each change, so the test expects it to reflect the edit and the
        ' delete without a separate load.
        Dim buildings As New Managed_Objects(Connection)
        buildings.RegisterItem("Партизанска 12", "Партизанска", "12", "Скопје", "МК")
        buildings.RegisterItem("Илинденска 3", "Илинденска", "3", "Битола", "МК")
        Dim first = buildings.List.Single(Function(b) b.Name = "Партизанска 12")

        ' The edited row is then found by ID, not by the name that just changed.
        buildings.EditItem("Партизанска 12А", "Партизанска", "12А", "Скопје", "МК", first.ID)
        Assert.Equal("12А", buildings.List.Single(Function(b) b.ID = first.ID).Number)

        buildings.DeleteItem(first.ID)
        Assert.DoesNotContain(buildings.List, Function(b) b.ID = first.ID)
        ' The other building must survive, so the delete removed only the targeted ID.
        Assert.Contains(buildings.List, Function(b) b.Name = "Илинденска 3")
    End Sub

    <Fact>
    Public Sub StandardItemMapWithoutATaxReadsBack()
        Dim buildings As New Managed_Objects(Connection)
        buildings.RegisterItem("Мапа 1", "Гоце Делчев", "1", "Скопје", "МК")
        Dim building = buildings.List.Single(Function(b) b.Name = "Мапа 1")
        Dim maps As New Common_Invoice_Items_Maps(building)
        ' The empty final argument leaves the tax out; the map is expected to read back with Tax
        ' 0, and Single also checks that the new building has exactly one map.
        maps.RegisterItem(building.ID, 1, 10D, "")
        Assert.Equal(0D, maps.List.Single().Tax)
    End Sub

    <Fact>
    Public Sub ResidentIsRegisteredAndReadBack()
        Dim residents As New Residents(Connection, Nothing)
        residents.RegisterItem("Станар", "Тест", "", "3", "", 77, False)
        Assert.Contains(residents.List, Function(r) r.Name = "Станар" AndAlso r.House_Number = "3")
    End Sub

    ''' <summary>
    ''' Inserts a bare article with only a name through the generic Insert operation and returns its
    ''' new ID; .Value throws if no insert ID comes back. With lot True, the setting is written
    ''' False and then True, so it ends True.
    ''' </summary>
    Private Function Article(lot As Boolean) As Integer
        Dim id = Get_Data(New Data_In(Connection.User, Operation_Type.Insert) With {.Insert_Data = New Insert_Data With {.Database = Connection.Database,
            .Table = "articles", .List = New List(Of Insert_Pair) From {New Insert_Pair("name", "Кабел")}}}, "").Last_Insert_ID.Value
        If lot Then Company.SaveArticleLotSetting(id, False) : Company.SaveArticleLotSetting(id, True)
        Return id
    End Function

    ''' <summary>
    ''' A one-line document dated today for client 1, priced 2.00 with tax 18. Article carries only
    ''' the ID, and Lot_Code stays Nothing unless given.
    ''' </summary>
    Private Function Document(direction As Item_Direction, id As Integer, quantity As Decimal, fiscal As Boolean, Optional lot As String = Nothing) As DocumentX
        Dim d As New DocumentX(Connection, direction) With {.Date = Date.Today, .Document_Date = Date.Today, .Fiscal = fiscal, .Client_ID = 1}
        d.Items.Add(New DocumentXItem With {.Article_ID = id, .Article = New Article With {.ID = id}, .Quantity = quantity, .Price_Out = 2D, .Tax_Out = 18D, .Lot_Code = lot, .Lot_Expiry_Date = Date.Today})
        Return d
    End Function

    <Fact>
    Public Sub SaleAndIncomingLeaveStockByFiscalFlag()
        Dim id = Article(False)
        ' 10 come in as fiscal, then a non-fiscal sale of 3 follows; the 6 equals 3 × the 2.00
        ' price.
        Company.Register_Magmat_Incoming(Document(Item_Direction.In, id, 10, True), "")
        Company.Sale(Document(Item_Direction.Out, id, 3, False), 6D, Payment_Method.Cash, 0, False, "")
        ' Stock rows are split by Fiscal: the fiscal row holds the 10 received and the non-fiscal
        ' row the 3 sold. Single fails if either kind has more than one row for the article.
        Dim stock = New Warehouse(Connection).Get_Uncensused(Nothing).Where(Function(s) s.Article_ID = id)
        Assert.Equal(10D, stock.Single(Function(s) s.Fiscal).Received)
        Assert.Equal(3D, stock.Single(Function(s) Not s.Fiscal).Sold_Gray)
    End Sub

    <Fact>
    Public Sub LotSaleLeavesLotStock()
        Dim id = Article(True)
        Company.Register_Magmat_Incoming(Document(Item_Direction.In, id, 5, True, "L1"), "")
        Company.Sale(Document(Item_Direction.Out, id, 2, True), 4D, Payment_Method.Cash, 0, False, "")
        ' 5 went into lot L1 and the sale named no lot, so 5 − 2 = 3 are expected to remain in the
        ' first lot row.
        Assert.Equal(3D, CDec(Company.GetArticleLotStock(id, 0).Rows(0)("quantity")))
        ' Compared in order: the sale's −2 first, then the incoming 5.
        Assert.Equal({-2D, 5D}, Company.GetLotOverview().Movements.Rows.Cast(Of DataRow)().Where(Function(r) CInt(r("article_id")) = id).Select(Function(r) CDec(r("quantity"))))
    End Sub

    <Fact>
    Public Sub ReturningOnAFreshlyOpenedCompanyLeavesStock()
        Dim id = Article(False)
        Dim returning = Document(Item_Direction.In, id, 4, False)
        Dim opened As New Company(Connection)
        ' A Company made after the article exists, with its article list set by hand to On_Stock
        ' 1, so the return's effect is visible: 1 + 4 = 5.
        opened.Articles = New Articles(opened) With {.List = New List(Of Article) From {New Article With {.ID = id, .On_Stock = 1D}}}
        ' Retries while Solved_Exception accepts the thrown exception; one it does not accept
        ' leaves the filter False and fails the test.
        Do
            Try
                Assert.True(opened.Register_Returning(returning))
                Exit Do
            Catch ex As Exception When opened.Solved_Exception(ex)
            End Try
        Loop
        ' The return is non-fiscal, so the server's stock shows it as Returned_Gray 4.
        Assert.Equal(4D, New Warehouse(Connection).Get_Uncensused(Nothing).Single(Function(s) s.Article_ID = id).Returned_Gray)
        Assert.Equal(5D, opened.Articles.List.Single().On_Stock)
    End Sub

    <Fact>
    Public Sub RenumberedWarrantIsFollowedByTheNextNumber()
        Dim year = Date.Today.Year
        Dim number = Company.Get_Warrant_Next_Ordinal_Number(year)
        ' Puts a warrant header and an item row, both uid 1 with the next free number, into this
        ' year's two tables.
        For Each table In {Company.Warrant_Table(year), Company.Warrant_Items_Table(year)}
            Get_Data(New Data_In(Connection.User, Operation_Type.Insert) With {.Insert_Data = New Insert_Data With {.Database = Connection.Database, .Table = table,
                .List = New List(Of Insert_Pair) From {New Insert_Pair("uid", 1), New Insert_Pair("number", number), New Insert_Pair("warrant_date", Date.Today.ToString("yyyy-MM-dd"))}}}, "")
        Next
        ' Renumbered ten higher, the next number must follow the new one: if the next was 1, the
        ' warrant becomes 11 and the next is 12.
        Assert.True(Company.Change_Warrant_Number(1, number, number + 10, year).Success)
        Assert.Equal(number + 11, Company.Get_Warrant_Next_Ordinal_Number(year))
    End Sub

    <Fact>
    Public Sub InvoiceAndOfferFromADocumentWithoutCurrency()
        ' Article 1 on a document with no currency set; the invoice is expected to succeed as it
        ' is.
        Dim d = Document(Item_Direction.Out, 1, 1, False)
        Assert.True(Company.Create_Invoice(Company, d, "", False).Success)
        Dim offer = Company.Create_Offer(Connection, d, "")
        ' Retries while the offer fails and Solved_Exception accepts an exception built from its
        ' message; the assertion then shows the last message.
        Do While Not offer.Success AndAlso Company.Solved_Exception(New Exception(offer.Message))
            offer = Company.Create_Offer(Connection, d, "")
        Loop
        Assert.True(offer.Success, offer.Message)
    End Sub

    <Fact>
    Public Sub SignedInConnectionRunsDirectSql()
        Company.Save_System_Settings("test.direct", "да")
        Assert.Equal("да", Company.GetSettings("test.direct"))
        ' Two settings that a newly made Company is expected to load: "max days in advance" as the
        ' Short 5 and the articles server as text.
        Company.Save_System_Settings("max days in advance", "5")
        Company.Save_System_Settings("articles public server", "articles.local")
        Dim reopened As New Company(Connection)
        Assert.Equal(5S, reopened.Max_Days_In_Advance)
        Assert.Equal("articles.local", reopened.Articles_Public_Server)
    End Sub

    <Fact>
    Public Sub FailedSettingWritesAndReadsAreReported()
        ' A write to a missing column must surface as an exception, not as a quiet failure.
        Assert.ThrowsAny(Of Exception)(Sub() Company.RunQuery("INSERT INTO my_settings (no_such_column) VALUES (1);"))
        ' Points this test's own Company at a database that does not exist; Company is per test,
        ' so other tests keep the real connection.
        Company.Parent_Connection = New User_Connection With {.User = Connection.User, .Server_Address = Connection.Server_Address, .Database = "no_such_database"}
        Assert.ThrowsAny(Of Exception)(Function() Company.GetSettings("barcode13"))
    End Sub
End Class
