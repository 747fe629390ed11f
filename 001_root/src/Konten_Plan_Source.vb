''' <summary>
''' Whose account plan resolves the company's accounts: its own, or its accountant's.
''' </summary>
Public Enum Konten_Plan_Source
    Company = 0
    Accountant = 1
End Enum
