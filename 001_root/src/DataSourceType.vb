''' <summary>
''' Where the company's data comes from.
''' </summary>
Public Enum DataSourceType
    Server = 0
End Enum
