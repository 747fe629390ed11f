''' <summary>
''' A chart of accounts.
''' </summary>
Public Class Accountant_Plan
    Public Property List As New List(Of Accountant_Plan_Account)
End Class

''' <summary>
''' One account of the plan, found by its Number.
''' </summary>
Public Class Accountant_Plan_Account
    Public Property Number As String
End Class
