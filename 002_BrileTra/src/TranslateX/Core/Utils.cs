namespace TranslateX.Core.Utils;

/// <summary>
/// The namespace of the TranslateX library's helpers. Services/XNetContracts.cs imports it but
/// uses nothing from it; this type only makes the namespace exist.
/// </summary>
internal static class TranslateXUtils
{
}
