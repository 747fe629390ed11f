''' <summary>
''' The company's country, by its ISO 3166-1 numeric code.
''' </summary>
Public Enum CountryCode
    MK = 807
End Enum
