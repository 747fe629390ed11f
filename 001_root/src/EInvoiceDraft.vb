''' <summary>
''' Holds one e-invoice draft: its source record (table names and row uid), header data, header
''' totals and a list of lines. Validate checks the draft. Defaults give a new draft version 1, its
''' own queue id and creation time, MKD at rate 1, tax indicator DDV-18, payment P12 and status
''' "подготвена". Validate collects every problem as a Macedonian message instead of stopping at the
''' first one. It uses EInvoiceCatalog for the allowed codes and recomputes totals from the lines to
''' compare them with the header.
''' </summary>
Public Class EInvoiceDraft
    Public Property Version As Integer = 1
    ''' <summary>
    ''' Evaluated for each instance, so every new draft gets its own id. The "N" format gives 32 hex
    ''' digits with no hyphens.
    ''' </summary>
    Public Property QueueId As String = Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Local time taken when the draft object is constructed.
    ''' </summary>
    Public Property CreatedAt As Date = Date.Now

    Public Property CompanyKey As String
    Public Property SourceTable As String
    Public Property SourceItemsTable As String
    Public Property SourceUid As Integer?

    Public Property InvoiceNumber As String
    Public Property InvoiceType As InvoiceType = InvoiceType.Invoice
    Public Property IssueDate As Date?
    Public Property DeliveryDate As Date?
    Public Property TurnoverDate As Date?
    Public Property PeriodFrom As Date?
    Public Property PeriodTo As Date?
    Public Property DueDate As Date?

    Public Property SellerTaxNumber As String
    Public Property SellerName As String
    Public Property BuyerId As Integer?
    Public Property BuyerTaxNumber As String
    Public Property BuyerName As String

    Public Property CurrencyCode As String = "MKD"
    Public Property CurrencyRate As Decimal = 1D
    Public Property TaxIndicatorCode As String = "DDV-18"
    Public Property PaymentCode As String = "P12"
    Public Property ReferenceType As String
    Public Property ReferenceNumber As String
    Public Property ReferenceDate As Date?
    Public Property ReferenceEuid As String
    Public Property CorrectionReason As String

    Public Property AdvanceDate As Date?
    Public Property AdvanceAmount As Decimal?
    Public Property AdvanceDescription As String
    Public Property Note As String

    Public Property NetAmount As Decimal
    Public Property VatAmount As Decimal
    Public Property GrossAmount As Decimal
    ''' <summary>
    ''' Starts as an empty list, but the property is settable, so Validate also guards against
    ''' Nothing.
    ''' </summary>
    Public Property Lines As New List(Of EInvoiceDraftLine)

    Public Property Status As String = "подготвена"
    Public Property Euid As String
    Public Property QrLink As String

    Public Function Validate() As List(Of String)
        Dim errors As New List(Of String)

        If String.IsNullOrWhiteSpace(CompanyKey) Then errors.Add("Недостига идентификатор на фирмата.")
        If Not IssueDate.HasValue Then errors.Add("Недостига датум на издавање.")
        If String.IsNullOrWhiteSpace(InvoiceNumber) Then errors.Add("Недостига број на документ.")
        If String.IsNullOrWhiteSpace(SellerName) Then errors.Add("Недостига назив на издавачот.")
        If String.IsNullOrWhiteSpace(SellerTaxNumber) Then errors.Add("Недостига ЕДБ на издавачот.")
        ' Buyer name and tax number are required only when BuyerId is positive. A null or zero id
        ' skips both checks.
        If BuyerId.GetValueOrDefault() > 0 AndAlso String.IsNullOrWhiteSpace(BuyerName) Then errors.Add("Недостига назив на купувачот.")
        If BuyerId.GetValueOrDefault() > 0 AndAlso String.IsNullOrWhiteSpace(BuyerTaxNumber) Then errors.Add("Недостига ЕДБ/ДДВ број на купувачот.")
        ' Either a turnover date or a delivery date satisfies this check.
        If Not TurnoverDate.HasValue AndAlso Not DeliveryDate.HasValue Then errors.Add("Недостига датум на промет или испорака.")
        If Not DueDate.HasValue Then errors.Add("Недостига рок за плаќање.")
        ' The rate must be strictly positive. The default of 1 passes.
        If String.IsNullOrWhiteSpace(CurrencyCode) OrElse CurrencyRate <= 0 Then errors.Add("Валутата или курсот не се валидни.")
        If Lines Is Nothing OrElse Lines.Count = 0 Then errors.Add("Документот нема ставки.")

        ' The match ignores case, so "ddv-18" is accepted. A Nothing code matches no entry and is
        ' reported.
        If Not EInvoiceCatalog.TaxIndicators.Any(Function(x) x.Code.Equals(TaxIndicatorCode, StringComparison.OrdinalIgnoreCase)) Then
            errors.Add("Даночниот индикатор не е од шифрарникот на УЈП.")
        End If

        If Not EInvoiceCatalog.PaymentTypes.Any(Function(x) x.Code.Equals(PaymentCode, StringComparison.OrdinalIgnoreCase)) Then
            errors.Add("Начинот на плаќање не е од шифрарникот на УЈП.")
        End If

        ' For credit and debit notes, either a reference number or a reference EUID is enough. The
        ' reference date and the correction reason are required separately below.
        If (InvoiceType = InvoiceType.CreditNote OrElse InvoiceType = InvoiceType.DebitNote) AndAlso
           String.IsNullOrWhiteSpace(ReferenceNumber) AndAlso String.IsNullOrWhiteSpace(ReferenceEuid) Then
            errors.Add("Корективниот документ мора да има врска до изворната фактура.")
        End If

        If (InvoiceType = InvoiceType.CreditNote OrElse InvoiceType = InvoiceType.DebitNote) AndAlso Not ReferenceDate.HasValue Then
            errors.Add("Корективниот документ мора да има датум на изворната фактура.")
        End If

        If (InvoiceType = InvoiceType.CreditNote OrElse InvoiceType = InvoiceType.DebitNote) AndAlso String.IsNullOrWhiteSpace(CorrectionReason) Then
            errors.Add("Корективниот документ мора да има причина за корекција.")
        End If

        ' A null advance counts as 0 and passes. The allowed range is 0 to GrossAmount inclusive,
        ' using the header gross. Example: with gross 1180, an advance of 1180 passes and 1180.01
        ' fails.
        If AdvanceAmount.GetValueOrDefault() < 0 OrElse AdvanceAmount.GetValueOrDefault() > GrossAmount Then
            errors.Add("Искористениот аванс не е во дозволениот опсег.")
        End If

        ' Only calendar dates are compared, so a PeriodFrom later in the day than PeriodTo on the
        ' same date is allowed.
        If PeriodFrom.HasValue AndAlso PeriodTo.HasValue AndAlso PeriodFrom.Value.Date > PeriodTo.Value.Date Then
            errors.Add("Почетокот на периодот е по крајот.")
        End If

        ' If substitutes an empty list, so the loop runs zero times when Lines is Nothing. That
        ' case is already reported above.
        For Each line In If(Lines, New List(Of EInvoiceDraftLine)())
            If String.IsNullOrWhiteSpace(line.Description) Then errors.Add("Ставка " & line.LineNumber & ": недостига опис.")
            If line.Quantity <= 0 Then errors.Add("Ставка " & line.LineNumber & ": количината мора да е поголема од нула.")
            If line.OriginalUnitPrice < 0 OrElse line.NetUnitPrice < 0 OrElse line.DiscountAmount < 0 Then errors.Add("Ставка " & line.LineNumber & ": цената или попустот не се валидни.")
            ' The rate must equal one of the four values. Decimal equality ignores scale, so 18.00
            ' matches 18.
            If Not New Decimal() {0D, 5D, 10D, 18D}.Contains(line.VatRate) Then errors.Add("Ставка " & line.LineNumber & ": ДДВ стапката мора да биде 0%, 5%, 10% или 18%.")
            ' Each line's own indicator is checked against the catalog. It does not have to match
            ' the header's TaxIndicatorCode.
            If String.IsNullOrWhiteSpace(line.TaxIndicatorCode) OrElse Not EInvoiceCatalog.TaxIndicators.Any(Function(x) x.Code.Equals(line.TaxIndicatorCode, StringComparison.OrdinalIgnoreCase)) Then errors.Add("Ставка " & line.LineNumber & ": даночниот индикатор не е валиден.")
            ' Both sides are rounded to two decimals, away from zero, and may differ by up to
            ' 0.01. Example: net 100.004 plus VAT 18.001 is 118.005, which rounds to 118.01.
            ' Against a gross of 118 the difference is exactly 0.01, so the line passes.
            If Math.Abs(Decimal.Round(line.NetAmount + line.VatAmount, 2, MidpointRounding.AwayFromZero) - Decimal.Round(line.GrossAmount, 2, MidpointRounding.AwayFromZero)) > 0.01D Then errors.Add("Ставка " & line.LineNumber & ": износите не се усогласени.")
        Next

        ' The line sums are rounded the same way as the header values they are compared against
        ' below.
        Dim calculatedNet = Decimal.Round((If(Lines, New List(Of EInvoiceDraftLine)())).Sum(Function(x) x.NetAmount), 2, MidpointRounding.AwayFromZero)
        Dim calculatedVat = Decimal.Round((If(Lines, New List(Of EInvoiceDraftLine)())).Sum(Function(x) x.VatAmount), 2, MidpointRounding.AwayFromZero)
        Dim calculatedGross = Decimal.Round((If(Lines, New List(Of EInvoiceDraftLine)())).Sum(Function(x) x.GrossAmount), 2, MidpointRounding.AwayFromZero)

        ' Each of the three totals has a 0.01 tolerance. Any one mismatch, or several, produces a
        ' single message.
        If Math.Abs(calculatedNet - Decimal.Round(NetAmount, 2, MidpointRounding.AwayFromZero)) > 0.01D OrElse
           Math.Abs(calculatedVat - Decimal.Round(VatAmount, 2, MidpointRounding.AwayFromZero)) > 0.01D OrElse
           Math.Abs(calculatedGross - Decimal.Round(GrossAmount, 2, MidpointRounding.AwayFromZero)) > 0.01D Then
            errors.Add("Вкупните износи не се усогласени со ставките.")
        End If

        ' Messages come back in the order the checks ran. An empty list means the draft passed
        ' every check.
        Return errors
    End Function
End Class
