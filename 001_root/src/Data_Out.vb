Imports Newtonsoft.Json.Linq

''' <summary>
''' The server's answer to a Data_In. It is read with Newtonsoft, which matches the keys without
''' regard to case, so snake_case keys such as building_requirements fill these properties too.
''' </summary>
Public Class Data_Out
    Public Property Success As Boolean
    Public Property Message As String
    Public Property Status As Get_Data_Result_Status

    ''' <summary>
    ''' One entry per Table_To_Read, in the order asked for.
    ''' </summary>
    Public Property Tables_Data As List(Of Table_Result)
    Public Property Last_Insert_ID As Integer?
    ''' <summary>
    ''' UID and number of the first document a register operation wrote.
    ''' </summary>
    Public Property First_UID As Integer?
    Public Property First_Number As Integer?

    Public Property New_User_Result As New_User_Data_Out
    Public Property New_Company_Result As New_Company_Data_Out
    Public Property Get_Number_Result As Get_Number_Data_Out
    Public Property Uncensused_Quantities_Result As List(Of Uncensused_Quantities_Out)
    Public Property Accountant_Client_States_Result As Accountant_Client_States_Out
    Public Property Client_Subject_Result As Client_Subject_Data_Out

    Public Property Building_Requirements As List(Of Building_Requirement_Out)
    Public Property Building_Requirement_Assignments As List(Of Building_Requirement_Assignment_Out)

    ''' <summary>
    ''' Feedback rows stay raw JSON; the callers read their snake_case fields by name.
    ''' </summary>
    Public Property Tickets As JArray
    Public Property Ticket As JObject
    Public Property Messages As JArray
End Class

Public Enum Get_Data_Result_Status
    Success_Response
    [Error]
End Enum
