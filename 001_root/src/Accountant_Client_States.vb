''' <summary>
''' Asks for the states of an accountant's client company.
''' </summary>
Public Class Accountant_Client_States
    Public Property Database As String
    Public Property Prefix As String
End Class

Public Class Accountant_Client_States_Out
End Class
