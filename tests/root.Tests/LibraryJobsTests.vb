Imports System.Drawing
Imports root.Printings

' LocalDataRoute's executor is process-wide: tests that set it must not overlap the ones that go to the server.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The library's jobs that need no server: an invoice page rendered from a document the caller
''' builds, an e-invoice draft validated, warehouse movements totalled.
''' </summary>
Public Class InvoicePrintTests
    ''' <summary>
    ''' Builds in memory a company and connection that refer to each other, with one bank account,
    ''' so printing needs no server.
    ''' </summary>
    Private Shared Function NewCompany() As Company
        Dim connection As New User_Connection With {.Short_Name = "Управител ДООЕЛ", .Address = "Партизанска 1", .City = "Скопје", .User = New User()}
        Dim company As New Company With {.Parent_Connection = connection, .Short_Name = "Управител ДООЕЛ", .Bank_Accounts = New Bank_Accounts(Nothing)}
        connection.Company = company
        company.Bank_Accounts.List.Add(New Bank_Account With {.Account = "300000000000123", .Bank = "Банка"})
        Return company
    End Function

    ''' <summary>
    ''' Each item is quantity 1 at 118 with tax 18; itemCount drives the page count in the tests
    ''' below.
    ''' </summary>
    Private Shared Function NewDocument(itemCount As Integer) As DocumentX
        Dim document As New DocumentX With {.Number = 7, .Date = New Date(2026, 3, 1), .Client_Name = "Марко Марковски"}
        For i = 1 To itemCount
            document.Items.Add(New DocumentXItem With {.Name = "Одржување " & i, .Quantity = 1D, .Price_Out = 118D, .Tax_Out = 18D})
        Next
        Return document
    End Function

    <Fact>
    Public Sub Renders_an_invoice_page_into_a_bitmap()
        Dim print As New InvoicePrintDocumentX(NewCompany(), NewDocument(3))

        Using page As New Bitmap(InvoicePrintDocumentX.PageWidth, InvoicePrintDocumentX.PageHeight)
            Using g = Graphics.FromImage(page)
                print.RenderPage(g, 0)
            End Using
            Dim inked = 0
            ' Samples every fourth pixel in each direction, one pixel in sixteen, and counts the
            ' samples darker than half brightness.
            For y = 0 To page.Height - 1 Step 4
                For x = 0 To page.Width - 1 Step 4
                    If page.GetPixel(x, y).GetBrightness() < 0.5F Then inked += 1
                Next
            Next
            Assert.Equal(1, print.PageCount)
            Assert.True(inked > 200, "the page holds almost no drawing: " & inked)
        End Using
    End Sub

    <Fact>
    Public Sub Long_documents_split_into_pages()
        ' 60 items are expected to overflow a single page.
        Assert.True(New InvoicePrintDocumentX(NewCompany(), NewDocument(60)).PageCount > 1)
    End Sub

    <Fact>
    Public Sub A_credit_note_without_its_source_date_and_a_contract_without_dates_still_render()
        Dim document = NewDocument(1)
        document.Invoice_Type = InvoiceType.CreditNote
        ' A credit note with no source invoice date and a contract with only a number; the test
        ' passes if rendering does not throw.
        Dim print As New InvoicePrintDocumentX(NewCompany(), document, New Contract With {.Number = "12/2026"})

        Using page As New Bitmap(InvoicePrintDocumentX.PageWidth, InvoicePrintDocumentX.PageHeight), g = Graphics.FromImage(page)
            print.RenderPage(g, 0)
        End Using
    End Sub

    <Fact>
    Public Sub A_bill_is_split_by_the_rows_its_own_layout_draws()
        ' 25 items fit one page under the bill layout, which is expected to count its own rows.
        Assert.Equal(1, New InvoicePrintDocumentX(NewCompany(), NewDocument(25), kind:=SalesPrintDocumentKind.Bill).PageCount)
    End Sub
End Class

Public Class EInvoiceDraftTests
    ''' <summary>
    ''' Amounts agree throughout: 100 net + 18 VAT = 118 gross, both on the line and in the totals;
    ''' the due date is 15 days after issue.
    ''' </summary>
    Private Shared Function ValidDraft() As EInvoiceDraft
        Dim draft As New EInvoiceDraft With {
            .CompanyKey = "c1", .IssueDate = New Date(2026, 3, 1), .InvoiceNumber = "7/2026",
            .SellerName = "Управител", .SellerTaxNumber = "4030000000001", .TurnoverDate = New Date(2026, 3, 1),
            .DueDate = New Date(2026, 3, 16), .NetAmount = 100D, .VatAmount = 18D, .GrossAmount = 118D}
        draft.Lines.Add(New EInvoiceDraftLine With {
            .LineNumber = 1, .Description = "Одржување", .TaxIndicatorCode = "DDV-18", .Quantity = 1D,
            .OriginalUnitPrice = 100D, .NetUnitPrice = 100D, .VatRate = 18D, .NetAmount = 100D, .VatAmount = 18D, .GrossAmount = 118D})
        Return draft
    End Function

    <Fact>
    Public Sub A_complete_draft_passes()
        Assert.Empty(ValidDraft().Validate())
    End Sub

    <Fact>
    Public Sub A_credit_note_needs_its_source_invoice_date_and_reason()
        Dim draft = ValidDraft()
        draft.InvoiceType = InvoiceType.CreditNote
        ' A credit note lacking ReferenceEuid, ReferenceDate and CorrectionReason gives one error
        ' for each, three in all.
        Assert.Equal(3, draft.Validate().Count)

        draft.ReferenceEuid = "EUID-1" : draft.ReferenceDate = New Date(2026, 2, 1) : draft.CorrectionReason = "Погрешен износ"
        Assert.Empty(draft.Validate())
    End Sub

    <Fact>
    Public Sub Line_rates_and_amounts_must_agree()
        Dim draft = ValidDraft()
        ' Rate 7 disagrees with the DDV-18 indicator. Gross 117.98 disagrees both with 100 + 18 on
        ' the line and with the draft's 118 total, so three kinds of error are expected.
        draft.Lines(0).VatRate = 7D
        draft.Lines(0).GrossAmount = 117.98D
        Dim errors = draft.Validate()
        Assert.Contains(errors, Function(e) e.Contains("ДДВ стапката"))
        Assert.Contains(errors, Function(e) e.Contains("износите не се усогласени"))
        Assert.Contains(errors, Function(e) e.Contains("Вкупните износи"))
    End Sub
End Class

''' <summary>
''' Goes through Get_Data with a caller's local executor (LocalDataRoute), as a caller with its own
''' local data path would; the executor answers with the movement rows the server would.
''' </summary>
Public Class WarehouseTests
    <Fact>
    Public Sub Movements_are_totalled_per_article_and_fiscal_kind()
        ' The first two rows differ only in case and a trailing space in T and are expected to add
        ' up to Sold 5 (2 + 3). The row with an unknown T adds nothing but still gets an item,
        ' giving 3 items.
        Dim rows As New List(Of Uncensused_Quantities_Out) From {
            New Uncensused_Quantities_Out With {.I = 1, .F = True, .T = "Sale", .Q = 2D},
            New Uncensused_Quantities_Out With {.I = 1, .F = True, .T = "sale ", .Q = 3D},
            New Uncensused_Quantities_Out With {.I = 1, .F = False, .T = "incoming", .Q = 10D},
            New Uncensused_Quantities_Out With {.I = 2, .F = True, .T = "unknown", .Q = 4D}}
        ' The executor succeeds only for the uncensused-quantities operation and answers with the
        ' rows above.
        LocalOperationExecutor = Function(request) New Data_Out With {.Success = request.Operation_Type = Operation_Type.Get_Uncensused_Quantities, .Uncensused_Quantities_Result = rows}
        Try
            Dim items = New Warehouse(New User_Connection With {.User = New User(), .Database = "db"}).Get_Uncensused(Nothing)

            Assert.Equal(3, items.Count)
            Assert.Equal(5D, items.Single(Function(x) x.Article_ID = 1 AndAlso x.Fiscal).Sold)
            Assert.Equal(10D, items.Single(Function(x) x.Article_ID = 1 AndAlso Not x.Fiscal).Received_Gray)
            Assert.Equal(0D, items.Single(Function(x) x.Article_ID = 2).Sold)

            ' A failing executor makes Get_Uncensused return Nothing instead of throwing.
            LocalOperationExecutor = Function(request) New Data_Out With {.Success = False}
            Assert.Null(New Warehouse(New User_Connection With {.User = New User()}).Get_Uncensused(Nothing))
        Finally
            ' Reset in Finally so later tests go to the server again.
            LocalOperationExecutor = Nothing
        End Try
    End Sub
End Class
