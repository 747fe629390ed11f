Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports root.Fiscals.Accent.PF550
Imports root.Printings

''' <summary>
''' A caller of the root library, one step per job: sign in, write and read through Get_Data, an
''' operator action log entry, a document's history, an e-invoice draft, an invoice page, a fiscal
''' receipt and X report on the PF550, and the local data route. It runs against the stand-in
''' command server (XNET_API_ENDPOINT), the FiscalHost stand-in (installed in FISCALHOST_ROOT) and,
''' when ROOT_LOCAL_STUB_MYSQL is set, the local get_data stand-in; example.sh starts them.
''' </summary>
Public Module Program
    ''' <summary>
    ''' Every number printed goes through the invariant culture, so decimals come out with a dot and
    ''' with no digit grouping on any machine; for example, 236.5 prints as "236.5".
    ''' </summary>
    Private ReadOnly Mk As CultureInfo = CultureInfo.InvariantCulture

    Private Sub Show(job As String, text As String)
        ' The job name is left-aligned in a 22-character column so the results line up. A longer
        ' name is not cut. An empty job, used for the follow-up lines of a step, leaves only the
        ' blank column.
        Console.WriteLine($"{job,-22} {text}")
    End Sub

    ''' <summary>
    ''' The steps run in order and each one feeds the next. The sign-in supplies the user and the
    ''' connection. The invoice that is read back becomes a DocumentX, and the log, history,
    ''' e-invoice, print and PF550 steps all reuse it. A failure leaves Main through an exception,
    ''' so 0 is returned only when every step got through.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        ' Sign in: a new user registers through Get_Data, confirms the e-mail, signs in and opens a
        ' company (see Account.vb for the e-mail confirmation, which the library has no call for).
        Dim username = "ex" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' Both values come from the 32 hex digits of a new GUID in "N" format, so each run signs
        ' up a new user. The username is "ex" plus 10 digits, 12 characters in all, and the
        ' password is "Pw-" plus 8 digits, 11 characters.
        Dim password = "Pw-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Registration and company creation pass an empty server address. Every call on company
        ' data further down passes connection.Server_Address instead.
        Dim registered = Get_Data(New Data_In(Nothing, Operation_Type.Register_User) With {
            .New_User_Data = New New_User_Data_In With {.Name = "Ана", .Surname = "Пример", .Username = username,
                .Password = password, .Phone = "070000000", .Email = username & "@example.mk", .Language_ID = "1"}}, "")
        If Not registered.Success Then Throw New InvalidOperationException(registered.Message)
        ' ConfirmEmail reads the stub log up to 20 times, 100 ms apart. If no code turns up in
        ' about two seconds it throws. It then sends the same username and password in the
        ' envelope's authentication.
        ConfirmEmail(username, password)
        Dim user = Login(username, password).User
        Dim created = Get_Data(New Data_In(user, Operation_Type.New_Company) With {
            .New_Company_Data = New New_Company_Data_In With {.Short_Name = "Пример Управител", .City = "Скопје", .Tax_Number = "4030000000001"}}, "")
        If Not created.Success Then Throw New InvalidOperationException(created.Message)
        ' This second sign-in comes after New_Company. The next line looks for the new company in
        ' this user's Connections, and Single throws if the company's GUID matches no connection
        ' or more than one.
        user = Login(username, password).User
        Dim connection = user.Connections.Single(Function(c) c.Company_ID = created.New_Company_Result.GUID)
        Show("sign-in", $"user {user.Username} (id {user.ID}), company {connection.Short_Name}, database {connection.Database}")

        ' Get_Data: write an invoice with two items, read it back.
        Dim invoice As New New_Invoice_Data With {
            .Base_Table = "outgoing_invoices", .Items_Table = "outgoing_invoice_items", .Client_ID = 1, .Ident = "example-" & username,
            .Date = Date.Today, .Document_Date = Date.Today, .Expire_Date = Date.Today.AddDays(15), .PC_Name = Environment.MachineName}
        ' The prices include 18% VAT: 100 × 1.18 = 118 here and 50 × 1.18 = 59 on the next line.
        ' The two items therefore come to 118 + 2 × 59 = 236 gross.
        invoice.Items.Add(New New_Invoice_Item_Data With {.Article_ID = 1, .Name = "Одржување на лифт", .Quantity = 1, .Price_Base = 100D, .Price_Out = 118D, .Date = Date.Today})
        invoice.Items.Add(New New_Invoice_Item_Data With {.Article_ID = 2, .Name = "Чистење на влез", .Quantity = 2, .Price_Base = 50D, .Price_Out = 59D, .Date = Date.Today})
        Dim written = Get_Data(New Data_In(user, Operation_Type.New_Invoices) With {
            .New_Invoices_Data = New New_Invoices_Data With {.Database = connection.Database, .List = New List(Of New_Invoice_Data) From {invoice}}}, connection.Server_Address)
        If Not written.Success Then Throw New InvalidOperationException(written.Message)
        ' Both tables are filtered on the uid the write returned, and the items are ordered by id
        ' so they come back in insertion order. The lines below read Tables_Data by position, head
        ' first and items second, in the order they are asked for here.
        Dim read = Get_Data(New Data_In(user, Operation_Type.ReadData) With {.Tables_To_Read = New List(Of Table_To_Read) From {
            New Table_To_Read With {.Database_Name = connection.Database, .Table_Name = "outgoing_invoices", .Filter = $"uid = {written.First_UID}"},
            New Table_To_Read With {.Database_Name = connection.Database, .Table_Name = "outgoing_invoice_items", .Filter = $"uid = {written.First_UID}", .Order = "id"}}}, connection.Server_Address)
        ' This takes the first head row, so an empty result fails at this index before anything is
        ' shown.
        Dim head = JArray.Parse(read.Tables_Data(0).Data.ToString())(0)
        Dim rows = JArray.Parse(read.Tables_Data(1).Data.ToString())
        Show("Get_Data", $"New_Invoices wrote invoice no. {written.First_Number} (uid {written.First_UID}); ReadData: total {head.Value(Of Decimal)("total_amount").ToString(Mk)}, {rows.Count} items")

        ' The written invoice is rebuilt as a DocumentX from the read-back row, with the client
        ' name set by hand, so the later steps work from what the database holds.
        Dim document As New DocumentX(connection, Item_Direction.Out) With {
            .ID = head.Value(Of Integer)("id"), .UID = head.Value(Of Integer)("uid"), .Number = head.Value(Of Integer)("number"),
            .Date = head.Value(Of Date)("date"), .Document_Date = head.Value(Of Date)("document_date"),
            .Expire_Date = head.Value(Of Date)("expire_date"), .Client_Name = "Марко Марковски"}
        For Each row In rows
            ' Items are numbered 1, 2, … in id order, taken from Items.Count before each Add. The
            ' fixed 18% Tax_Out matches the 1.18 factor the prices were built with.
            document.Items.Add(New DocumentXItem With {.Number = document.Items.Count + 1, .Name = row.Value(Of String)("name"),
                .Quantity = row.Value(Of Decimal)("quantity"), .Price_Out = row.Value(Of Decimal)("price_out"), .Tax_Out = 18D})
        Next

        ' Operator action log: write one entry, list it back by its event id.
        Dim entry As New Operator_Action_Log_Data_In With {
            .ActionCode = "invoice.create", .ActionTitle = "Нова фактура", .Category = "documents",
            .EntityType = "outgoing_invoices", .EntityId = CStr(document.UID), .ReferenceNumber = CStr(document.Number),
            .Details = New With {.Items = document.Items.Count, .Total = document.Amount_Out}}
        Dim logged = Write_Operator_Action_Log(connection, entry)
        ' The filter uses entry.EventUid, read after the write, so the listing looks for the row
        ' by the event id the written entry carries.
        Dim listed = List_Operator_Action_Logs(user, New Operator_Action_Log_Filter_Data_In With {.EventUid = entry.EventUid}, connection.Server_Address)
        ' Single throws unless exactly one row comes back for that event id.
        Dim logRow = JsonConvert.DeserializeObject(Of List(Of Operator_Action_Log_Data_Out))(listed.Tables_Data(0).Data.ToString()).Single()
        Show("operator action log", $"wrote id {logged.Last_Insert_ID}; listed: {logRow.Action_Code} ""{logRow.Action_Title}"" by {logRow.Operator_Username} on {logRow.Machine_Name}, {logRow.Company_Name}, {logRow.Result_Status}")

        ' Document history: the registration and one column change, read back from log_documents.
        Dim company As New Company(connection)
        DocumentHistoryLog.Registered(document, "пример")
        ' This logs a move of expire_date to 15 days later. Since the invoice expires 15 days
        ' after today, the logged change runs from today+15 to today+30. Expire_Date.Value throws
        ' if the read left the date empty.
        DocumentHistoryLog.ChangeColumn(document, "expire_date", document.Expire_Date, document.Expire_Date.Value.AddDays(15))
        ' Ordering by id returns the entries in the order they were written: the registration
        ' first, then the column change.
        Dim history = JArray.Parse(connection.Get_Records("log_documents", $"document_uid = {document.UID}", "id"))
        Show("document history", String.Join("; ", history.Select(Function(h) $"{h.Value(Of String)("operation")} [{h.Value(Of String)("old_value")} → {h.Value(Of String)("new_value")}]")))

        ' Stock: three articles, an incoming document, a sale of two items and the stock they leave
        ' (Warehouse.Get_Uncensused: fiscal figures and the non-fiscal *_Gray ones).
        Dim articles = {"Кабел 3x1.5", "Сијалица LED", "Силикон"}.Select(Function(name) Get_Data(New Data_In(user, Operation_Type.Insert) With {
            .Insert_Data = New Insert_Data With {.Database = connection.Database, .Table = "articles", .List = New List(Of Insert_Pair) From {
                New Insert_Pair("name", name), New Insert_Pair("unit", "парче")}}}, connection.Server_Address).Last_Insert_ID.Value).ToArray()
        Dim received As New DocumentX(connection, Item_Direction.In) With {.Document_Date = Date.Today, .Document_Number = "ПР-1", .Fiscal = True}
        received.Items.Add(New DocumentXItem With {.Article_ID = articles(0), .Quantity = 100, .Price_In = 40D, .Tax_In = 18D})
        received.Items.Add(New DocumentXItem With {.Article_ID = articles(1), .Quantity = 20, .Price_In = 90D, .Tax_In = 18D})
        ' The next line prints the Number and UID read off this same document object after the
        ' call.
        company.Register_Magmat_Incoming(received, Environment.MachineName)
        Show("incoming document", $"no. {received.Number} (uid {received.UID}) {received.Document_Number}: {String.Join(", ", received.Items.Select(Function(i) $"{i.Quantity} x article {i.Article_ID}"))}")
        Dim retail As New DocumentX(connection, Item_Direction.Out) With {.Date = Date.Today}
        retail.Items.Add(New DocumentXItem With {.Article_ID = articles(0), .Quantity = 30, .Price_Out = 59D, .Tax_Out = 18D})
        retail.Items.Add(New DocumentXItem With {.Article_ID = articles(1), .Quantity = 5, .Price_Out = 150D, .Tax_Out = 18D})
        ' The amount paid in cash is the document's own Amount_Out, so the money handed over
        ' equals the total.
        company.Sale(retail, retail.Amount_Out, Payment_Method.Cash, 0, False, "")
        Dim stock = New Warehouse(connection).Get_Uncensused(Nothing)
        ' Stock rows are grouped per article and the fiscal and *_Gray figures are added together.
        ' For the first article 100 came in and 30 were sold, so the line reads 100 − 30 = 70 when
        ' both are counted. For the second article it reads 20 − 5 = 15.
        Show("sale", $"no. {retail.Number} (uid {retail.UID}), {If(retail.Fiscal, "fiscal", "non-fiscal")}, {retail.Amount_Out.ToString(Mk)}; stock left: {String.Join("; ", stock.GroupBy(Function(s) s.Article_ID).Select(Function(g) $"article {g.Key}: in {g.Sum(Function(s) s.Received + s.Received_Gray).ToString(Mk)} (fiscal {g.Sum(Function(s) s.Received).ToString(Mk)}) - sold {g.Sum(Function(s) s.Sold + s.Sold_Gray).ToString(Mk)} (non-fiscal {g.Sum(Function(s) s.Sold_Gray).ToString(Mk)}) = {g.Sum(Function(s) s.Received + s.Received_Gray - s.Sold - s.Sold_Gray).ToString(Mk)}"))}")

        ' A returning: a customer brings back 4 of the first article, written through a company just
        ' opened (its articles not read yet), then the stock that leaves. The call makes no missing
        ' table: the caller makes each of the year's returnings tables and sends it again.
        Dim returning As New DocumentX(connection, Item_Direction.In) With {.Document_Date = Date.Today}
        ' This is an incoming document that carries the sale price of 59, the same price as the
        ' sale.
        returning.Items.Add(New DocumentXItem With {.Article_ID = articles(0), .Quantity = 4, .Price_Out = 59D, .Tax_Out = 18D})
        Dim opened As New Company(connection)
        ' Each failure reaches Solved_Exception through the When filter. If it returns True, the
        ' exception is swallowed and Register_Returning is called again. If it returns False, the
        ' filter fails and the exception leaves Main uncaught. The loop repeats for as long as
        ' Solved_Exception keeps resolving failures.
        Do
            Try
                opened.Register_Returning(returning)
                Exit Do
            Catch ex As Exception When opened.Solved_Exception(ex)
            End Try
        Loop
        ' A new Warehouse read is taken, so the returned quantity shows up in the figures.
        Dim first = New Warehouse(connection).Get_Uncensused(Nothing).Where(Function(s) s.Article_ID = articles(0))
        ' For the first article the figures fed in give 100 − 30 + 4 = 74.
        Show("returning", $"no. {returning.Number} (uid {returning.UID}): 4 x article {articles(0)}; its stock: in {first.Sum(Function(s) s.Received + s.Received_Gray).ToString(Mk)} - sold {first.Sum(Function(s) s.Sold + s.Sold_Gray).ToString(Mk)} + returned {first.Sum(Function(s) s.Returned + s.Returned_Gray).ToString(Mk)} = {first.Sum(Function(s) s.Received + s.Received_Gray - s.Sold - s.Sold_Gray + s.Returned + s.Returned_Gray).ToString(Mk)}")

        ' Lots: the third article is kept by lot (its flag saved twice, off then on), two lots come
        ' in, a sale takes the earliest-expiring first (FEFO), then the lot stock.
        company.SaveArticleLotSetting(articles(2), False)
        company.SaveArticleLotSetting(articles(2), True)
        ' The company's lot rule is set before the lots come in and before the sale, so the sale's
        ' choice of lot follows it.
        company.SaveCompanyLotSettings("FEFO")
        Dim lots As New DocumentX(connection, Item_Direction.In) With {.Document_Date = Date.Today, .Document_Number = "ПР-2", .Fiscal = True}
        ' This lot and the next give the article two lots: S-0612 with 12 units expiring in six
        ' months, and S-0303 with 8 units expiring in three.
        lots.Items.Add(New DocumentXItem With {.Article_ID = articles(2), .Quantity = 12, .Price_In = 180D, .Lot_Code = "S-0612", .Lot_Expiry_Date = Date.Today.AddMonths(6)})
        lots.Items.Add(New DocumentXItem With {.Article_ID = articles(2), .Quantity = 8, .Price_In = 175D, .Lot_Code = "S-0303", .Lot_Expiry_Date = Date.Today.AddMonths(3)})
        company.Register_Magmat_Incoming(lots, Environment.MachineName)
        Dim lotSale As New DocumentX(connection, Item_Direction.Out) With {.Date = Date.Today, .Fiscal = True}
        lotSale.Items.Add(New DocumentXItem With {.Article_ID = articles(2), .Quantity = 10, .Price_Out = 290D, .Tax_Out = 18D})
        ' Taking the earliest expiry first, the sale of 10 empties S-0303 (8 units) and then takes
        ' 2 from S-0612, which leaves 0 and 10.
        company.Sale(lotSale, lotSale.Amount_Out, Payment_Method.Cash, 0, False, "")
        Dim lotStock = company.GetArticleLotStock(articles(2), 0)
        ' DataRowCollection is not generic, so Cast(Of DataRow) is needed before Select can run
        ' over the rows. The quantity comes back as a plain object, which is why it goes through
        ' CDec.
        Show("lot stock", $"article {articles(2)} after sale no. {lotSale.Number} of 10 (FEFO): {String.Join("; ", lotStock.Rows.Cast(Of DataRow)().Select(Function(r) $"{r("lot_code")} (until {r("expiry_date")}) {CDec(r("quantity")).ToString(Mk)}"))}; overview: {company.GetLotOverview().Movements.Rows.Count} lot movements")

        ' Warrant numbers: the next number of the year, a warrant written with it and renumbered,
        ' then the next number again.
        Dim year = Date.Today.Year
        ' The number is asked for before the inserts so that the warrant rows below are written
        ' with it.
        Dim nextWarrant = company.Get_Warrant_Next_Ordinal_Number(year)
        ' The same uid, number and date go into both the year's warrant table and its items table,
        ' with the table names taken from the company.
        For Each table In {company.Warrant_Table(year), company.Warrant_Items_Table(year)}
            Get_Data(New Data_In(user, Operation_Type.Insert) With {.Insert_Data = New Insert_Data With {.Database = connection.Database, .Table = table,
                .List = New List(Of Insert_Pair) From {New Insert_Pair("uid", 1), New Insert_Pair("number", nextWarrant), New Insert_Pair("warrant_date", Date.Today.ToString("yyyy-MM-dd"))}}}, connection.Server_Address)
        Next
        ' Warrant uid 1 is renumbered from its number to one 10 higher, for example from 1 to 11.
        ' The next-number query is then repeated to show the result.
        Dim renumbered = company.Change_Warrant_Number(1, nextWarrant, nextWarrant + 10, year)
        Show("warrant number", $"next {nextWarrant}; warrant uid 1 renumbered to {nextWarrant + 10}: {renumbered.Success}; next now {company.Get_Warrant_Next_Ordinal_Number(year)}")

        ' An offer of the first article; a year's offer tables are made on the first offer.
        Dim offer As New DocumentX(connection, Item_Direction.Out) With {.Date = Date.Today, .Client_ID = 1}
        ' The article is referenced through an Article object here rather than through Article_ID.
        offer.Items.Add(New DocumentXItem With {.Article = New Article With {.ID = articles(0)}, .Quantity = 50, .Price_Out = 55D, .Tax_Out = 18D})
        Dim offered = company.Create_Offer(connection, offer, "")
        ' Create_Offer reports a failure in its result rather than throwing, so the message is
        ' wrapped in an Exception for Solved_Exception. The offer is sent again only while that
        ' returns True. The loop ends on success or on a failure that is not solved, and the next
        ' Show prints that message.
        While Not offered.Success AndAlso company.Solved_Exception(New Exception(offered.Message))
            offered = company.Create_Offer(connection, offer, "")
        End While
        Show("offer", If(offered.Success, $"no. {offered.First_Number} (uid {offered.First_UID}): 50 x article {articles(0)}", offered.Message))

        ' E-invoice draft from the document: net, VAT and gross per line, then the checks.
        Dim draft As New EInvoiceDraft With {
            .CompanyKey = connection.Company_ID, .InvoiceNumber = $"{document.Number}/{document.Date.Value.Year}",
            .IssueDate = document.Date, .TurnoverDate = document.Date, .DueDate = document.Expire_Date,
            .SellerName = connection.Short_Name, .SellerTaxNumber = "4030000000001", .SourceTable = "outgoing_invoices", .SourceUid = document.UID}
        For Each item In document.Items
            Dim gross = item.Quantity * item.Price_Out.Value
            ' Decimal.Round rounds to even at a midpoint. VAT is the difference, so net + VAT
            ' equals gross exactly. Item 1 gives 118 / 1.18 = 100.00 net and 18.00 VAT. Item 2
            ' gives 2 × 59 = 118, the same split.
            Dim net = Decimal.Round(gross / 1.18D, 2)
            ' The unit prices are rounded on their own, so NetUnitPrice × Quantity can miss
            ' NetAmount by a cent. For example, 3 units at 10 give 8.47 × 3 = 25.41, against a
            ' line net of 30 / 1.18 = 25.42.
            draft.Lines.Add(New EInvoiceDraftLine With {.LineNumber = item.Number, .Description = item.Name, .TaxIndicatorCode = "DDV-18",
                .Quantity = item.Quantity, .OriginalUnitPrice = Decimal.Round(item.Price_Out.Value / 1.18D, 2), .NetUnitPrice = Decimal.Round(item.Price_Out.Value / 1.18D, 2),
                .VatRate = 18D, .NetAmount = net, .VatAmount = gross - net, .GrossAmount = gross})
        Next
        ' The header totals are the sums of the lines, 200 + 36 = 236 for this invoice.
        draft.NetAmount = draft.Lines.Sum(Function(l) l.NetAmount)
        draft.VatAmount = draft.Lines.Sum(Function(l) l.VatAmount)
        draft.GrossAmount = draft.Lines.Sum(Function(l) l.GrossAmount)
        ' Single throws unless the catalog holds exactly one indicator with the draft's code.
        Dim indicator = EInvoiceCatalog.TaxIndicators.Single(Function(t) t.Code = draft.TaxIndicatorCode)
        Show("e-invoice draft", $"{EInvoiceCatalog.InvoiceTypeName(draft.InvoiceType)} {draft.InvoiceNumber}, {indicator}: net {draft.NetAmount.ToString(Mk)} + VAT {draft.VatAmount.ToString(Mk)} = {draft.GrossAmount.ToString(Mk)}; Validate: {draft.Validate().Count} errors")
        ' The same draft is validated again as a credit note, and its errors are joined with
        ' spaces on the next line.
        draft.InvoiceType = InvoiceType.CreditNote
        Show("", $"as a credit note without its source invoice: {String.Join(" ", draft.Validate())}")
        DocumentHistoryLog.EInvoicePrepared(document, draft.QueueId)

        ' Invoice page rendered to a PNG file.
        Dim pngPath = Path.Combine(If(Environment.GetEnvironmentVariable("EXAMPLE_OUTPUT"), Path.GetTempPath()), $"invoice-{document.Number}.png")
        Dim print As New InvoicePrintDocumentX(company, document)
        ' A new Bitmap starts out transparent, so it is cleared to white before drawing. Page
        ' index 0 is the first page, which the summary shows as "page 1".
        Using page As New Bitmap(InvoicePrintDocumentX.PageWidth, InvoicePrintDocumentX.PageHeight), g = Graphics.FromImage(page)
            g.Clear(Color.White)
            print.RenderPage(g, 0)
            page.Save(pngPath, ImageFormat.Png)
        End Using
        ' FileInfo reads the size of the file that Save wrote, after the Using block has released
        ' the bitmap.
        Show("invoice page", $"{pngPath}: page 1 of {print.PageCount}, {InvoicePrintDocumentX.PageWidth}x{InvoicePrintDocumentX.PageHeight}, {New FileInfo(pngPath).Length} bytes")

        ' PF550: a cash sale of the invoice's items, the check of it against the device, an X report.
        Dim register As New Fiscals.Accent.PF550(Environment.GetEnvironmentVariable("FISCALHOST_ROOT"))
        ' Each .Result blocks until the device call finishes. A failure surfaces as an
        ' AggregateException that wraps the original error.
        Dim identity = register.ReadIdentityAsync().Result
        ' The same operationId goes to the sale and to ReconcileReceiptAsync, which ties the
        ' reconciliation to this receipt.
        Dim operationId = Guid.NewGuid()
        ' ArticleId takes each item's line number, 1 and 2, from the document.
        Dim sale = register.IssueSaleAsync(operationId, document.Items.Select(Function(i) New SaleLine With {
            .ArticleId = i.Number, .Description = i.Name, .UnitPrice = i.Price_Out.Value, .Quantity = i.Quantity, .TaxRate = 18D}).ToArray(), "cash", 1, "0000").Result
        Dim receipt = sale.Receipt
        Show("PF550 receipt", $"{identity.IdentityData.Model} serial {identity.IdentityData.SerialNumber}: {receipt.State} no. {receipt.DocumentNumber}, {receipt.Gross.ToString(Mk)} at {receipt.TaxRate.ToString(Mk)}%, ""{receipt.PrintedDescription}"", {sale.Capture.Exchanges.Length} exchanges, successful {sale.Successful}")
        Dim again = register.ReconcileReceiptAsync(operationId).Result
        Show("", $"reconciled with the journal: {again.Receipt.State} no. {again.Receipt.DocumentNumber}; ledger {again.Receipt.LedgerPath}")
        Dim report = register.PrintXReportAsync().Result
        Dim x = report.XReport
        ' FiscalMemoryTotal.Value throws if the report carried no total.
        Show("PF550 X report", $"closure {x.ClosureNumber}, day total {x.FiscalMemoryTotal.Value.ToString(Mk)}, tax groups А-Г {String.Join(" / ", x.TaxGroupTotals.Select(Function(t) t.Value.ToString(Mk)))}, successful {report.Successful}")

        ' Local data route: with ROOT_LOCAL_MYSQL set, the same library calls go to the local
        ' database's get_data procedure instead of the command server.
        Dim localDatabase = Environment.GetEnvironmentVariable("ROOT_LOCAL_STUB_MYSQL")
        ' The local route runs only when the stub variable holds something other than blanks.
        If Not String.IsNullOrWhiteSpace(localDatabase) Then
            ' The variable is set for the whole process, so every library call inside the Try
            ' follows the local route.
            Environment.SetEnvironmentVariable("ROOT_LOCAL_MYSQL", localDatabase)
            Try
                ' The database name comes from ROOT_LOCAL_STUB_DATABASE, with "root_local" used
                ' when it is unset.
                Dim buildings As New Managed_Objects(New User_Connection With {.User = user, .Database = If(Environment.GetEnvironmentVariable("ROOT_LOCAL_STUB_DATABASE"), "root_local")})
                buildings.RegisterItem("Партизанска 12", "Партизанска", "12", "Скопје", "МК")
                ' Last() throws if the list comes back empty.
                Show("local data route", $"Managed_Objects through get_data: {buildings.List.Count} buildings in the local database, the last ""{buildings.List.Last().Name}"" (id {buildings.List.Last().ID})")
            Finally
                ' Setting the variable to Nothing removes it. Because this sits in Finally, the
                ' command-server route comes back even when a call in the Try throws.
                Environment.SetEnvironmentVariable("ROOT_LOCAL_MYSQL", Nothing)
            End Try
        End If
        ' Reaching this line means every step above finished without throwing.
        Return 0
    End Function
End Module
