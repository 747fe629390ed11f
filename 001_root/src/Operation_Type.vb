''' <summary>
''' The command that a Data_In asks of the server. Newtonsoft writes it as its number, so the
''' numbers are the wire values. 366 is the housing command (XNetApiClient sends it as a literal).
''' Read/ReadData and New_Invoices/Register_Invoices are one command under the names the C# and
''' VB callers use.
''' </summary>
Public Enum Operation_Type
    Read = 1
    ReadData = Read
    Insert = 2
    Update = 3
    Delete = 4
    Create_Table = 5
    Get_Number = 6
    New_Invoices = 10
    Register_Invoices = New_Invoices
    Register_Sale = 11
    Register_Compliant_Sale = 12
    Register_Outgoing_Lot = 13
    Register_Incoming = 14
    Register_Compliant_Incoming = 15
    Register_Incoming_Lot = 16
    Get_Article_Lot_Stock = 20
    Get_Lot_Overview = 21
    Get_Uncensused_Quantities = 22
    Get_Accounatn_Client_States = 23
    Client_Subjects_Read = 24
    Operator_Action_Log_Write = 30
    Operator_Action_Log_List = 31
    Operator_Action_Log_Get = 32
    Register_User = 40
    Update_User = 41
    Update_Company = 42
    New_Company = 43
    Managed_Object_Fund = 50
    Building_Requirements = 51
    Feedback_Ticket_List = 60
    Feedback_Ticket_Get = 61
    Feedback_Ticket_Create = 62
    Feedback_Ticket_Comment_Create = 63
    Feedback_Message_List = 64
End Enum
