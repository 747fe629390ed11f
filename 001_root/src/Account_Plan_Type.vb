''' <summary>
''' Which chart of accounts the company keeps. Stored by number in account_x_plan.type.
''' </summary>
Public Enum Account_Plan_Type
    Standard = 0
End Enum
