namespace BrileTra;

/// <summary>Whether a line's unit price is net (VAT added on top) or gross (VAT included).</summary>
public enum CondominiumServiceBasis
{
    NetPlusTax,
    GrossIncludesTax,
}
