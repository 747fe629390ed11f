''' <summary>
''' The user's role in a company connection, as the server numbers it.
''' </summary>
Public Enum User_Role
    Owner = 1
    Direktor = 2
    Manager = 3
    LotAdmin = 4
    LotOperator = 5
End Enum
