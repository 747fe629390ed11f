namespace TranslateX;

/// <summary>
/// The thirteen interface languages, in the order of the language picker; the value (0-based) plus
/// one is the language id kept on the server. The app's callers name the members in three ways:
/// ISO codes (LocalizationService), English names (title bar, translation catalog) and lower-case
/// culture names (unit registry), so each language carries all the names its callers use, as
/// aliases of one value. Aliases make ToString ambiguous, so no caller relies on the name.
/// </summary>
public enum LanguageX
{
    MK = 0,
    Macedonian = MK,
    mk = MK,
    SQ = 1,
    Albanian = SQ,
    TR = 2,
    Turkish = TR,
    EN = 3,
    English = EN,
    en = EN,
    en_US = EN,
    DE = 4,
    German = DE,
    IT = 5,
    Italian = IT,
    FR = 6,
    French = FR,
    RU = 7,
    Russian = RU,
    ES = 8,
    Spanish = ES,
    SR = 9,
    Serbian = SR,
    EL = 10,
    Greek = EL,
    ZH = 11,
    Chinese = ZH,
    AR = 12,
    Arabic = AR
}
