Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports root.Fiscals.Accent
Imports root.Fiscals.Accent.PF550

''' <summary>
''' The FiscalHost stand-in (stubs/FiscalHost, built with the solution) in the place of the helper
''' program that owns the cash register: the driver finds it in its installation folder and starts
''' it on a pipe of this run's own. The host ends with the test process.
''' </summary>
Public Class FiscalHostFixture
    Public ReadOnly Property Register As PF550

    ''' <summary>
    ''' Finds the host build that matches this test build, starting from the test output folder.
    ''' </summary>
    Public Sub New()
        Dim top = New DirectoryInfo(AppContext.BaseDirectory)
        ' Walks up one folder at a time until the folder holding the solution file is reached.
        Do Until File.Exists(Path.Combine(top.FullName, "VelriMex.slnx"))
            top = top.Parent
        Loop
        ' The same configuration as this test build: bin/<configuration>/net10.0.
        Dim configuration = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
        ' For a test build in bin/Debug/net10.0 the configuration is Debug, and the host is looked
        ' for in stubs/FiscalHost/bin/Debug/net10.0.
        Dim installation = Path.Combine(top.FullName, "stubs", "FiscalHost", "bin", configuration, "net10.0")
        If Not File.Exists(Path.Combine(installation, "FiscalHost")) Then Throw New InvalidOperationException("build the solution first: no FiscalHost in " & installation)
        ' A pipe path in the temp folder with eight random hex characters, so separate runs never
        ' share a pipe.
        Register = WithPipe(Path.Combine(Path.GetTempPath(), "fiscalhost-test-" & Guid.NewGuid().ToString("N").Substring(0, 8)),
                            Function() New PF550(installation))
    End Sub

    ''' <summary>The pipe name is read when the driver is made.</summary>
    Public Shared Function WithPipe(pipe As String, make As Func(Of PF550)) As PF550
        ' The previous value is kept for restoring. The variable is process-wide, and the
        ' assembly-level setting that disables test parallelization keeps other tests from making
        ' a driver meanwhile.
        Dim before = Environment.GetEnvironmentVariable("FISCALHOST_PIPE")
        Environment.SetEnvironmentVariable("FISCALHOST_PIPE", pipe)
        Try
            Return make()
        Finally
            ' Runs in Finally, so it holds even if make throws; restoring Nothing removes the
            ' variable again.
            Environment.SetEnvironmentVariable("FISCALHOST_PIPE", before)
        End Try
    End Function
End Class

Public Class FiscalPrinterTests
    Implements IClassFixture(Of FiscalHostFixture)

    ''' <summary>
    ''' One driver, and so one register, serves every test here. Totals and document numbers carry
    ''' over between tests, so each test checks differences or its own receipts only.
    ''' </summary>
    Private ReadOnly Register As PF550

    Public Sub New(fixture As FiscalHostFixture)
        Register = fixture.Register
    End Sub

    ''' <summary>
    ''' 150 × 2 = 300 at rate 18 plus 40 × 1 = 40 at rate 5 gives 340 gross.
    ''' </summary>
    Private Shared Function Lines() As SaleLine()
        Return {New SaleLine With {.ArticleId = 5, .Description = "Чистење", .UnitPrice = 150D, .Quantity = 2D, .TaxRate = 18D},
                New SaleLine With {.ArticleId = 6, .Description = "Сијалица", .UnitPrice = 40D, .Quantity = 1D, .TaxRate = 5D}}
    End Function

    <Fact>
    Public Async Function A_sale_shows_in_the_X_report_per_tax_group() As Task
        ' The register's totals are cumulative, so the X report is read before and after the sale
        ' and only the difference is checked.
        Dim before = (Await Register.PrintXReportAsync()).XReport

        Dim sale = Await Register.IssueSaleAsync(Guid.NewGuid(), Lines(), "cash", 1, "0000")
        Dim after = Await Register.PrintXReportAsync()

        Assert.True(sale.Successful)
        Assert.Equal(340D, sale.Receipt.Gross)
        Assert.True(sale.Receipt.DocumentNumber > 0)
        ' The parse warnings are joined into the failure message to show why the report did not
        ' count as successful.
        Assert.True(after.Successful, String.Join("; ", after.Capture.ParseWarnings))
        ' The test expects an X report and a sale not to start a new closure.
        Assert.Equal(before.ClosureNumber, after.XReport.ClosureNumber)
        Assert.Equal(340D, after.XReport.FiscalMemoryTotal - before.FiscalMemoryTotal)
        ' Tax group 0 gains the 300 at rate 18 and group 1 the 40 at rate 5.
        Assert.Equal(300D, after.XReport.TaxGroupTotals(0) - before.TaxGroupTotals(0))
        Assert.Equal(40D, after.XReport.TaxGroupTotals(1) - before.TaxGroupTotals(1))
    End Function

    <Fact>
    Public Async Function A_receipt_sent_again_is_not_printed_twice_and_reconciles_with_the_journal() As Task
        ' One operation id serves the sale, the retry and the reconciliation; a fresh Guid is
        ' expected to be unknown.
        Dim id = Guid.NewGuid()
        Dim first = Await Register.IssueSaleAsync(id, Lines(), "card", 1, "0000")
        Dim again = Await Register.RetrySaleBeforeOpenAsync(id, Lines(), "card", 1, "0000")
        Dim reconciled = Await Register.ReconcileReceiptAsync(id)
        Dim unknown = Await Register.GetReceiptOperationAsync(Guid.NewGuid())

        Assert.False(first.Receipt.Replayed)
        ' The retry is expected to be answered from the earlier result, marked Replayed and
        ' carrying the same document number, with no second receipt.
        Assert.True(again.Receipt.Replayed)
        Assert.Equal(first.Receipt.DocumentNumber, again.Receipt.DocumentNumber)
        Assert.True(reconciled.Successful)
        Assert.Equal(first.Receipt.DocumentNumber, reconciled.Receipt.DocumentNumber)
        Assert.False(unknown.Successful)
    End Function

    <Fact>
    Public Async Function A_void_refers_to_the_original_receipt() As Task
        Dim sale = Await Register.IssueSaleAsync(Guid.NewGuid(), Lines(), "cash", 1, "0000")
        ' Each void gets a new operation id and names the sale by its operation id and document
        ' number. The second void names a number one higher and is expected to be refused.
        Dim voided = Await Register.VoidReceiptAsync(Guid.NewGuid(), sale.Receipt.OperationId, sale.Receipt.DocumentNumber.Value, 1, "0000")
        Dim wrongNumber = Await Register.VoidReceiptAsync(Guid.NewGuid(), sale.Receipt.OperationId, sale.Receipt.DocumentNumber.Value + 1, 1, "0000")

        Assert.True(voided.Successful)
        Assert.Equal(sale.Receipt.Gross, voided.Receipt.Gross)
        Assert.Equal(sale.Receipt.DocumentNumber, voided.Receipt.OriginalDocumentNumber)
        Assert.False(wrongNumber.Successful)
    End Function
End Class

''' <summary>
''' The driver's own rules on the host's replies, with replies made here: PF550.Parse and
''' ParseReport, and what makes a receipt count as issued.
''' </summary>
Public Class Pf550ReplyTests
    ''' <summary>
    ''' The precision_guard reply the money tests put before their data; without it the money fields
    ''' are expected to stay Nothing.
    ''' </summary>
    Private Const Guard As String = "0,2,MKD,1111,18.00,5.00,0.00,10.00"

    ''' <summary>
    ''' A complete "ok" read with a fixed identity line; the test expects serial AC1 from its last
    ''' field, with the trailing space dropped.
    ''' </summary>
    Private Shared Function Reply(query As String, ParamArray exchanges As Exchange()) As ReadResult
        Return New ReadResult With {.Query = query, .Complete = True, .Outcome = "ok", .Identity = "FP-550,1.02MK,5A3C,00110000,MK,AC1 ", .Exchanges = exchanges}
    End Function

    ''' <summary>
    ''' The defaults give an accepted, valid frame with one fixed status; a refusal passes its own
    ''' status and accepted False.
    ''' </summary>
    Private Shared Function Answer(purpose As String, text As String, Optional status As String = "808080808088", Optional accepted As Boolean = True) As Exchange
        Return New Exchange With {.Purpose = purpose, .Text = text, .StatusHex = status, .CommandAccepted = accepted, .FrameValid = True}
    End Function

    <Fact>
    Public Sub Parse_reads_identity_status_and_fixed_point_money()
        ' 12345 is expected to read as 123.45 and 3 as the fiscal receipt count. The status given
        ' here is expected to show an open receipt on a fiscalized register.
        Dim result = Reply("dailyTotals", Answer("precision_guard", Guard), Answer("daily_totals", "12345,0,3,1", "80808880808C"))
        PF550.Parse(result)

        Assert.True(result.Successful)
        Assert.Equal("AC1", result.IdentityData.SerialNumber)
        Assert.Equal(123.45D, result.Daily.Total)
        Assert.Equal(3, result.Daily.FiscalReceiptCount)
        Assert.True(result.StatusData.ReceiptOpen)
        Assert.True(result.StatusData.Fiscalized)
        Assert.False(result.StatusData.GeneralError)
    End Sub

    <Fact>
    Public Sub Money_without_precision_and_a_changed_layout_become_warnings()
        Dim noGuard = Reply("dailyTotals", Answer("daily_totals", "12345,0,3,1"))
        PF550.Parse(noGuard)
        ' Five fields instead of the six in the next test; the changed layout is expected to drop
        ' the X report and fail.
        Dim report = Reply("report:x", Answer("precision_guard", Guard), Answer("print_x", "4,34000,30000,4000,0"))
        PF550.Parse(report)
        Dim x = PF550.ParseReport("x", report)

        Assert.Null(noGuard.Daily.Total)
        Assert.False(noGuard.Successful)
        Assert.Null(x.XReport)
        Assert.False(x.Successful)
    End Sub

    <Fact>
    Public Sub An_X_report_is_read_from_its_print_exchange_and_a_refused_one_keeps_only_status()
        ' 34000 reads as 340.00, and 30000 and 4000 as 300 and 40 for the first two tax groups,
        ' the same split as the live sale.
        Dim accepted = Reply("report:x", Answer("precision_guard", Guard), Answer("print_x", "4,34000,30000,4000,0,0"))
        PF550.Parse(accepted)
        ' A refused command with empty text keeps only its status flags; Fields stays Nothing.
        Dim refused = Reply("report:x", Answer("precision_guard", Guard), Answer("print_x", "", "A08280808088", False))
        PF550.Parse(refused)

        Dim x = PF550.ParseReport("x", accepted).XReport
        Assert.Equal(4, x.ClosureNumber)
        Assert.Equal(340D, x.FiscalMemoryTotal)
        Assert.Equal({300D, 40D, 0D, 0D}, x.TaxGroupTotals.Select(Function(t) t.Value).ToArray())
        Assert.Null(PF550.ParseReport("x", refused).XReport)
        Assert.True(refused.StatusData.GeneralError AndAlso refused.StatusData.CommandNotAllowed)
        Assert.Null(refused.Fields)
    End Sub

    <Fact>
    Public Sub A_receipt_counts_as_issued_when_complete_and_ISSUED_even_with_warnings()
        Dim capture = Reply("receipt:sale", Answer("close_receipt", "1,1"))
        capture.Fiscal = New FiscalReceiptInfo With {.State = "ISSUED"}
        capture.ParseWarnings.Add("status")
        Dim issued As New ReceiptResult With {.Capture = capture}
        Assert.True(issued.Successful)

        ' Successful is read from the capture each time, so changing Complete or State after the
        ' ReceiptResult is made changes the answer; a parse warning alone does not.
        capture.Complete = False
        Assert.False(issued.Successful)
        capture.Complete = True
        capture.Fiscal.State = "OPEN"
        Assert.False(issued.Successful)
    End Sub

    <Fact>
    Public Async Function A_reply_for_another_operation_is_refused() As Task
        Dim pipe = Path.Combine(Path.GetTempPath(), "pf550-test-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        ' A one-connection pipe server reads one request line and replies with an ISSUED receipt
        ' whose OperationId is a new Guid, not the one sent.
        Using server As New NamedPipeServerStream(pipe, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
            Dim host = Task.Run(Async Function()
                                    Await server.WaitForConnectionAsync()
                                    Await New StreamReader(server).ReadLineAsync()
                                    Dim text = "{""Complete"":true,""Outcome"":""ok"",""Exchanges"":[],""Fiscal"":{""State"":""ISSUED"",""OperationId"":""" & Guid.NewGuid().ToString() & """}}" & vbLf
                                    Dim bytes = Encoding.UTF8.GetBytes(text)
                                    Await server.WriteAsync(bytes, 0, bytes.Length)
                                End Function)
            Dim register = FiscalHostFixture.WithPipe(pipe, Function() New PF550(Nothing, expectedSerial:="AC1"))

            ' Guid.Empty must be rejected before anything reaches the pipe, since the host answers
            ' a single request.
            Await Assert.ThrowsAsync(Of ArgumentException)(Function() register.IssueReceiptAsync(Guid.Empty, 1, "0000"))
            ' The real request gets the reply for another operation and is expected to end in
            ' InvalidDataException.
            Await Assert.ThrowsAsync(Of InvalidDataException)(Function() register.IssueReceiptAsync(Guid.NewGuid(), 1, "0000"))
            ' Awaiting the host surfaces any error it raised while serving.
            Await host
        End Using
    End Function
End Class
