// Stand-in for FiscalHost: the fiscal printer it would drive, simulated. Counters, the day's totals
// per tax group, the electronic journal, the PLU table and the host's operation ledger live here
// and are worked out from the requests; every reply is computed from this state.
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;

namespace FiscalHost;

/// <summary>One request as the driver sends it: the members of Pf550Read/Receipt/Report/PeripheralRequest.</summary>
public sealed class HostRequest
{
    public string DeviceModel { get; set; }
    public string Port { get; set; }
    public int Baud { get; set; }
    public string ExpectedSerial { get; set; }
    // read
    public string Query { get; set; }
    public int Number { get; set; }
    public int EndNumber { get; set; }
    public int MaxLines { get; set; }
    public string FromDate { get; set; }
    public string ToDate { get; set; }
    public string DocumentTypes { get; set; }
    public bool MemoryOnly { get; set; }
    // peripheral
    public string Action { get; set; }
    public string Text { get; set; }
    public int Lines { get; set; }
    // report and receipt
    public string Kind { get; set; }
    public decimal Amount { get; set; }
    public Guid OperationId { get; set; }
    public int OperatorNumber { get; set; }
    public string OperatorPassword { get; set; }
    public int TillNumber { get; set; }
    public string Description { get; set; }
    public decimal UnitPrice { get; set; }
    public decimal Quantity { get; set; }
    public decimal ExpectedTaxRate { get; set; }
    public Guid? OriginalOperationId { get; set; }
    public int? OriginalDocumentNumber { get; set; }
    public SaleLine[] Items { get; set; }
    public string PaymentMethod { get; set; }
    public string ExpectedTaxNumber { get; set; }
}

public sealed class SaleLine
{
    public int ArticleId { get; set; }
    public string Description { get; set; }
    public decimal UnitPrice { get; set; }
    public decimal Quantity { get; set; }
    public decimal TaxRate { get; set; }
    public bool Domestic { get; set; }
}

public sealed class JournalDocument
{
    public int Number { get; set; }
    /// <summary>F fiscal receipt, S storno receipt, N non-fiscal (reports, cash, diagnostics).</summary>
    public string Type { get; set; }
    public int Closure { get; set; }
    public DateTime Printed { get; set; }
    public List<string> Lines { get; set; } = new();
}

public sealed class Closure
{
    public int Number { get; set; }
    public DateTime Date { get; set; }
    public decimal[] Groups { get; set; }
}

public sealed class Plu
{
    public int Number { get; set; }
    public int Group { get; set; }
    public DateTime ProgrammedAt { get; set; }
    public decimal Price { get; set; }
    public decimal Quantity { get; set; }
    public decimal Total { get; set; }
    public string Name { get; set; }
}

public sealed class OpenReceipt
{
    public Guid OperationId { get; set; }
    public bool Storno { get; set; }
    public List<SaleLine> Lines { get; set; } = new();
    public decimal[] Groups { get; set; } = new decimal[4];
}

public sealed class LedgerEntry
{
    public FiscalReceipt Receipt { get; set; }
    public List<SaleLine> Lines { get; set; } = new();
    public string PaymentMethod { get; set; }
    public Guid? VoidedBy { get; set; }
}

/// <summary>Everything the device and the host remember; saved after every request.</summary>
public sealed class DeviceState
{
    public int LastDocument { get; set; }
    public int FiscalReceipts { get; set; }
    public int StornoReceipts { get; set; }
    public int Closures { get; set; }
    public DateTime? DayOpened { get; set; }
    public decimal[] DayGroups { get; set; } = new decimal[4];
    public int DayReceipts { get; set; }
    public int DayStorno { get; set; }
    public Dictionary<string, decimal> DayPayments { get; set; } = new();
    public decimal Drawer { get; set; }
    public decimal DayCashIn { get; set; }
    public decimal DayCashOut { get; set; }
    public List<Closure> ClosureList { get; set; } = new();
    public List<JournalDocument> Journal { get; set; } = new();
    public Dictionary<int, Plu> Plus { get; set; } = new();
    public OpenReceipt Open { get; set; }
    public string UpperLine { get; set; } = "";
    public string LowerLine { get; set; } = "";
    public Dictionary<Guid, LedgerEntry> Ledger { get; set; } = new();
}

public sealed class HostFailure(string message) : Exception(message);

public sealed class Device
{
    const string Model = "PF550";
    const int LineWidth = 32;
    const int DisplayWidth = 20;
    const long JournalBytes = 8_000_000;
    const int FiscalMemoryEntries = 1830;
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly string[] GroupLetters = { "А", "Б", "В", "Г" };
    static readonly decimal[] Rates = { 18m, 5m, 0m, 10m };
    /// <summary>Payment codes of the device's total command, by the driver's payment method names.</summary>
    static readonly Dictionary<string, string> PaymentCodes = new(StringComparer.OrdinalIgnoreCase)
    { ["cash"] = "P", ["credit"] = "N", ["card"] = "D", ["debit"] = "D", ["cheque"] = "C", ["check"] = "C" };
    static readonly Dictionary<string, string> PaymentNames = new() { ["P"] = "ГОТОВИНА", ["N"] = "КРЕДИТ", ["D"] = "КАРТИЧКА", ["C"] = "ЧЕК" };
    static readonly JsonSerializerOptions Json = new() { WriteIndented = false };

    readonly string _stateFolder;
    readonly DeviceState _state;

    public string Serial { get; }
    public string TaxNumber { get; }
    public string[] Header { get; }
    public string LedgerPath => Path.Combine(_stateFolder, "ledger.jsonl");
    string StatePath => Path.Combine(_stateFolder, "device.json");

    public Device(string stateFolder, string serial, string taxNumber, string[] header)
    {
        _stateFolder = stateFolder;
        Serial = serial;
        TaxNumber = taxNumber;
        Header = header;
        Directory.CreateDirectory(Path.Combine(stateFolder, "captures"));
        _state = File.Exists(StatePath) ? JsonSerializer.Deserialize<DeviceState>(File.ReadAllText(StatePath), Json) : new DeviceState();
    }

    string IdentityText => $"FP-550,1.02MK,5A3C,00110000,MK,{Serial}";
    static string DecimalsText => "0,2,MKD,1111," + string.Join(",", Rates.Select(r => r.ToString("0.00", Inv)));

    // ---- the three parts every reply shares -------------------------------------------------

    /// <summary>
    /// Six status bytes (bit 7 always set): the refusal bits of the command just answered, the
    /// open-receipt bits, and "fiscalized".
    /// </summary>
    byte[] Status(bool refused = false, bool notAllowed = false, bool invalid = false, bool syntax = false)
    {
        var b = Enumerable.Repeat((byte)0x80, 6).ToArray();
        if (refused) b[0] |= 1 << 5;
        if (invalid) b[0] |= 1 << 1;
        if (syntax) b[0] |= 1;
        if (notAllowed) b[1] |= 1 << 1;
        if (_state.Open is { Storno: true }) b[1] |= 1 << 3;
        if (_state.Open is { Storno: false }) b[2] |= 1 << 3;
        b[5] |= 1 << 3;
        return b;
    }

    byte[] Refused(bool notAllowed = false, bool invalid = false, bool syntax = false) => Status(true, notAllowed, invalid, syntax);

    /// <summary>Reads the identity first, as the host does before any work, and checks the serial the caller expects.</summary>
    bool IdentityGuard(Capture c, HostRequest r, string purpose = "identity_guard")
    {
        c.Port = r.Port;
        c.Identity = IdentityText;
        c.Add(purpose, 90, "", IdentityText, Status(), true);
        if (!string.IsNullOrWhiteSpace(r.DeviceModel) && r.DeviceModel != Model) { c.Outcome = "model_mismatch"; return false; }
        if (!string.IsNullOrWhiteSpace(r.ExpectedSerial) && r.ExpectedSerial.Trim() != Serial) { c.Outcome = "serial_mismatch"; return false; }
        return true;
    }

    void PrecisionGuard(Capture c) => c.Add("precision_guard", 83, "", DecimalsText, Status(), true);

    static string Money(decimal value) => ((long)decimal.Round(value * 100m, MidpointRounding.AwayFromZero)).ToString(Inv);
    static string Amount(decimal value) => value.ToString("0.00", Inv);
    static int GroupOf(decimal rate) => Array.IndexOf(Rates, rate);

    void Save(Capture c, bool keepCapture)
    {
        File.WriteAllText(StatePath, JsonSerializer.Serialize(_state, Json));
        if (!keepCapture) return;
        var path = Path.Combine(_stateFolder, "captures", $"{DateTime.UtcNow:yyyyMMddHHmmssfff}-{Guid.NewGuid():N}.json");
        c.CapturePath = path;
        File.WriteAllText(path, JsonSerializer.Serialize(c, Json));
    }

    JournalDocument Print(string type, IEnumerable<string> lines)
    {
        _state.LastDocument++;
        _state.DayOpened ??= DateTime.Now;
        var doc = new JournalDocument { Number = _state.LastDocument, Type = type, Closure = _state.Closures + 1, Printed = DateTime.Now };
        doc.Lines.AddRange(Header);
        doc.Lines.AddRange(lines);
        doc.Lines.Add($"{doc.Printed:dd-MM-yyyy HH:mm:ss}  БР.{doc.Number:D6}");
        _state.Journal.Add(doc);
        return doc;
    }

    // ---- reads ------------------------------------------------------------------------------

    public Capture Read(HostRequest r)
    {
        var c = new Capture { Query = r.Query };
        if (r.Query == "identity")
        {
            c.Port = r.Port;
            c.Identity = IdentityText;
            c.Add("identity", 90, "", IdentityText, Status(), true);
            Save(c, !r.MemoryOnly);
            return c;
        }
        if (!IdentityGuard(c, r)) return c;
        var open = _state.Open;
        var day = _state.DayGroups;
        switch (r.Query)
        {
            case "firmware": c.Add("firmware", 90, "1", IdentityText, Status(), true); break;
            case "status": c.Add("status", 74, "", "", Status(), true); break;
            case "extendedStatus":
                var zDue = _state.DayOpened is { } opened && DateTime.Now - opened > TimeSpan.FromHours(24);
                c.Add("extended_status", 32, "", "0100000100" + (zDue ? "0" : "1"), Status(), true);
                break;
            case "dateTime": c.Add("date_time", 62, "", DateTime.Now.ToString("dd-MM-yy HH:mm:ss", Inv), Status(), true); break;
            case "taxRates": c.Add("tax_rates", 97, "", string.Join(",", Rates.Select(x => x.ToString("0.00", Inv))), Status(), true); break;
            case "taxIdentity": c.Add("tax_identity", 99, "", $"{TaxNumber},MK{TaxNumber}", Status(), true); break;
            case "lastFiscalEntry":
                PrecisionGuard(c);
                var last = _state.ClosureList.LastOrDefault() ?? new Closure { Number = 0, Date = DateTime.Today, Groups = new decimal[4] };
                c.Add("last_fiscal_entry", 64, "", $"P{last.Number}," + string.Join(",", last.Groups.Select(Money)) + "," + last.Date.ToString("ddMMyy", Inv), Status(), true);
                break;
            case "dailyNetTotals":
                PrecisionGuard(c);
                var net = day.Select((g, i) => decimal.Round(g / (1 + Rates[i] / 100m), 2)).ToArray();
                c.Add("daily_net_totals", 65, "", Money(net.Sum()) + "," + string.Join(",", net.Select(Money)), Status(), true);
                break;
            case "dailyTotals":
                PrecisionGuard(c);
                c.Add("daily_totals", 67, "", $"{Money(day.Sum())},0,{_state.DayReceipts},{_state.DayStorno}", Status(), true);
                break;
            case "freeFiscalEntries": c.Add("free_fiscal_entries", 68, "", $"{FiscalMemoryEntries - _state.Closures},{FiscalMemoryEntries}", Status(), true); break;
            case "transactionState":
                PrecisionGuard(c);
                c.Add("transaction_state", 76, "", open == null ? "0,0,0" : $"1,{open.Lines.Count},{Money(open.Groups.Sum())}", Status(), true);
                break;
            case "currentReceipt":
                PrecisionGuard(c);
                var groups = open?.Groups ?? new decimal[4];
                c.Add("current_receipt", 103, "", (open is { Storno: false } ? "1," : "0,") + string.Join(",", groups.Select(Money)), Status(), true);
                break;
            case "additionalDailyInfo":
                PrecisionGuard(c);
                decimal Paid(string code) => _state.DayPayments.GetValueOrDefault(code);
                c.Add("additional_daily_info", 110, "", $"{Money(Paid("P"))},{Money(Paid("N"))},{Money(Paid("D"))},{Money(Paid("C"))},{_state.Closures},{_state.FiscalReceipts + 1}", Status(), true);
                break;
            case "lastDocumentNumber": c.Add("last_document_number", 113, "", _state.LastDocument.ToString(Inv), Status(), true); break;
            case "journalInfo":
            case "journalExtendedInfo":
                var numberBase = r.Query == "journalExtendedInfo" ? "X" : "D";
                var used = _state.Journal.Sum(d => d.Lines.Sum(l => (long)l.Length + 2));
                string N(long v) => numberBase == "X" ? v.ToString("X", Inv) : v.ToString(Inv);
                var firstDoc = _state.Journal.FirstOrDefault();
                c.Add("journal_info", 125, "I", $"P,{N(JournalBytes)},{N(used)},{firstDoc?.Closure ?? _state.Closures + 1},{_state.Closures + 1},{firstDoc?.Number ?? 0},{_state.LastDocument}", Status(), true);
                break;
            case "header":
                if (r.Number >= 1 && r.Number <= Header.Length) c.Add("header", 43, "I" + r.Number, Header[r.Number - 1], Status(), true);
                else c.Add("header", 43, "I" + r.Number, "", Refused(syntax: true), false);
                break;
            case "decimalsAndVats": c.Add("decimals_and_vats", 83, "", DecimalsText, Status(), true); break;
            case "printerSerialSettings": c.Add("serial_settings", 102, "", $"{r.Port},{r.Baud}", Status(), true); break;
            case "serviceContract": c.Add("service_contract", 119, "", "01-01-2026 00:00:00,31-12-2027 23:59:59,SRV-" + Serial[^4..], Status(), true); break;
            case "plu":
            case "pluFirst":
                var plu = r.Query == "plu" ? _state.Plus.GetValueOrDefault(r.Number) : _state.Plus.Values.Where(p => p.Number >= r.Number).MinBy(p => p.Number);
                c.Add("plu", 107, (r.Query == "plu" ? "R" : "F") + r.Number, plu == null ? "F" :
                    $"P{plu.Number},{GroupLetters[plu.Group]},{plu.ProgrammedAt.ToString("dd-MM-yyyy HH:mm:ss", Inv)},{Amount(plu.Price)},{plu.Quantity.ToString("0.000", Inv)},{Amount(plu.Total)},{plu.Name}", Status(), true);
                break;
            case "journalDocument": Journal(c, r, _state.Journal.Where(d => d.Number == r.Number)); break;
            case "journalRange": Journal(c, r, _state.Journal.Where(d => d.Number >= r.Number && d.Number <= r.EndNumber)); break;
            case "journalClosure": Journal(c, r, _state.Journal.Where(d => d.Closure == r.Number)); break;
            case "journalPeriod":
                var from = DateTime.ParseExact(r.FromDate ?? "", "ddMMyyHHmmss", Inv);
                var to = DateTime.ParseExact(r.ToDate ?? "", "ddMMyyHHmmss", Inv);
                var types = string.IsNullOrWhiteSpace(r.DocumentTypes) || r.DocumentTypes.Contains('A') ? "FSN" : r.DocumentTypes;
                Journal(c, r, _state.Journal.Where(d => d.Printed >= from && d.Printed <= to && types.Contains(d.Type)));
                break;
            case "printerMainSettings":
            case "serverParameters":
                // This device model has no such command: the device refuses it.
                c.Add(r.Query, 0, "", "", Refused(invalid: true), false);
                break;
            default:
                throw new HostFailure($"Unknown query '{r.Query}'.");
        }
        if (c.Outcome == "ok" && !c.Exchanges[^1].CommandAccepted) c.Outcome = "rejected";
        Save(c, !r.MemoryOnly);
        return c;
    }

    /// <summary>The journal lines of the documents, one exchange a line (P,text or *, for an empty line), then F.</summary>
    void Journal(Capture c, HostRequest r, IEnumerable<JournalDocument> documents)
    {
        var max = r.MaxLines > 0 ? r.MaxLines : 256;
        var sent = 0;
        foreach (var line in documents.SelectMany(d => d.Lines))
        {
            if (sent++ >= max) break;
            c.Add("journal_line", 125, "R", line.Length == 0 ? "*," : "P," + line, Status(), true);
        }
        c.Add("journal_end", 125, "R", "F", Status(), true);
    }

    // ---- receipts ---------------------------------------------------------------------------

    public Capture Receipt(HostRequest r)
    {
        if (r.OperationId == Guid.Empty) throw new HostFailure("OperationId is required.");
        var c = new Capture { Query = "receipt:" + r.Kind };
        var id = r.OperationId;
        var known = _state.Ledger.GetValueOrDefault(id);
        FiscalReceipt Answer(string state, string kind = null) =>
            c.Fiscal = new FiscalReceipt { DeviceModel = Model, OperationId = id, Kind = kind ?? r.Kind, State = state, LedgerPath = LedgerPath };

        if (!IdentityGuard(c, r)) { Answer("NOT_ISSUED"); return c; }
        var returning = r.Kind is "return" or "recover_return" or "abandon_return";
        var lines = r.Items?.ToList() ?? new List<SaleLine>
        { new() { Description = r.Description, UnitPrice = r.UnitPrice, Quantity = r.Quantity, TaxRate = r.ExpectedTaxRate } };

        switch (r.Kind)
        {
            case "sale":
            case "return":
            case "retry":
                if (known?.Receipt.State == "ISSUED") return Replay(c, known, lines);
                if (known?.Receipt.State == "OPEN") { c.Outcome = "receipt_open"; c.Fiscal = Copy(known.Receipt); return c; }
                Issue(c, r, returning ? "return" : "sale", lines, r.PaymentMethod);
                break;
            case "recover":
            case "recover_return":
                if (known?.Receipt.State == "ISSUED") return Replay(c, known, lines);
                if (known?.Receipt.State == "OPEN") Cancel(c, known);
                Issue(c, r, returning ? "return" : "sale", lines, r.PaymentMethod);
                break;
            case "abandon":
            case "abandon_return":
                if (known?.Receipt.State == "ISSUED") { c.Outcome = "already_issued"; c.Fiscal = Copy(known.Receipt); c.Fiscal.Replayed = true; break; }
                if (known?.Receipt.State == "OPEN") Cancel(c, known);
                else Record(Answer("CANCELLED", returning ? "return" : "sale"), lines, r.PaymentMethod);
                c.Fiscal = Copy(_state.Ledger[id].Receipt);
                break;
            case "void":
                if (known?.Receipt.State == "ISSUED") return Replay(c, known, null);
                var original = r.OriginalOperationId is { } o ? _state.Ledger.GetValueOrDefault(o) : null;
                var refusal = original == null || original.Receipt.State != "ISSUED" ? "original_not_found"
                    : original.Receipt.Kind != "sale" ? "original_not_a_sale"
                    : original.Receipt.DocumentNumber != r.OriginalDocumentNumber ? "original_number_mismatch"
                    : original.VoidedBy != null ? "original_already_voided" : null;
                if (refusal != null)
                {
                    c.Outcome = refusal;
                    Answer("REJECTED").OriginalOperationId = r.OriginalOperationId;
                    c.Fiscal.OriginalDocumentNumber = r.OriginalDocumentNumber;
                    break;
                }
                Issue(c, r, "void", original.Lines, original.PaymentMethod, original);
                break;
            case "status":
                c.Fiscal = known == null ? Answer("UNKNOWN") : Copy(known.Receipt);
                break;
            case "reconcile":
                Reconcile(c, known, Answer);
                break;
            default:
                throw new HostFailure($"Unknown receipt kind '{r.Kind}'.");
        }
        Save(c, true);
        return c;
    }

    static FiscalReceipt Copy(FiscalReceipt receipt) => JsonSerializer.Deserialize<FiscalReceipt>(JsonSerializer.Serialize(receipt));

    static string ItemsHash(IEnumerable<SaleLine> lines)
    {
        var text = string.Join("\n", lines.Select(l => string.Join("|", l.ArticleId, l.Description, l.UnitPrice.ToString("0.00##", Inv),
            l.Quantity.ToString("0.000", Inv), l.TaxRate.ToString("0.00", Inv), l.Domestic ? 1 : 0)));
        return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(text))).ToLowerInvariant();
    }

    static string Printed(SaleLine line) => (line.Description ?? "").Trim() is var text && text.Length > LineWidth ? text[..LineWidth] : text;

    /// <summary>The same operation sent again: nothing is printed; the stored record comes back, unless the items differ.</summary>
    Capture Replay(Capture c, LedgerEntry known, List<SaleLine> lines)
    {
        c.Fiscal = Copy(known.Receipt);
        c.Fiscal.Replayed = true;
        if (lines != null && known.Receipt.Kind != "void" && ItemsHash(lines) != known.Receipt.ItemsHash)
        {
            c.Outcome = "operation_items_mismatch";
            c.Complete = false;
        }
        Save(c, true);
        return c;
    }

    void Record(FiscalReceipt receipt, List<SaleLine> lines, string payment)
    {
        receipt.LedgerPath = LedgerPath;
        _state.Ledger[receipt.OperationId] = new LedgerEntry { Receipt = receipt, Lines = lines, PaymentMethod = payment };
        File.AppendAllText(LedgerPath, JsonSerializer.Serialize(receipt, Json) + "\n");
    }

    /// <summary>The receipt left open on the device is cancelled (nothing of it counts).</summary>
    void Cancel(Capture c, LedgerEntry known)
    {
        c.Add("cancel_receipt", 60, "", $"{_state.FiscalReceipts},{_state.LastDocument}", Status(), true);
        _state.Open = null;
        known.Receipt.State = "CANCELLED";
        File.AppendAllText(LedgerPath, JsonSerializer.Serialize(known.Receipt, Json) + "\n");
    }

    /// <summary>
    /// Prints one receipt: open (sale or storno), one command a line, total with the payment, close.
    /// A line or payment the device refuses leaves the receipt open, as on the device; the ledger
    /// then says OPEN, to be recovered or abandoned.
    /// </summary>
    void Issue(Capture c, HostRequest r, string kind, List<SaleLine> lines, string payment, LedgerEntry original = null)
    {
        var storno = kind != "sale";
        var receipt = new FiscalReceipt
        {
            DeviceModel = Model, OperationId = r.OperationId, Kind = kind, State = "NOT_ISSUED",
            DocumentScope = storno ? "storno" : "fiscal", ItemsHash = ItemsHash(lines), LedgerPath = LedgerPath,
            OriginalOperationId = original?.Receipt.OperationId, OriginalDocumentNumber = original?.Receipt.DocumentNumber,
            PrintedDescription = string.Join("; ", lines.Select(Printed)),
        };
        c.Fiscal = receipt;
        if (!string.IsNullOrWhiteSpace(r.ExpectedTaxNumber))
        {
            c.Add("tax_identity_guard", 99, "", $"{TaxNumber},MK{TaxNumber}", Status(), true);
            if (r.ExpectedTaxNumber.Trim() != TaxNumber) { c.Outcome = "tax_number_mismatch"; return; }
        }
        PrecisionGuard(c);
        var opening = $"{r.OperatorNumber},{r.TillNumber}";
        if (_state.Open != null)
        {
            c.Add(storno ? "open_storno" : "open_receipt", storno ? 85 : 48, opening, "", Refused(notAllowed: true), false, redact: true);
            c.Outcome = "device_receipt_open";
            return;
        }
        if (r.OperatorNumber <= 0 || string.IsNullOrEmpty(r.OperatorPassword))
        {
            c.Add(storno ? "open_storno" : "open_receipt", storno ? 85 : 48, opening, "", Refused(syntax: true), false, redact: true);
            c.Outcome = "operator_refused";
            return;
        }
        _state.Open = new OpenReceipt { OperationId = r.OperationId, Storno = storno };
        c.Add(storno ? "open_storno" : "open_receipt", storno ? 85 : 48, opening, $"{_state.FiscalReceipts},{_state.LastDocument}", Status(), true, redact: true);
        receipt.State = "OPEN";
        Record(receipt, lines, payment);

        foreach (var line in lines)
        {
            var group = GroupOf(line.TaxRate);
            var gross = decimal.Round(line.UnitPrice * line.Quantity, 2, MidpointRounding.AwayFromZero);
            var payload = $"{Printed(line)}\t{(group < 0 ? "?" : GroupLetters[group])}{Amount(line.UnitPrice)}*{line.Quantity.ToString("0.000", Inv)}";
            if (group < 0 || Printed(line).Length == 0 || line.UnitPrice <= 0 || line.Quantity <= 0)
            {
                c.Add("sale_item", 49, payload, "", Refused(syntax: true), false);
                c.Outcome = "item_refused";
                return;
            }
            _state.Open.Lines.Add(line);
            _state.Open.Groups[group] += gross;
            c.Add("sale_item", 49, payload, "P", Status(), true);
        }
        var total = _state.Open.Groups.Sum();
        if (payment == null || !PaymentCodes.TryGetValue(payment, out var code))
        {
            c.Add("payment", 53, "\t?" + Amount(total), "F", Refused(syntax: true), false);
            c.Outcome = "payment_refused";
            return;
        }
        c.Add("payment", 53, $"\t{code}{Amount(total)}", "R0", Status(), true);

        var sign = storno ? -1 : 1;
        for (var g = 0; g < 4; g++) _state.DayGroups[g] += sign * _state.Open.Groups[g];
        _state.DayPayments[code] = _state.DayPayments.GetValueOrDefault(code) + sign * total;
        if (code == "P") _state.Drawer += sign * total;
        if (storno) { _state.StornoReceipts++; _state.DayStorno++; } else { _state.FiscalReceipts++; _state.DayReceipts++; }
        foreach (var line in lines.Where(l => l.ArticleId > 0))
        {
            var plu = _state.Plus.GetValueOrDefault(line.ArticleId) ?? (_state.Plus[line.ArticleId] = new Plu { Number = line.ArticleId, ProgrammedAt = DateTime.Now });
            plu.Name = Printed(line); plu.Group = GroupOf(line.TaxRate); plu.Price = line.UnitPrice;
            plu.Quantity += sign * line.Quantity;
            plu.Total += sign * decimal.Round(line.UnitPrice * line.Quantity, 2, MidpointRounding.AwayFromZero);
        }
        var printed = new List<string> { $"ДДВ БР. MK{TaxNumber}", storno ? "СТОРНО СМЕТКА" : "ФИСКАЛНА СМЕТКА" };
        if (original != null) printed.Add($"ПО СМЕТКА БР.{original.Receipt.DocumentNumber:D6}");
        foreach (var line in lines)
        {
            printed.Add(Printed(line) + (line.Domestic ? " МП" : ""));
            printed.Add($"  {line.Quantity.ToString("0.###", Inv)} x {Amount(line.UnitPrice)} = {Amount(decimal.Round(line.UnitPrice * line.Quantity, 2, MidpointRounding.AwayFromZero))} {GroupLetters[GroupOf(line.TaxRate)]}");
        }
        for (var g = 0; g < 4; g++)
            if (_state.Open.Groups[g] != 0) printed.Add($"ДДВ {GroupLetters[g]} {Rates[g].ToString("0.00", Inv)}% {Amount(_state.Open.Groups[g] - _state.Open.Groups[g] / (1 + Rates[g] / 100m))}");
        printed.Add($"ВКУПНО {Amount(total)}");
        printed.Add($"{PaymentNames[code]} {Amount(total)}");
        printed.Add($"ОП {r.OperationId:N}");
        printed.Add("");
        var doc = Print(storno ? "S" : "F", printed);
        c.Add("close_receipt", 56, "", $"{_state.FiscalReceipts + _state.StornoReceipts},{(storno ? _state.StornoReceipts : _state.FiscalReceipts)}", Status(), true);

        receipt.State = "ISSUED";
        receipt.DocumentNumber = doc.Number;
        receipt.Gross = total;
        receipt.TaxRate = lines.GroupBy(l => l.TaxRate).MaxBy(g => g.Sum(l => l.UnitPrice * l.Quantity)).Key;
        if (original != null) original.VoidedBy = r.OperationId;
        _state.Open = null;
        File.AppendAllText(LedgerPath, JsonSerializer.Serialize(receipt, Json) + "\n");
        c.Fiscal = Copy(receipt);
    }

    /// <summary>
    /// Checks the ledger's record of the operation against the device: an issued receipt must be in
    /// the journal under its number with its operation line and total; an open one must still be
    /// open on the device (else it was cancelled there).
    /// </summary>
    void Reconcile(Capture c, LedgerEntry known, Func<string, string, FiscalReceipt> answer)
    {
        if (known == null) { answer("UNKNOWN", null); return; }
        PrecisionGuard(c);
        var open = _state.Open;
        c.Add("transaction_state", 76, "", open == null ? "0,0,0" : $"1,{open.Lines.Count},{Money(open.Groups.Sum())}", Status(), true);
        var receipt = known.Receipt;
        if (receipt.State == "OPEN" && open?.OperationId != receipt.OperationId)
        {
            receipt.State = "CANCELLED";
            File.AppendAllText(LedgerPath, JsonSerializer.Serialize(receipt, Json) + "\n");
        }
        if (receipt.State == "ISSUED")
        {
            var doc = _state.Journal.FirstOrDefault(d => d.Number == receipt.DocumentNumber);
            foreach (var line in doc?.Lines ?? new List<string>())
                c.Add("journal_line", 125, "R", line.Length == 0 ? "*," : "P," + line, Status(), true);
            c.Add("journal_end", 125, "R", "F", Status(), true);
            var matches = doc != null && doc.Lines.Contains($"ОП {receipt.OperationId:N}") && doc.Lines.Contains($"ВКУПНО {Amount(receipt.Gross)}");
            if (!matches) { c.Outcome = "journal_mismatch"; answer("MISMATCH", receipt.Kind); return; }
        }
        c.Fiscal = Copy(receipt);
    }

    // ---- reports ----------------------------------------------------------------------------

    public Capture Report(HostRequest r)
    {
        var c = new Capture { Query = "report:" + r.Kind };
        if (!IdentityGuard(c, r)) return c;
        PrecisionGuard(c);
        var day = _state.DayGroups;
        var totals = $"{_state.Closures + 1},{Money(day.Sum())}," + string.Join(",", day.Select(Money));
        var blocked = _state.Open != null;
        switch (r.Kind)
        {
            case "x":
            case "z":
                if (blocked) { c.Add("print_" + r.Kind, 69, r.Kind == "x" ? "2" : "0", "", Refused(notAllowed: true), false); break; }
                var lines = new List<string> { r.Kind == "x" ? "X ИЗВЕШТАЈ" : "Z ИЗВЕШТАЈ", $"БР. {_state.Closures + 1}" };
                for (var g = 0; g < 4; g++) lines.Add($"{GroupLetters[g]} {Rates[g].ToString("0.00", Inv)}% {Amount(day[g])}");
                lines.Add($"ВКУПНО {Amount(day.Sum())}");
                lines.Add($"СМЕТКИ {_state.DayReceipts} СТОРНО {_state.DayStorno}");
                lines.Add($"ГОТОВИНА {Amount(_state.Drawer)}");
                Print("N", lines);
                c.Add("print_" + r.Kind, 69, r.Kind == "x" ? "2" : "0", totals, Status(), true);
                if (r.Kind == "z")
                {
                    _state.Closures++;
                    _state.ClosureList.Add(new Closure { Number = _state.Closures, Date = DateTime.Today, Groups = day.ToArray() });
                    _state.DayGroups = new decimal[4];
                    _state.DayReceipts = _state.DayStorno = 0;
                    _state.DayPayments.Clear();
                    _state.DayCashIn = _state.DayCashOut = 0;
                    _state.DayOpened = null;
                }
                break;
            case "diagnostic":
                Print("N", new[] { "ДИЈАГНОСТИКА", IdentityText, $"СЛОБОДНИ ЗАПИСИ {FiscalMemoryEntries - _state.Closures}" });
                c.Add("print_diagnostic", 71, "", "", Status(), true);
                break;
            case "cashIn":
            case "cashOut":
                var signed = r.Kind == "cashIn" ? r.Amount : -r.Amount;
                var payload = (signed >= 0 ? "+" : "") + Amount(signed);
                if (r.Amount <= 0 || blocked || _state.Drawer + signed < 0)
                {
                    c.Add("print_" + r.Kind, 70, payload, "F", Refused(notAllowed: true), false);
                    break;
                }
                _state.Drawer += signed;
                if (signed > 0) _state.DayCashIn += signed; else _state.DayCashOut -= signed;
                Print("N", new[] { signed > 0 ? "СЛУЖБЕНО ВНЕСЕНИ" : "СЛУЖБЕНО ИЗНЕСЕНИ", Amount(r.Amount), $"ГОТОВИНА {Amount(_state.Drawer)}" });
                c.Add("print_" + r.Kind, 70, payload, $"P,{Money(_state.Drawer)},{Money(_state.DayCashIn)},{Money(_state.DayCashOut)}", Status(), true);
                break;
            default:
                throw new HostFailure($"Unknown report kind '{r.Kind}'.");
        }
        if (!c.Exchanges[^1].CommandAccepted) c.Outcome = blocked ? "receipt_open" : "rejected";
        Save(c, true);
        return c;
    }

    // ---- display, paper, drawer -------------------------------------------------------------

    public Capture Peripheral(HostRequest r)
    {
        var c = new Capture { Query = "peripheral:" + r.Action };
        if (!IdentityGuard(c, r)) return c;
        static string Fit(string text) => (text ?? "").Length > DisplayWidth ? text[..DisplayWidth] : text ?? "";
        switch (r.Action)
        {
            case "clearDisplay": _state.UpperLine = _state.LowerLine = ""; c.Add("clear_display", 33, "", "", Status(), true); break;
            case "showUpperLine": _state.UpperLine = Fit(r.Text); c.Add("show_upper_line", 47, _state.UpperLine, "", Status(), true); break;
            case "showLowerLine": _state.LowerLine = Fit(r.Text); c.Add("show_lower_line", 35, _state.LowerLine, "", Status(), true); break;
            case "showDisplayText":
                var text = r.Text ?? "";
                _state.UpperLine = Fit(text);
                _state.LowerLine = Fit(text.Length > DisplayWidth ? text[DisplayWidth..] : "");
                c.Add("show_display_text", 100, text, "", Status(), true);
                break;
            case "showDateTime": _state.LowerLine = DateTime.Now.ToString("dd-MM-yy HH:mm", Inv); c.Add("show_date_time", 63, "", "", Status(), true); break;
            case "feedPaper": c.Add("feed_paper", 44, r.Lines.ToString(Inv), "", Status(), true); break;
            case "cutPaper":
                c.Add("feed_paper", 44, r.Lines.ToString(Inv), "", Status(), true);
                c.Add("cut_paper", 45, "", "", Status(), true);
                break;
            case "openDrawer": c.Add("open_drawer", 106, "", "", Status(), true); break;
            default: throw new HostFailure($"Unknown peripheral action '{r.Action}'.");
        }
        Save(c, true);
        return c;
    }
}
