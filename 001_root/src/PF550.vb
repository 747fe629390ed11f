''' <summary>
''' Wraps a fiscal printer (the PF550, or an SY250 on a narrower path) behind async operations that
''' each build a request object, hand it to one shared pipe transport, and turn the returned capture
''' into typed results. Display, paper and drawer actions, receipt operations and reports all
''' resolve an expected device serial before sending: they use the one given at construction or fall
''' back to a successful identity read. Every capture then goes through the shared Parse routine,
''' which resets its derived fields and fills them from the exchanges it contains. Parse also
''' records problems as parse warnings instead of throwing, and any warning turns the capture's
''' Successful flag false. Money values are scaled using a decimal configuration found in the same
''' capture, so Parse must run before anything that reads amounts, such as ParseReport.
''' </summary>
Public NotInheritable Class Fiscals
    Private Sub New()
    End Sub
    Public NotInheritable Class Accent
        Private Sub New()
        End Sub
        ''' <summary>
        ''' Holds connection settings fixed at construction and reuses them for every request.
        ''' Receipt, report and peripheral calls verify the device by serial, while ReadAsync
        ''' forwards the configured serial unchanged, even when it is Nothing.
        ''' </summary>
        Public NotInheritable Class PF550
            ''' <summary>
            ''' Copied into every receipt request. Read, report and peripheral requests never carry
            ''' it.
            ''' </summary>
            Public Property ExpectedTaxNumber As String
            ''' <summary>
            ''' Created once in the constructor from the installation root and shared by every
            ''' operation of this instance.
            ''' </summary>
            Private ReadOnly _transport As Pf550PipeTransport
            ''' <summary>
            ''' Stored upper-cased with the invariant culture, so "com3" is sent as "COM3".
            ''' </summary>
            Private ReadOnly _port As String
            Private ReadOnly _baud As Integer
            ''' <summary>
            ''' When this is Nothing or whitespace, the peripheral, receipt and report paths read
            ''' the device identity first and use its serial number instead.
            ''' </summary>
            Private ReadOnly _serial As String
            ''' <summary>
            ''' Holds Nothing for the PF550 and "SY250" for the other model, so PF550 requests go
            ''' out with no model value.
            ''' </summary>
            Private ReadOnly _deviceModel As String
                ''' <summary>
                ''' Result of a display, paper or drawer action. Successful defers entirely to the
                ''' capture, which needs completion, an "ok" outcome and no parse warnings.
                ''' </summary>
                Public NotInheritable Class PeripheralResult
                    Public Property Operation As String
                    Public Property Capture As ReadResult
                    Public ReadOnly Property Successful As Boolean
                        Get
                            Return Capture IsNot Nothing AndAlso Capture.Successful
                        End Get
                    End Property
                End Class
                ''' <summary>
                ''' One line of a sale or return. It is passed to the transport unchanged in the
                ''' request's Items; nothing in this class reads its fields.
                ''' </summary>
                Public NotInheritable Class SaleLine
                    Public Property ArticleId As Integer
                    Public Property Description As String
                    Public Property UnitPrice As Decimal
                    Public Property Quantity As Decimal
                    Public Property TaxRate As Decimal
                    Public Property Domestic As Boolean
                End Class
                ''' <summary>
                ''' Receipt outcome returned by the transport as the capture's Fiscal part.
                ''' ReceiptAsync rejects a capture whose OperationId differs from the one requested.
                ''' </summary>
                Public NotInheritable Class FiscalReceiptInfo
                    Public Property DeviceModel As String
                    Public Property DocumentScope As String
                    Public Property OperationId As Guid
                    Public Property Kind As String
                    Public Property State As String
                    Public Property DocumentNumber As Integer?
                    Public Property OriginalOperationId As Guid?
                    Public Property OriginalDocumentNumber As Integer?
                    Public Property PrintedDescription As String
                    Public Property Gross As Decimal
                    Public Property TaxRate As Decimal
                    Public Property LedgerPath As String
                    Public Property Replayed As Boolean
                    Public Property ItemsHash As String
                End Class
                ''' <summary>
                ''' Wraps a receipt capture. Receipt is only a view of Capture.Fiscal, so it is
                ''' Nothing whenever the capture or its Fiscal part is missing.
                ''' </summary>
                Public NotInheritable Class ReceiptResult
                    Public Property Capture As ReadResult
                    Public ReadOnly Property Receipt As FiscalReceiptInfo
                        Get
                            Return Capture?.Fiscal
                        End Get
                    End Property
                    Public ReadOnly Property Successful As Boolean
                        Get
                            ' Success is judged by completion and the "ISSUED" state alone. Unlike
                            ' ReadResult.Successful, it does not look at Outcome or at parse
                            ' warnings, so a receipt can be successful while Parse has recorded
                            ' warnings.
                            Return Capture IsNot Nothing AndAlso Capture.Complete AndAlso Receipt?.State = "ISSUED"
                        End Get
                    End Property
                End Class
                ''' <summary>
                ''' Filled only by ParseReport, and only for an accepted "x" report whose response
                ''' has exactly six fields.
                ''' </summary>
                Public NotInheritable Class XReportInfo
                    Public Property ClosureNumber As Integer
                    Public Property FiscalMemoryTotal As Decimal?
                    ''' <summary>
                    ''' Always four entries when set, because ParseReport demands six fields and
                    ''' skips the first two. An entry is Nothing when it has no decimal point and no
                    ''' precision is known.
                    ''' </summary>
                    Public Property TaxGroupTotals As IReadOnlyList(Of Decimal?)
                End Class
                Public NotInheritable Class ReportResult
                    Public Property Kind As String
                    Public Property Capture As ReadResult
                    Public Property XReport As XReportInfo
                    ''' <summary>
                    ''' Does not check XReport. A malformed X report still turns this false, because
                    ''' ParseReport adds its failure to the capture's parse warnings.
                    ''' </summary>
                    Public ReadOnly Property Successful As Boolean
                        Get
                            Return Capture IsNot Nothing AndAlso Capture.Successful
                        End Get
                    End Property
                End Class
                ''' <summary>
                ''' Each display, paper and drawer method only validates its arguments and delegates
                ''' to PeripheralAsync with an action name, optional text and a line count (0 when
                ''' unused).
                ''' </summary>
                Public Function ClearDisplayAsync(Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of PeripheralResult)
                    Return PeripheralAsync("clearDisplay", Nothing, 0, token)
                End Function
                Public Function ShowUpperLineAsync(text As String,
                                                   Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of PeripheralResult)
                    ' These wrappers are not Async, so a null text throws straight to the caller
                    ' instead of returning a faulted task.
                    If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
                    Return PeripheralAsync("showUpperLine", text, 0, token)
                End Function
                Public Function ShowLowerLineAsync(text As String,
                                                   Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of PeripheralResult)
                    If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
                    Return PeripheralAsync("showLowerLine", text, 0, token)
                End Function
                Public Function ShowDisplayTextAsync(text As String,
                                                     Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of PeripheralResult)
                    If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
                    Return PeripheralAsync("showDisplayText", text, 0, token)
                End Function
                Public Function ShowDateTimeAsync(Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of PeripheralResult)
                    Return PeripheralAsync("showDateTime", Nothing, 0, token)
                End Function
                Public Function FeedPaperAsync(Optional lines As Integer = 3,
                                               Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of PeripheralResult)
                    ' Only 1 to 99 lines are accepted. The default of 3 passes; 0 or 100 throws
                    ' before any device call.
                    If lines < 1 OrElse lines > 99 Then Throw New ArgumentOutOfRangeException(NameOf(lines))
                    Return PeripheralAsync("feedPaper", Nothing, lines, token)
                End Function
                Public Function CutPaperAsync(Optional feedLines As Integer = 2,
                                              Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of PeripheralResult)
                    ' Cutting needs at least two feed lines, so the default 2 is the smallest
                    ' allowed value.
                    If feedLines < 2 OrElse feedLines > 99 Then Throw New ArgumentOutOfRangeException(NameOf(feedLines))
                    Return PeripheralAsync("cutPaper", Nothing, feedLines, token)
                End Function
                Public Function OpenDrawerAsync(Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of PeripheralResult)
                    Return PeripheralAsync("openDrawer", Nothing, 0, token)
                End Function
                ''' <summary>
                ''' Sends kind "sale" with no items and cash payment, unlike IssueSaleAsync, which
                ''' demands items.
                ''' </summary>
                Public Function IssueReceiptAsync(operationId As Guid, operatorNumber As Integer,
                                                  operatorPassword As String,
                                                  Optional tillNumber As Integer = 1,
                                                  Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of ReceiptResult)
                    Return ReceiptAsync(operationId, "sale", operatorNumber, operatorPassword, tillNumber,
                                        Nothing, Nothing, token, Nothing, "cash")
                End Function
                Public Function IssueSaleAsync(operationId As Guid, items As SaleLine(), paymentMethod As String,
                                               operatorNumber As Integer, operatorPassword As String,
                                               Optional tillNumber As Integer = 1,
                                               Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of ReceiptResult)
                    ' The null and empty check lives here and in ReturnItemsAsync. The retry and
                    ' recovery paths pass their items through unchecked.
                    If items Is Nothing OrElse items.Length = 0 Then Throw New ArgumentException("Fiscal items are required.")
                    Return ReceiptAsync(operationId, "sale", operatorNumber, operatorPassword, tillNumber,
                                        Nothing, Nothing, token, items, paymentMethod)
                End Function
                Public Function ReturnItemsAsync(operationId As Guid, items As SaleLine(),
                                                 operatorNumber As Integer, operatorPassword As String,
                                                 Optional tillNumber As Integer = 1,
                                                 Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of ReceiptResult)
                    If items Is Nothing OrElse items.Length = 0 Then Throw New ArgumentException("Return items are required.")
                    ' Returns use the same receipt path with kind "return", and payment is fixed
                    ' to cash.
                    Return ReceiptAsync(operationId, "return", operatorNumber, operatorPassword, tillNumber,
                                        Nothing, Nothing, token, items, "cash")
                End Function
                Public Function RetrySaleBeforeOpenAsync(operationId As Guid, items As SaleLine(), paymentMethod As String,
                                                         operatorNumber As Integer, operatorPassword As String,
                                                         Optional tillNumber As Integer = 1,
                                                         Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of ReceiptResult)
                    ' Same request shape as IssueSaleAsync but with kind "retry". The items array
                    ' is not validated here.
                    Return ReceiptAsync(operationId, "retry", operatorNumber, operatorPassword, tillNumber,
                                        Nothing, Nothing, token, items, paymentMethod)
                End Function
                Public Function VoidReceiptAsync(operationId As Guid, originalOperationId As Guid,
                                                 originalDocumentNumber As Integer,
                                                 operatorNumber As Integer, operatorPassword As String,
                                                 Optional tillNumber As Integer = 1,
                                                 Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of ReceiptResult)
                    ' Only voids carry the original operation ID and document number. Items are
                    ' Nothing and payment is cash.
                    Return ReceiptAsync(operationId, "void", operatorNumber, operatorPassword, tillNumber,
                                        originalOperationId, originalDocumentNumber, token, Nothing, "cash")
                End Function
                Public Function GetReceiptOperationAsync(operationId As Guid,
                                                         Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of ReceiptResult)
                    ' A status lookup sends operator 0, an empty password and till 0, but still
                    ' needs a non-empty operation ID and a Fiscal result carrying that same ID.
                    Return ReceiptAsync(operationId, "status", 0, "", 0, Nothing, Nothing, token, Nothing, "cash")
                End Function
                Public Function RecoverSaleAsync(operationId As Guid, items As SaleLine(), paymentMethod As String,
                                                 operatorNumber As Integer, operatorPassword As String,
                                                 cancel As Boolean,
                                                 Optional tillNumber As Integer = 1,
                                                 Optional token As Threading.CancellationToken = Nothing,
                                                 Optional returning As Boolean = False) _
                    As Task(Of ReceiptResult)
                    ' Four kinds are possible. For example, cancel=True with returning=True gives
                    ' "abandon_return", and cancel=False with returning=False gives "recover".
                    Dim kind = If(cancel, "abandon", "recover") & If(returning, "_return", "")
                    Return ReceiptAsync(operationId, kind, operatorNumber, operatorPassword, tillNumber,
                                        Nothing, Nothing, token, items, paymentMethod)
                End Function
                Public Function ReconcileReceiptAsync(operationId As Guid,
                                                      Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of ReceiptResult)
                    ' Shaped like the status lookup but with kind "reconcile", so the same
                    ' operation-ID checks apply.
                    Return ReceiptAsync(operationId, "reconcile", 0, "", 0, Nothing, Nothing, token, Nothing, "cash")
                End Function
                Public Function PrintXReportAsync(Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of ReportResult)
                    ' Reports that move no money pass an amount of 0. Only the cash in and cash
                    ' out calls send a real amount.
                    Return PrintReportAsync("x", token, 0D)
                End Function
                Public Function PrintDiagnosticReportAsync(Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of ReportResult)
                    Return PrintReportAsync("diagnostic", token, 0D)
                End Function
                Public Function PrintZReportAsync(Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of ReportResult)
                    Return PrintReportAsync("z", token, 0D)
                End Function
                Public Function CashInAsync(amount As Decimal,
                                            Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of ReportResult)
                    ' Zero and negative amounts are rejected synchronously. For example, 0D throws
                    ' ArgumentOutOfRangeException before any device call.
                    If amount <= 0D Then Throw New ArgumentOutOfRangeException(NameOf(amount))
                    Return PrintReportAsync("cashIn", token, amount)
                End Function
                Public Function CashOutAsync(amount As Decimal,
                                             Optional token As Threading.CancellationToken = Nothing) _
                    As Task(Of ReportResult)
                    If amount <= 0D Then Throw New ArgumentOutOfRangeException(NameOf(amount))
                    Return PrintReportAsync("cashOut", token, amount)
                End Function
                ''' <summary>
                ''' Builds a report result from a capture that Parse has already processed. It
                ''' relies on the capture's DecimalConfiguration for amounts and adds failures to
                ''' its parse warnings.
                ''' </summary>
                Public Shared Function ParseReport(kind As String, capture As ReadResult) As ReportResult
                    Dim result As New ReportResult With {.Kind = kind, .Capture = capture}
                    ' Picks the last exchange whose purpose is "print_" plus the kind, for example
                    ' "print_cashIn" for a cash-in.
                    Dim reportExchange = capture.Exchanges.LastOrDefault(Function(e) e.Purpose = $"print_{kind}")
                    ' Only an accepted X report is decoded. Every other kind, or a rejected or
                    ' absent print exchange, returns with XReport left Nothing.
                    If reportExchange Is Nothing OrElse Not reportExchange.CommandAccepted OrElse kind <> "x" Then Return result
                    Try
                        ' Example with 2 configured decimals: "123,4500,100,200,300,400" gives
                        ' closure 123, fiscal memory total 45.00 and group totals 1.00, 2.00, 3.00
                        ' and 4.00.
                        Dim fields = reportExchange.Text.Split(","c)
                        Require(fields, 6)
                        result.XReport = New XReportInfo With {
                            .ClosureNumber = Integer.Parse(fields(0).Trim(), Globalization.CultureInfo.InvariantCulture),
                            .FiscalMemoryTotal = Money(fields(1), capture),
                            .TaxGroupTotals = Array.AsReadOnly(fields.Skip(2).Select(Function(x) Money(x, capture)).ToArray())}
                    Catch ex As FormatException
                        ' Recording the failure as a warning instead of throwing makes both the
                        ' capture and this report unsuccessful while keeping the raw exchange
                        ' available.
                        capture.ParseWarnings.Add("X report response: " & ex.Message)
                    Catch ex As OverflowException
                        capture.ParseWarnings.Add("X report response: " & ex.Message)
                    End Try
                    Return result
                End Function
                ''' <summary>
                ''' Convenience constructor that always targets the PF550, defaulting to COM3 at
                ''' 9600 baud.
                ''' </summary>
                Public Sub New(installationRoot As String,
                           Optional port As String = "COM3",
                           Optional baud As Integer = 9600,
                           Optional expectedSerial As String = Nothing)
                    Me.New(installationRoot, port, baud, expectedSerial, "PF550")
                End Sub
                Public Sub New(installationRoot As String,
                           port As String,
                           baud As Integer,
                           expectedSerial As String,
                           deviceModel As String)
                    ' Only these two model strings are accepted. Any other value throws before the
                    ' transport is created.
                    If deviceModel <> "PF550" AndAlso deviceModel <> "SY250" Then _
                    Throw New ArgumentException("Unsupported fiscal model.")
                ' The PF550 is stored as Nothing and the SY250 by name. PeripheralAsync and the
                ' requests check this field.
                _deviceModel = If(deviceModel = "SY250", deviceModel, Nothing)
                _transport = New Pf550PipeTransport(installationRoot)
                ' A Nothing port fails here, because it is upper-cased without a null check.
                _port = port.ToUpperInvariant()
                _baud = baud
                _serial = expectedSerial
            End Sub
            ''' <summary>
            ''' The Read... methods each map to a ReadQuery value and leave all validation and
            ''' parsing to ReadAsync.
            ''' </summary>
            Public Function ReadIdentityAsync(Optional token As Threading.CancellationToken = Nothing) _
                As Task(Of ReadResult)
                Return ReadAsync(ReadQuery.Identity, cancellationToken:=token)
            End Function
            Public Function ReadStatusAsync(Optional token As Threading.CancellationToken = Nothing) _
                As Task(Of ReadResult)
                Return ReadAsync(ReadQuery.Status, cancellationToken:=token)
            End Function
            Public Function ReadDateTimeAsync(Optional token As Threading.CancellationToken = Nothing) _
                As Task(Of ReadResult)
                Return ReadAsync(ReadQuery.DateTime, cancellationToken:=token)
            End Function
            Public Function ReadTaxRatesAsync(Optional token As Threading.CancellationToken = Nothing) _
                As Task(Of ReadResult)
                Return ReadAsync(ReadQuery.TaxRates, cancellationToken:=token)
            End Function
            Public Function ReadJournalInfoAsync(Optional token As Threading.CancellationToken = Nothing) _
                As Task(Of ReadResult)
                Return ReadAsync(ReadQuery.JournalInfo, cancellationToken:=token)
            End Function
            ''' <summary>
            ''' The document number goes out as Number. maxLines defaults to 256 here but to 512 in
            ''' the range and period reads.
            ''' </summary>
            Public Function ReadJournalDocumentAsync(documentNumber As Integer,
                                                 Optional maxLines As Integer = 256,
                                                 Optional token As Threading.CancellationToken = Nothing) _
                As Task(Of ReadResult)
                Return ReadAsync(ReadQuery.JournalDocument,
                             number:=documentNumber, maxLines:=maxLines,
                             cancellationToken:=token)
            End Function
            ''' <summary>
            ''' The range bounds are forwarded as Number and EndNumber with no ordering check on
            ''' this side.
            ''' </summary>
            Public Function ReadJournalRangeAsync(first As Integer, last As Integer,
                                              Optional maxLines As Integer = 512,
                                              Optional token As Threading.CancellationToken = Nothing) _
                As Task(Of ReadResult)
                Return ReadAsync(ReadQuery.JournalRange,
                             number:=first, endNumber:=last, maxLines:=maxLines,
                             cancellationToken:=token)
            End Function
            Public Function ReadHeaderAsync(line As Integer,
                                        Optional token As Threading.CancellationToken = Nothing) _
                As Task(Of ReadResult)
                ' The header line index is sent in the generic Number slot.
                Return ReadAsync(ReadQuery.Header, number:=line, cancellationToken:=token)
            End Function
            Public Function ReadPluAsync(plu As Integer,
                                     Optional token As Threading.CancellationToken = Nothing) _
                As Task(Of ReadResult)
                ' The PLU number is also sent in the Number slot.
                Return ReadAsync(ReadQuery.Plu, number:=plu, cancellationToken:=token)
            End Function
            Public Function ReadJournalPeriodAsync(first As Date, last As Date,
                                               Optional documentTypes As String = "A",
                                               Optional maxLines As Integer = 512,
                                               Optional token As Threading.CancellationToken = Nothing) _
                As Task(Of ReadResult)
                ' This checks only the first date's lower year bound and the last date's upper
                ' one. ReadAsync then checks all four bounds and the ordering, and throws
                ' ArgumentException rather than ArgumentOutOfRangeException.
                If first.Year < 2000 OrElse last.Year > 2099 Then Throw _
                New ArgumentOutOfRangeException(NameOf(first))
                Return ReadAsync(ReadQuery.JournalPeriod, maxLines:=maxLines,
                             cancellationToken:=token, fromDate:=first,
                             toDate:=last, documentTypes:=documentTypes)
            End Function
                ''' <summary>
                ''' Turns a capture's raw exchanges into typed fields. It can run again on the same
                ''' result because it clears every derived field first, though DecimalConfiguration
                ''' is never reset and can carry over from an earlier parse.
                ''' </summary>
                Public Shared Sub Parse(result As ReadResult)
                    result.ParseWarnings.Clear()
                    result.IdentityData = Nothing : result.FirmwareVersion = Nothing
                    result.StatusData = Nothing : result.DeviceDateTime = Nothing
                    result.ExtendedStatus = Nothing : result.FiscalEntry = Nothing
                    result.CurrentReceipt = Nothing : result.ServiceContract = Nothing
                    result.TaxRates = Nothing : result.TaxIdentity = Nothing
                    result.Journal = Nothing : result.Transaction = Nothing
                    result.Daily = Nothing : result.LastDocumentNumber = Nothing
                    result.FreeFiscalEntries = Nothing : result.HeaderText = Nothing
                    result.Plu = Nothing : result.JournalLines = Nothing : result.Fields = Nothing
                    Try
                        ' A Nothing identity becomes an empty array, so IdentityData stays
                        ' Nothing. Six or more fields are needed, extra fields are ignored, and
                        ' only the serial number is trimmed.
                        Dim framed = result.Identity?.Split(","c), identityText = If(framed, New String() {})
                        If identityText.Length >= 6 Then result.IdentityData = New IdentityInfo With {
                            .Model = identityText(0), .Firmware = identityText(1),
                            .Checksum = identityText(2), .Switches = identityText(3),
                            .Country = identityText(4),
                            .SerialNumber = identityText(5).Trim()}
                        ' Everything below reads only the last exchange, apart from the guard and
                        ' journal lookups. A capture with no exchanges ends after the identity
                        ' step without a warning.
                        Dim lastExchange = result.Exchanges.LastOrDefault
                        If lastExchange Is Nothing Then Return
                        ' The bytes are kept, but the warning makes Successful false.
                        If lastExchange.Error = "invalid_cp1251_data" Then _
                        result.ParseWarnings.Add("Invalid CP1251 text; original bytes retained.")
                        ' Twelve hex characters decode to six status bytes. Any other length
                        ' leaves StatusData Nothing, and non-hex characters raise a
                        ' FormatException that becomes a warning.
                        If lastExchange.StatusHex?.Length = 12 Then
                            Dim status = Convert.FromHexString(lastExchange.StatusHex)
                            ' Each flag is Bit(status, byte, bit). For example, GeneralError tests
                            ' byte 0 with mask 1<<5 = 0x20, and PaperOut tests byte 2 with mask
                            ' 0x01.
                            result.StatusData = New StatusInfo With {
                                .Hex = lastExchange.StatusHex,
                                .GeneralError = Bit(status, 0, 5), .InvalidCommand = Bit(status, 0, 1),
                                .SyntaxError = Bit(status, 0, 0), .CommandNotAllowed = Bit(status, 1, 1),
                                .ClockNotSet = Bit(status, 0, 2), .CoverOpen = Bit(status, 1, 5),
                                .PaperOut = Bit(status, 2, 0), .PaperNearEnd = Bit(status, 2, 1),
                                .ReceiptOpen = Bit(status, 2, 3), .VoidReceiptOpen = Bit(status, 1, 3),
                                .FiscalMemoryFull = Bit(status, 4, 4), .FiscalMemoryLow = Bit(status, 4, 3),
                                .FiscalMemoryMissing = Bit(status, 4, 2),
                                .FiscalMemoryWriteError = Bit(status, 4, 0),
                                .Fiscalized = Bit(status, 5, 3), .FiscalMemoryReadOnly = Bit(status, 5, 0)}
                        End If
                        ' A rejected command keeps its decoded status bits but gets no Fields and
                        ' no query data, and no warning is added here.
                        If Not lastExchange.CommandAccepted Then Return
                        ' The newest accepted precision guard supplies the monetary scaling before
                        ' any query-specific amounts are parsed. If its text is malformed, the
                        ' exception ends parsing with a warning before Fields is set.
                        Dim guard = result.Exchanges.LastOrDefault(
                        Function(x) x.Purpose = "precision_guard" AndAlso x.CommandAccepted)
                        If guard IsNot Nothing Then result.DecimalConfiguration =
                        ParseDecimalConfiguration(guard.Text)
                        ' Fields keeps the raw comma split for every accepted query, including
                        ' queries that have no Case below, such as printerMainSettings,
                        ' printerSerialSettings and serverParameters.
                        Dim text = lastExchange.Text, parts = text.Split(","c)
                        result.Fields = Array.AsReadOnly(parts)
                        ' Query holds the lower-camel names that ReadAsync builds from ReadQuery,
                        ' and each Case label must match one of them exactly.
                        Select Case result.Query
                            ' Identity and status need nothing beyond the identity split and
                            ' status bits already decoded above.
                            Case "identity"
                            Case "status"
                            Case "firmware"
                                ' With ten or more fields the version is built from fields 4, 5
                                ' and 6. For example, "1", "02" and "3" give "1.02.3".
                                If parts.Length >= 10 Then
                                    Dim firmware = parts(4) & "." & parts(5) & "." & parts(6)
                                    result.FirmwareVersion = firmware
                                ElseIf parts.Length = 6 AndAlso parts(0) = "FP-550" Then
                                    result.FirmwareVersion = parts(1)
                                Else
                                    ' Any other layout becomes a warning, leaving FirmwareVersion
                                    ' Nothing.
                                    Throw New FormatException("Unknown special diagnostic layout.")
                                End If
                            Case "extendedStatus"
                                ' At least eleven characters, all '0' or '1', are required. Longer
                                ' strings pass, and the extra characters are kept only in RawBits.
                                If text.Length < 11 OrElse text.Any(Function(c) c <> "0"c AndAlso c <> "1"c) Then Throw New FormatException("Unknown extended-status layout.")
                                ' Each flag is true when its character is '1', except
                                ' ZReportRequired, which is true when character 10 is '0'. For
                                ' example, "00000000001" gives ZReportRequired False.
                                result.ExtendedStatus = New ExtendedStatusInfo With {
                                    .JournalNotResponding = text(0) = "1"c,
                                    .JournalFormatted = text(1) = "1"c,
                                    .JournalReadOnly = text(2) = "1"c,
                                    .ServiceContractExpired = text(3) = "1"c,
                                    .NoCryptoModuleAfterBlockingDate = text(4) = "1"c,
                                    .NoSuccessfulConnectionAfterBlockingDate = text(5) = "1"c,
                                    .NoCryptoModule = text(6) = "1"c,
                                    .PrinterRegistered = text(7) = "1"c,
                                    .PrinterDeregistered = text(8) = "1"c,
                                    .Hours240NotSent = text(9) = "1"c,
                                    .ZReportRequired = text(10) = "0"c,
                                    .RawBits = text}
                            Case "dateTime"
                                ' Both formats are tried. The two-digit year is resolved through
                                ' ParseDate's 2099 pivot, so "05-03-24 10:00:00" becomes 5 March
                                ' 2024.
                                result.DeviceDateTime = ParseDate(text, "dd-MM-yy HH:mm:ss", "dd-MM-yyyy HH:mm:ss")
                            Case "taxRates"
                                ' Require demands exactly four rates, not at least four.
                                Require(parts, 4)
                                Dim rates As New Dictionary(Of String, Decimal?)
                                For i As Integer = 0 To 3
                                    Dim rate As Decimal
                                    ' Keys are single characters at consecutive code points
                                    ' starting from 0x410. A rate that does not parse is stored as
                                    ' Nothing rather than failing the whole query; for example,
                                    ' "20.00,9.00,0.00,x" gives a Nothing fourth entry.
                                    rates(New String({ChrW(&H410 + i)})) = If(Decimal.TryParse(parts(i).Trim(), Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, rate), rate, CType(Nothing, Decimal?))
                                Next
                                result.TaxRates = New ObjectModel.ReadOnlyDictionary(Of String, Decimal?)(rates)
                            Case "taxIdentity"
                                Require(parts, 2)
                                ' Both numbers are trimmed but otherwise kept as text.
                                result.TaxIdentity = New TaxIdentityInfo With {.TaxNumber = parts(0).Trim(), .VatNumber = parts(1).Trim()}
                            Case "lastDocumentNumber"
                                ' The whole response must be one integer, possibly padded with
                                ' spaces.
                                result.LastDocumentNumber = I(text)
                            Case "freeFiscalEntries"
                                Require(parts, 2)
                                ' Two fields are required, but only the first is kept.
                                result.FreeFiscalEntries = I(parts(0))
                            Case "journalInfo", "journalExtendedInfo"
                                Require(parts, 7)
                                ' The first field must be exactly "P". Any other marker becomes a
                                ' warning and Journal stays Nothing.
                                If parts(0) <> "P" Then Throw New FormatException("Unknown journal info marker.")
                                ' Only the byte sizes depend on the query. In the extended form
                                ' "1F40" means 8000, while closure and document numbers are always
                                ' decimal through I.
                                Dim numberBase = If(result.Query = "journalExtendedInfo", 16, 10)
                                result.Journal = New JournalInfo With {
                                    .TotalBytes = Convert.ToInt64(parts(1), numberBase),
                                    .UsedBytes = Convert.ToInt64(parts(2), numberBase),
                                    .FirstClosure = I(parts(3)), .LastClosure = I(parts(4)),
                                    .FirstDocument = I(parts(5)), .LastDocument = I(parts(6))}
                            Case "transactionState"
                                ' Three fields mean no tender value, and four include one. Any
                                ' other count or open flag is rejected as a warning.
                                If parts.Length <> 3 AndAlso parts.Length <> 4 Then Throw New FormatException("Unknown transaction layout.")
                                If parts(0).Trim() <> "0" AndAlso parts(0).Trim() <> "1" Then Throw New FormatException("Unknown Open flag.")
                                ' The raw amount strings are kept next to the converted values,
                                ' because Money returns Nothing when the text has no decimal point
                                ' and no precision is known.
                                result.Transaction = New TransactionInfo With {
                                    .IsOpen = parts(0).Trim() = "1", .ItemCount = I(parts(1)),
                                    .AmountRaw = parts(2),
                                    .TenderRaw = If(parts.Length = 4, parts(3), Nothing),
                                    .Amount = Money(parts(2), result),
                                    .Tender = If(parts.Length = 4, Money(parts(3), result), CType(Nothing, Decimal?))}
                            Case "dailyTotals"
                                Require(parts, 4)
                                ' Exactly four fields. The fourth counter is stored as raw text
                                ' without conversion.
                                result.Daily = New DailyInfo With {.Total = Money(parts(0), result),
                                .Unpaid = Money(parts(1), result), .FiscalReceiptCount = I(parts(2)), .FourthCounterRaw = parts(3)}
                            Case "dailyNetTotals"
                                ' In the four-field layout Daily stays Nothing and only Fields
                                ' carries the data. The added warning makes the read unsuccessful.
                                If parts.Length = 4 Then
                                    result.ParseWarnings.Add("Firmware 1.01MK returns four fields for command 65; Total/group mapping remains unverified. Exact fields retained.")
                                    Exit Select
                                End If
                                Require(parts, 5)
                                ' The four entries after the total are group totals.
                                ' TaxGroupTotals is set only when all of them convert, so one
                                ' Nothing leaves the list unset while Total may still be filled.
                                Dim totals = parts.Skip(1).Select(Function(x) Money(x, result)).ToArray()
                                result.Daily = New DailyInfo With {.Total = Money(parts(0), result)}
                                If totals.All(Function(x) x.HasValue) Then result.Daily.TaxGroupTotals =
                            Array.AsReadOnly(totals.Select(Function(x) x.Value).ToArray())
                            Case "additionalDailyInfo"
                                Require(parts, 6)
                                ' Six fields map in order to cash, credit, debit, cheque, last
                                ' closure and next receipt number.
                                result.Daily = New DailyInfo With {.Cash = Money(parts(0), result),
                                .Credit = Money(parts(1), result), .Debit = Money(parts(2), result),
                                .Cheque = Money(parts(3), result), .LastClosure = I(parts(4)),
                                .NextReceipt = I(parts(5))}
                            Case "lastFiscalEntry"
                                Require(parts, 6)
                                ' An optional leading "P" is stripped, so "P0123" and "0123" both
                                ' give entry number 123.
                                Dim id = If(parts(0).StartsWith("P", StringComparison.Ordinal), parts(0).Substring(1), parts(0))
                                ' Fields 1 to 4 are group totals and field 5 is a ddMMyy date,
                                ' read with the same 2099 pivot.
                                result.FiscalEntry = New FiscalEntryInfo With {
                                    .Number = I(id), .EntryDate = ParseDate(parts(5), "ddMMyy"),
                                    .TaxGroupTotals = Array.AsReadOnly(parts.Skip(1).Take(4).Select(Function(x) Money(x, result)).ToArray())}
                            Case "currentReceipt"
                                Require(parts, 5)
                                ' The void flag must be exactly "0" or "1", and the remaining four
                                ' fields are group totals.
                                If parts(0) <> "0" AndAlso parts(0) <> "1" Then Throw New FormatException("Unknown CanVd flag.")
                                result.CurrentReceipt = New ReceiptInfo With {.CanVoid = parts(0) = "1",
                                .TaxGroupTotals = Array.AsReadOnly(parts.Skip(1).Select(Function(x) Money(x, result)).ToArray())}
                            Case "decimalsAndVats"
                                ' A direct decimals query replaces any configuration taken from a
                                ' precision guard earlier in this parse.
                                result.DecimalConfiguration = ParseDecimalConfiguration(text)
                            Case "serviceContract"
                                Require(parts, 3)
                                ' Both dates must use the full four-digit-year format. The service
                                ' code stays raw.
                                result.ServiceContract = New ServiceContractInfo With {
                                    .StartDate = ParseDate(parts(0), "dd-MM-yyyy HH:mm:ss"),
                                    .EndDate = ParseDate(parts(1), "dd-MM-yyyy HH:mm:ss"),
                                    .ServiceCode = parts(2)}
                            Case "header"
                                result.HeaderText = text
                            Case "plu", "pluFirst"
                                ' A bare "F" response means no PLU record, so Plu stays Nothing
                                ' without a warning.
                                If text = "F" Then Return
                                ' The split stops at seven parts, so commas inside the name
                                ' survive. For example, a name field of "Milk, 1L" stays whole.
                                Dim pluParts = text.Split(","c, 7)
                                Require(pluParts, 7)
                                If Not pluParts(0).StartsWith("P", StringComparison.Ordinal) Then Throw New FormatException("Unknown PLU marker.")
                                ' The number comes after the required "P" marker, and price,
                                ' quantity and total are plain decimals that are not scaled by
                                ' Money.
                                result.Plu = New PluInfo With {.Number = I(pluParts(0).Substring(1)),
                                .TaxGroup = pluParts(1), .ProgrammedAt = ParseDate(pluParts(2), "dd-MM-yyyy HH:mm:ss"),
                                .Price = D(pluParts(3)), .Quantity = D(pluParts(4)), .Total = D(pluParts(5)),
                                .Name = pluParts(6)}
                            Case "journalDocument", "journalRange", "journalClosure", "journalPeriod"
                                Dim lines As New List(Of String)
                                ' Journal text is collected from every exchange in order except
                                ' the identity guard, because a journal read spans many exchanges.
                                For Each pair In result.Exchanges.Where(
                                Function(x) x.Purpose <> "identity_guard")
                                    ' Rejected exchanges are skipped silently instead of ending
                                    ' the collection.
                                    If Not pair.CommandAccepted Then Continue For
                                    ' A "P," line contributes the text after its prefix, a "*,"
                                    ' line contributes an empty line, and "F" is ignored. Any
                                    ' other text abandons the whole journal with a warning,
                                    ' leaving JournalLines Nothing.
                                    If pair.Text.StartsWith("P,", StringComparison.Ordinal) Then
                                        lines.Add(pair.Text.Substring(2))
                                    ElseIf pair.Text.StartsWith("*,", StringComparison.Ordinal) Then
                                        lines.Add("")
                                    ElseIf pair.Text.Trim() <> "F" Then
                                        Throw New FormatException("Unknown journal line marker.")
                                    End If
                                Next
                                ' Only a fully collected list is published, so partial journals
                                ' are never exposed.
                                result.JournalLines = lines.AsReadOnly()
                        End Select
                    Catch ex As FormatException
                        result.ParseWarnings.Add(ex.Message)
                    Catch ex As OverflowException
                        result.ParseWarnings.Add(ex.Message)
                    Catch ex As ArgumentException
                        result.ParseWarnings.Add(ex.Message)
                    End Try
                End Sub
                ''' <summary>
                ''' Tests bit `position` of byte `index`. For example, index 1 and position 5 checks
                ''' mask 0x20 of the second byte.
                ''' </summary>
                Private Shared Function Bit(status As Byte(), index As Integer, position As Integer) As Boolean
                    Return (status(index) And (1 << position)) <> 0
                End Function
                ''' <summary>
                ''' The configuration response must have exactly eight fields: rounding, decimals,
                ''' currency, active groups and four rates.
                ''' </summary>
                Private Shared Function ParseDecimalConfiguration(text As String) As DecimalConfigurationInfo
                    Dim parts = text.Split(","c)
                    Require(parts, 8)
                    Dim precision = I(parts(1))
                    ' Only 0 to 4 decimals are accepted, which keeps the divisor Money computes at
                    ' 10,000 or less.
                    If precision < 0 OrElse precision > 4 Then Throw New FormatException("Unsupported monetary precision.")
                    Return New DecimalConfigurationInfo With {
                    .Rounding = I(parts(0)),
                    .Decimals = precision,
                    .Currency = parts(2).Trim(),
                    .ActiveTaxGroups = parts(3),
                    .Rates = Array.AsReadOnly(parts.Skip(4).Select(Function(x) D(x)).ToArray())}
                End Function
                ''' <summary>
                ''' Text containing a point is taken literally. Otherwise it is treated as
                ''' fixed-point and divided by 10^Decimals; for example, with 2 decimals "12345"
                ''' becomes 123.45, while "123.45" stays 123.45.
                ''' </summary>
                Private Shared Function Money(text As String, result As ReadResult) As Decimal?
                    If text.Contains("."c) Then Return D(text)
                    If result.DecimalConfiguration Is Nothing Then
                        ' The precision warning is added only once, however many amounts in the
                        ' same response lack precision.
                        If Not result.ParseWarnings.Contains("Monetary precision unavailable; raw fixed-point values retained.") Then _
                        result.ParseWarnings.Add("Monetary precision unavailable; raw fixed-point values retained.")
                        Return Nothing
                    End If
                    ' With 0 decimals the loop never runs and the divisor stays 1, so the value is
                    ' returned unscaled.
                    Dim divisor As Decimal = 1
                    For i As Integer = 1 To result.DecimalConfiguration.Decimals
                        divisor *= 10
                    Next
                    Return D(text) / divisor
                End Function
                ''' <summary>
                ''' Demands an exact field count. Too many fields fail just like too few, for
                ''' example "Expected 4 fields, received 5."
                ''' </summary>
                Private Shared Sub Require(fields As String(), count As Integer)
                    If fields.Length <> count Then Throw New FormatException(
                    $"Expected {count} fields, received {fields.Length}.")
                End Sub

                ''' <summary>
                ''' Allows only a leading sign and a point, with the invariant culture. Thousands
                ''' separators, exponents and "1,5" throw FormatException.
                ''' </summary>
                Private Shared Function D(value As String) As Decimal
                    Return Decimal.Parse(value.Trim(), Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture)
                End Function
                Private Shared Function I(value As String) As Integer
                    ' Parses a trimmed invariant integer. Out-of-range input throws
                    ' OverflowException, which Parse turns into a warning.
                    Return Integer.Parse(value.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
                End Function
                Private Shared Function L(value As String) As Long
                    ' Applies the same trimmed invariant rules as I, but with a Long range.
                    Return Long.Parse(value.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
                End Function
                Private Shared Function ParseDate(value As String, ParamArray formats As String()) As Date
                    ' The invariant culture is read-only, so it is cloned before its calendar's
                    ' two-digit-year limit is changed.
                    Dim culture = DirectCast(Globalization.CultureInfo.InvariantCulture.Clone(), Globalization.CultureInfo)
                    ' Two-digit years map to 2000–2099, so "99" means 2099 rather than 1999.
                    culture.DateTimeFormat.Calendar.TwoDigitYearMax = 2099
                    ' The result is marked Unspecified, so the device-local clock value is never
                    ' shifted by a time zone.
                    Return Date.SpecifyKind(Date.ParseExact(value.Trim(), formats, culture, Globalization.DateTimeStyles.None), DateTimeKind.Unspecified)
                End Function
            ''' <summary>
            ''' ReadAsync sends each name with its first letter lowercased, for example
            ''' DailyNetTotals becomes "dailyNetTotals", which must match Parse's Case labels. Names
            ''' starting with Journal also request memory-only capture.
            ''' </summary>
            Public Enum ReadQuery
                Identity
                Firmware
                Status
                ExtendedStatus
                [DateTime]
                TaxRates
                TaxIdentity
                LastFiscalEntry
                DailyNetTotals
                DailyTotals
                FreeFiscalEntries
                TransactionState
                CurrentReceipt
                AdditionalDailyInfo
                LastDocumentNumber
                JournalInfo
                JournalExtendedInfo
                Header
                DecimalsAndVats
                PrinterMainSettings
                PrinterSerialSettings
                ServerParameters
                ServiceContract
                Plu
                PluFirst
                JournalDocument
                JournalRange
                JournalClosure
                JournalPeriod
            End Enum
            ''' <summary>
            ''' One request and response pair in a capture. Parse relies on Purpose,
            ''' CommandAccepted, Text, StatusHex and Error to decide what each exchange contributes.
            ''' </summary>
            Public NotInheritable Class Exchange
                Public Property Index As Integer
                Public Property Purpose As String
                Public Property Command As Integer
                Public Property PayloadHex As String
                Public Property StartedUtc As DateTimeOffset
                Public Property FinishedUtc As DateTimeOffset
                Public Property SdkResult As String
                Public Property Response As Integer()
                Public Property DataHex As String
                Public Property StatusHex As String
                Public Property Text As String
                Public Property FrameValid As Boolean
                Public Property CommandAccepted As Boolean
                Public Property [Error] As String
                Public Property PayloadRedacted As Boolean
            End Class
            ''' <summary>
            ''' The raw capture plus everything Parse derives from it. The typed members are Nothing
            ''' until Parse fills them.
            ''' </summary>
            Public NotInheritable Class ReadResult
                Public Property Query As String
                Public Property Port As String
                Public Property Identity As String
                Public Property CapturePath As String
                Public Property Complete As Boolean
                Public Property Outcome As String
                ''' <summary>
                ''' Starts as an empty array, so Parse's LastOrDefault calls return Nothing instead
                ''' of failing when the transport reports no exchanges.
                ''' </summary>
                Public Property Exchanges As Exchange() = {}
                Public Property Fiscal As FiscalReceiptInfo
                Public Property IdentityData As IdentityInfo
                Public Property FirmwareVersion As String
                Public Property StatusData As StatusInfo
                Public Property DeviceDateTime As Date?
                Public Property DecimalConfiguration As DecimalConfigurationInfo
                Public Property ExtendedStatus As ExtendedStatusInfo
                Public Property FiscalEntry As FiscalEntryInfo
                Public Property CurrentReceipt As ReceiptInfo
                Public Property ServiceContract As ServiceContractInfo
                Public Property TaxRates As IReadOnlyDictionary(Of String, Decimal?)
                Public Property TaxIdentity As TaxIdentityInfo
                Public Property Journal As JournalInfo
                Public Property Transaction As TransactionInfo
                Public Property Daily As DailyInfo
                Public Property LastDocumentNumber As Integer?
                Public Property FreeFiscalEntries As Integer?
                Public Property HeaderText As String
                Public Property Plu As PluInfo
                Public Property JournalLines As IReadOnlyList(Of String)
                Public Property Fields As IReadOnlyList(Of String)
                ''' <summary>
                ''' Any entry, even a note that the raw values were kept, makes Successful false.
                ''' </summary>
                Public Property ParseWarnings As New List(Of String)
                Public ReadOnly Property Successful As Boolean
                    Get
                        Return Complete AndAlso Outcome = "ok" AndAlso ParseWarnings.Count = 0
                    End Get
                End Property
            End Class
            Public NotInheritable Class IdentityInfo
                Public Property Model As String
                Public Property Firmware As String
                Public Property Checksum As String
                Public Property Switches As String
                Public Property Country As String
                Public Property SerialNumber As String
            End Class
            Public NotInheritable Class TaxIdentityInfo
                Public Property TaxNumber As String
                Public Property VatNumber As String
            End Class
            Public NotInheritable Class JournalInfo
                Public Property TotalBytes As Long
                Public Property UsedBytes As Long
                Public Property FirstClosure As Integer
                Public Property LastClosure As Integer
                Public Property FirstDocument As Integer
                Public Property LastDocument As Integer
            End Class
            Public NotInheritable Class TransactionInfo
                Public Property IsOpen As Boolean
                Public Property ItemCount As Integer
                Public Property Amount As Decimal?
                Public Property AmountRaw As String
                Public Property Tender As Decimal?
                Public Property TenderRaw As String
            End Class
            Public NotInheritable Class DailyInfo
                Public Property Total As Decimal?
                Public Property Unpaid As Decimal?
                Public Property FiscalReceiptCount As Integer?
                Public Property FourthCounterRaw As String
                ''' <summary>
                ''' Non-nullable and only assigned when every group total converts, so a partial
                ''' list never appears.
                ''' </summary>
                Public Property TaxGroupTotals As IReadOnlyList(Of Decimal)
                Public Property Cash As Decimal?
                Public Property Credit As Decimal?
                Public Property Debit As Decimal?
                Public Property Cheque As Decimal?
                Public Property LastClosure As Integer?
                Public Property NextReceipt As Integer?
            End Class
            Public NotInheritable Class DecimalConfigurationInfo
                Public Property Rounding As Integer
                Public Property Decimals As Integer
                Public Property Currency As String
                Public Property ActiveTaxGroups As String
                Public Property Rates As IReadOnlyList(Of Decimal)
            End Class
            Public NotInheritable Class FiscalEntryInfo
                Public Property Number As Integer
                Public Property EntryDate As Date
                Public Property TaxGroupTotals As IReadOnlyList(Of Decimal?)
            End Class
            Public NotInheritable Class ReceiptInfo
                Public Property CanVoid As Boolean
                Public Property TaxGroupTotals As IReadOnlyList(Of Decimal?)
            End Class
            Public NotInheritable Class ServiceContractInfo
                Public Property StartDate As Date
                Public Property EndDate As Date
                Public Property ServiceCode As String
            End Class
            Public NotInheritable Class ExtendedStatusInfo
                Public Property JournalNotResponding As Boolean
                Public Property JournalFormatted As Boolean
                Public Property JournalReadOnly As Boolean
                Public Property ServiceContractExpired As Boolean
                Public Property NoCryptoModuleAfterBlockingDate As Boolean
                Public Property NoSuccessfulConnectionAfterBlockingDate As Boolean
                Public Property NoCryptoModule As Boolean
                Public Property PrinterRegistered As Boolean
                Public Property PrinterDeregistered As Boolean
                Public Property Hours240NotSent As Boolean
                Public Property ZReportRequired As Boolean
                Public Property RawBits As String
            End Class
            Public NotInheritable Class PluInfo
                Public Property Number As Integer
                Public Property TaxGroup As String
                Public Property ProgrammedAt As Date?
                Public Property Price As Decimal
                Public Property Quantity As Decimal
                Public Property Total As Decimal
                Public Property Name As String
            End Class
            Public NotInheritable Class StatusInfo
                Public Property Hex As String
                Public Property GeneralError As Boolean
                Public Property InvalidCommand As Boolean
                Public Property SyntaxError As Boolean
                Public Property CommandNotAllowed As Boolean
                Public Property ClockNotSet As Boolean
                Public Property CoverOpen As Boolean
                Public Property PaperOut As Boolean
                Public Property PaperNearEnd As Boolean
                Public Property ReceiptOpen As Boolean
                Public Property VoidReceiptOpen As Boolean
                Public Property FiscalMemoryFull As Boolean
                Public Property FiscalMemoryLow As Boolean
                Public Property FiscalMemoryMissing As Boolean
                Public Property FiscalMemoryWriteError As Boolean
                Public Property Fiscalized As Boolean
                Public Property FiscalMemoryReadOnly As Boolean
            End Class
            ''' <summary>
            ''' Shared path for display, paper and drawer actions. Because this is Async, the SY250
            ''' rejection and a failed identity check arrive as a faulted task rather than a
            ''' synchronous throw.
            ''' </summary>
            Private Async Function PeripheralAsync(action As String, text As String, lines As Integer,
                                                   token As Threading.CancellationToken) As Task(Of PeripheralResult)
                If _deviceModel = "SY250" Then Throw New NotSupportedException(
                    "This peripheral operation is not supported by SY250.")
                Dim serial = _serial
                If String.IsNullOrWhiteSpace(serial) Then
                    Dim identity = Await ReadIdentityAsync(token).ConfigureAwait(False)
                    ' The fallback identity read must be fully successful, so any parse warning on
                    ' it, such as invalid CP1251 text, blocks the action.
                    If Not identity.Successful OrElse identity.IdentityData Is Nothing Then _
                        Throw New InvalidOperationException("PF550 identity could not be verified.")
                    serial = identity.IdentityData.SerialNumber
                End If
                Dim capture = Await _transport.PeripheralAsync(
                New Pf550PeripheralRequest With {
                    .Port = _port, .Baud = _baud, .Action = action,
                    .Text = text, .Lines = lines, .ExpectedSerial = serial}, token).
                ConfigureAwait(False)
                ' The capture is parsed so that status bits and warnings decide
                ' PeripheralResult.Successful.
                Parse(capture)
                Return New PeripheralResult With {.Operation = action, .Capture = capture}
            End Function

            Private Async Function ReceiptAsync(operationId As Guid, kind As String, operatorNumber As Integer,
                                                password As String, till As Integer,
                                                originalId As Guid?, originalNumber As Integer?,
                                                token As Threading.CancellationToken,
                                                Optional items As SaleLine() = Nothing,
                                                Optional paymentMethod As String = "cash") As Task(Of ReceiptResult)
                ' An empty GUID is refused before any identity read or device traffic, and the
                ' error surfaces through the returned task.
                If operationId = Guid.Empty Then Throw New ArgumentException("A durable operation ID is required.")
                Dim serial = _serial
                If String.IsNullOrWhiteSpace(serial) Then
                    Dim identity = Await ReadIdentityAsync(token).ConfigureAwait(False)
                    If Not identity.Successful OrElse identity.IdentityData Is Nothing Then Throw New InvalidOperationException("Fiscal identity is unavailable.")
                    serial = identity.IdentityData.SerialNumber
                End If
                Dim capture = Await _transport.ReceiptAsync(
                New Pf550ReceiptRequest With {
                    .Port = _port, .Baud = _baud, .OperationId = operationId, .Kind = kind,
                    .DeviceModel = _deviceModel, .OperatorNumber = operatorNumber,
                    .OperatorPassword = password, .TillNumber = till, .ExpectedSerial = serial,
                    .OriginalOperationId = originalId, .OriginalDocumentNumber = originalNumber,
                    .Items = items, .PaymentMethod = paymentMethod,
                    .ExpectedTaxNumber = ExpectedTaxNumber}, token).
                ConfigureAwait(False)
                ' This check runs before Parse, so a capture for a different or unknown operation
                ' is never parsed or returned.
                If capture.Fiscal Is Nothing OrElse capture.Fiscal.OperationId <> operationId Then
                    Throw New IO.InvalidDataException("Fiscal operation result mismatch.")
                End If
                ' Parse fills status and other derived data, but ReceiptResult.Successful does not
                ' look at the warnings it adds.
                Parse(capture)
                Return New ReceiptResult With {.Capture = capture}
            End Function

            ''' <summary>
            ''' Shared path for X, Z, diagnostic and cash movement reports. The amount is forwarded
            ''' as given and is 0 for reports that move no money.
            ''' </summary>
            Private Async Function PrintReportAsync(kind As String, token As Threading.CancellationToken,
                                                    Optional amount As Decimal = 0D) As Task(Of ReportResult)
                Dim serial = _serial
                If String.IsNullOrWhiteSpace(serial) Then
                    Dim identity = Await ReadIdentityAsync(token).ConfigureAwait(False)
                    If Not identity.Successful OrElse identity.IdentityData Is Nothing Then _
                        Throw New InvalidOperationException("PF550 identity is unavailable.")
                    serial = identity.IdentityData.SerialNumber
                End If
                Dim capture = Await _transport.ReportAsync(
                New Pf550ReportRequest With {
                    .Port = _port, .Baud = _baud, .Kind = kind, .DeviceModel = _deviceModel,
                    .ExpectedSerial = serial, .Amount = amount}, token).
                ConfigureAwait(False)
                ' Parse must run first. It clears ParseWarnings and loads DecimalConfiguration,
                ' and ParseReport needs both for its amounts and warnings.
                Parse(capture)
                Return ParseReport(kind, capture)
            End Function

            ''' <summary>
            ''' Entry point for every read. It validates the query, turns it into the transport's
            ''' string form, sends the request and parses the capture before returning it.
            ''' </summary>
            Public Async Function ReadAsync(query As ReadQuery, Optional number As Integer = 0,
                                   Optional endNumber As Integer = 0,
                                   Optional maxLines As Integer = 256,
                                   Optional cancellationToken As Threading.CancellationToken = Nothing,
                                   Optional fromDate As Date? = Nothing, Optional toDate As Date? = Nothing, Optional documentTypes As String = Nothing) As Task(Of ReadResult)
                ' Rejects casted integers outside the enum, for example CType(99, ReadQuery).
                If Not [Enum].IsDefined(query) Then Throw New ArgumentOutOfRangeException(NameOf(query))
                ' A period read needs both dates, from on or before to, and years in 2000–2099.
                ' For example, 31 Dec 2023 to 1 Jan 2024 passes, while swapping them throws.
                If query = ReadQuery.JournalPeriod AndAlso
               (Not fromDate.HasValue OrElse Not toDate.HasValue OrElse
                fromDate > toDate OrElse fromDate.Value.Year < 2000 OrElse
                fromDate.Value.Year > 2099 OrElse toDate.Value.Year < 2000 OrElse
                toDate.Value.Year > 2099) Then Throw New ArgumentException(
                    "Journal period must be ordered device-local dates in 2000..2099.")

                Dim operation = query.ToString()
                ' Lowercases only the first character, so JournalPeriod becomes "journalPeriod"
                ' and DateTime becomes "dateTime".
                operation = Char.ToLowerInvariant(operation(0)) & operation.Substring(1)
                ' Dates go out as ddMMyyHHmmss, so 5 March 2024 14:30:00 becomes "050324143000".
                ' Any query starting with "journal" sets MemoryOnly.
                Dim result = Await _transport.ReadAsync(
                New Pf550ReadRequest With {
                    .Port = _port, .Baud = _baud, .Query = operation,
                    .Number = number, .DeviceModel = _deviceModel,
                    .EndNumber = endNumber, .MaxLines = maxLines, .ExpectedSerial = _serial,
                    .FromDate = fromDate?.ToString("ddMMyyHHmmss", Globalization.CultureInfo.InvariantCulture),
                    .ToDate = toDate?.ToString("ddMMyyHHmmss", Globalization.CultureInfo.InvariantCulture),
                    .DocumentTypes = documentTypes,
                    .MemoryOnly = operation.StartsWith("journal", StringComparison.Ordinal)}, cancellationToken).
                ConfigureAwait(False)

                ' A journal query that comes back with a capture path throws before parsing, so no
                ' result is returned for it.
                If operation.StartsWith("journal", StringComparison.Ordinal) AndAlso Not String.IsNullOrEmpty(result.CapturePath) Then
                    Throw New IO.InvalidDataException(
                        "Memory-only journal requires the updated FiscalHost.")
                End If

                Parse(result)
                Return result
            End Function

        End Class
    End Class
End Class
