''' <summary>
''' An accounting office: its own connection and the account plan its client companies share.
''' </summary>
Public Class Accountant
    Public Property Parent_Connection As User_Connection
    Public Property Accountant_Plan As Accountant_Plan
End Class
