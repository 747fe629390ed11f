namespace BrileTra.Workflows;

/// <summary>
/// A Macedonian phone number as typed, brought to "+389 70 123 456": separators dropped, the
/// leading 0 of a national number or the 00 of an international one replaced by +389 / +.
/// Text that is not a Macedonian number is returned with its separators dropped, for
/// Validation.PhoneError to refuse.
/// </summary>
internal static class PhoneInput
{
    internal static string Format(string? text)
    {
        var raw = text?.Trim() ?? string.Empty;
        if (raw.Length == 0) return string.Empty;
        var digits = new string(raw.Where(char.IsAsciiDigit).ToArray());
        if (raw.StartsWith('+')) digits = digits.StartsWith("389", StringComparison.Ordinal) ? digits[3..] : "+" + digits;
        else if (digits.StartsWith("00389", StringComparison.Ordinal)) digits = digits[5..];
        else if (digits.StartsWith("389", StringComparison.Ordinal) && digits.Length == 11) digits = digits[3..];
        else if (digits.StartsWith('0')) digits = digits[1..];
        if (digits.StartsWith('+') || digits.Length != 8) return digits;
        return $"+389 {digits[..2]} {digits[2..5]} {digits[5..]}";
    }
}
