// Stand-in for FiscalHost: one command/reply pair with the device, recorded the way the real host
// reports it to the PF550 driver (Fiscals.Accent.PF550.Exchange), framed as the device's serial
// protocol frames them.
using System.Text;

namespace FiscalHost;

public sealed class Exchange
{
    public int Index { get; set; }
    public string Purpose { get; set; }
    public int Command { get; set; }
    public string PayloadHex { get; set; }
    public DateTimeOffset StartedUtc { get; set; }
    public DateTimeOffset FinishedUtc { get; set; }
    public string SdkResult { get; set; }
    public int[] Response { get; set; }
    public string DataHex { get; set; }
    public string StatusHex { get; set; }
    public string Text { get; set; }
    public bool FrameValid { get; set; }
    public bool CommandAccepted { get; set; }
    public string Error { get; set; }
    public bool PayloadRedacted { get; set; }
}

/// <summary>The receipt record of one operation id, as the driver reads it (FiscalReceiptInfo).</summary>
public sealed class FiscalReceipt
{
    public string DeviceModel { get; set; }
    public string DocumentScope { get; set; }
    public Guid OperationId { get; set; }
    public string Kind { get; set; }
    public string State { get; set; }
    public int? DocumentNumber { get; set; }
    public Guid? OriginalOperationId { get; set; }
    public int? OriginalDocumentNumber { get; set; }
    public string PrintedDescription { get; set; }
    public decimal Gross { get; set; }
    public decimal TaxRate { get; set; }
    public string LedgerPath { get; set; }
    public bool Replayed { get; set; }
    public string ItemsHash { get; set; }
}

/// <summary>The reply to one request (the driver's ReadResult, without its parsed members).</summary>
public sealed class Capture
{
    public string Query { get; set; }
    public string Port { get; set; }
    public string Identity { get; set; }
    public string CapturePath { get; set; }
    public bool Complete { get; set; } = true;
    public string Outcome { get; set; } = "ok";
    public List<Exchange> Exchanges { get; set; } = new();
    public FiscalReceipt Fiscal { get; set; }

    static readonly Encoding Cp1251;
    static byte _sequence = 0x20;

    static Capture()
    {
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
        Cp1251 = Encoding.GetEncoding(1251);
    }

    /// <summary>
    /// Records one command: the request data as the device gets it (hidden when it carries the
    /// operator's password), the reply frame 01 LEN SEQ CMD DATA 04 STATUS(6) 05 BCC(4) 03, its data
    /// as CP1251 text and its six status bytes. A refused command (accepted = false) still has a
    /// valid frame; the refusal is in the status bytes.
    /// </summary>
    public Exchange Add(string purpose, int command, string payload, string reply, byte[] status, bool accepted, bool redact = false)
    {
        var started = DateTimeOffset.UtcNow;
        var data = Cp1251.GetBytes(reply ?? "");
        _sequence = (byte)(_sequence >= 0x7F ? 0x20 : _sequence + 1);
        var body = new List<byte> { (byte)(0x20 + data.Length + 11), _sequence, (byte)command };
        body.AddRange(data);
        body.Add(0x04);
        body.AddRange(status);
        body.Add(0x05);
        var sum = body.Sum(b => b);
        var frame = new List<byte> { 0x01 };
        frame.AddRange(body);
        for (var shift = 12; shift >= 0; shift -= 4) frame.Add((byte)(0x30 + ((sum >> shift) & 0xF)));
        frame.Add(0x03);
        var exchange = new Exchange
        {
            Index = Exchanges.Count,
            Purpose = purpose,
            Command = command,
            PayloadHex = redact ? null : Convert.ToHexString(Cp1251.GetBytes(payload ?? "")),
            PayloadRedacted = redact,
            StartedUtc = started,
            FinishedUtc = DateTimeOffset.UtcNow,
            SdkResult = "OK",
            Response = frame.Select(b => (int)b).ToArray(),
            DataHex = Convert.ToHexString(data),
            StatusHex = Convert.ToHexString(status),
            Text = reply ?? "",
            FrameValid = true,
            CommandAccepted = accepted,
        };
        Exchanges.Add(exchange);
        return exchange;
    }
}
