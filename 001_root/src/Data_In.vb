''' <summary>
''' A request to the command server (or to the local get_data procedure). Newtonsoft writes the
''' property names as they stand, so they are the wire names. Only the payload that belongs to
''' Operation_Type is filled; the others stay Nothing.
''' </summary>
Public Class Data_In
    Public Property Operation_Type As Operation_Type
    Public Property Username As String
    Public Property Password As String

    Public Property Tables_To_Read As List(Of Table_To_Read)
    Public Property Insert_Data As Insert_Data
    Public Property Update_Data As Update_Data
    Public Property Delete_Data As Delete_Data
    Public Property Create_Table_Data As Create_Table_Data
    Public Property New_Invoices_Data As New_Invoices_Data
    Public Property Get_Number_Data As Get_Number_Data_In

    Public Property New_User_Data As New_User_Data_In
    Public Property Update_User_Data As Update_User_Data
    Public Property Update_Company_Data As Update_Company_Data
    Public Property New_Company_Data As New_Company_Data_In

    Public Property Operator_Action_Log As Operator_Action_Log_Data_In
    Public Property Operator_Action_Log_Filter As Operator_Action_Log_Filter_Data_In
    Public Property Lot_Stock_Request As Lot_Stock_Request_Data_In
    Public Property Lot_Overview_Request As Lot_Overview_Request_Data_In
    Public Property Uncensused_Quantities As Uncensused_Quantities_In
    Public Property Accountant_Client_States As Accountant_Client_States
    Public Property Client_Subject_Data As Client_Subject_Data_In

    Public Property Managed_Object_Fund_Data As Managed_Object_Fund_Data_In
    Public Property Building_Requirement_Data As Building_Requirement_Data_In
    Public Property Feedback_Ticket As Feedback_Ticket_Data_In
    Public Property Feedback_Message As Feedback_Ticket_Data_In
    Public Property Feedback_Filter As Feedback_Filter_Data_In

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The request carries the user's own credentials; with no user they stay Nothing.
    ''' </summary>
    Public Sub New(user As User, op As Operation_Type)
        Operation_Type = op
        Username = user?.Username
        Password = user?.Password
    End Sub
End Class
