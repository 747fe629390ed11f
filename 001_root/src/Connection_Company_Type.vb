''' <summary>
''' The kind of company a connection opens, as the server's short number.
''' </summary>
Public Enum Connection_Company_Type As Short
    Company = 0
End Enum
