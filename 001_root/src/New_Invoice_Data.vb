''' <summary>
''' No validation; unset numbers read 0, flags False, and non-nullable dates Date.MinValue.
''' Expire_Date and Currency_ID are nullable, as on the DocumentX that Create_Invoice copies.
''' </summary>
Public Class New_Invoice_Data
    Public Property Fiscal_Action As String
    Public Property Fiscal_Operation_ID As String
    Public Property Fiscal_Serial As String
    Public Property Fiscal_Installation_ID As String
    Public Property Fiscal_Proof_JSON As String
    Public Property Fiscal_Reason As String
    Public Property Request_ID As String
    Public Property Legal_Record_Type As String
    ''' <summary>
    ''' Nullable, so Nothing marks a missing receipt time.
    ''' </summary>
    Public Property Received_At As Date?
    Public Property Source_Details_JSON As String
    Public Property Additional_Free_Cost As Decimal
    Public Property Manual_Additional_Cost_Placement As Boolean
    Public Property Base_Table As String
    Public Property Items_Table As String
    Public Property Invoice_Type As String
    Public Property Change_Stock As Boolean
    Public Property Paid_Amount As Decimal
    Public Property Payment_Method As Integer
    Public Property Client_ID As Integer
    Public Property Document_Date As Date
    Public Property Document_Number As String
    ''' <summary>
    ''' Brackets are needed because Date is a Visual Basic keyword.
    ''' </summary>
    Public Property [Date] As Date
    Public Property Expire_Date As Date?
    Public Property Fiscal As Boolean
    Public Property Tax_Free As Boolean
    Public Property Warehouse_ID As Integer
    Public Property Currency_ID As Integer?
    Public Property Currency_Rate As Decimal
    Public Property Note As String
    Public Property Ident As String
    Public Property Subject_ID As Integer
    Public Property Subject_Type As Integer
    Public Property PC_Name As String
    ''' <summary>
    ''' Starts as an empty list, so Items is never Nothing unless reassigned.
    ''' </summary>
    Public Property Items As New List(Of New_Invoice_Item_Data)
End Class
