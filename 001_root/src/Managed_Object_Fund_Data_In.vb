''' <summary>
''' Holds a request scoped to a database and a From_Date to To_Date range. These two dates are not
''' nullable, so they read as Date's default value when unset. The remaining properties are all
''' optional: an action, invoice, statement, object and payout IDs, a document number, purpose,
''' amount, fund kind, payment reference, reason, note, and the acting user.
''' </summary>
Public Class Managed_Object_Fund_Data_In
    Public Property Database As String
    Public Property From_Date As Date
    Public Property To_Date As Date

    Public Property Action As String
    Public Property Invoice_UID As Integer?
    Public Property Invoice_ID As Integer?
    Public Property Statement_Number As Integer?
    Public Property Statement_Date As Date?
    Public Property Object_ID As Integer?
    Public Property Document_Number As String
    Public Property Purpose As String
    Public Property Amount As Decimal?
    Public Property Fund_Kind As String
    Public Property Payment_Reference As String
    Public Property Reason As String
    Public Property Note As String
    Public Property User_ID As Integer?
    Public Property User_Name As String
    Public Property Payout_ID As Integer?
End Class
