''' <summary>
''' Plain request carriers made only of auto-implemented properties, with no logic; each class holds
''' the fields that one kind of request supplies. The nullable members let a caller leave a filter
''' or target unset (Nothing) rather than sending 0.
''' </summary>
Public Class Receipt_Compliance_Data_In

    'DOCUMENT STOCK ADJUSTMENT:
    Public Property Correction_Mode As String 'STOCK, DOCUMENT_MOVE, RECEIPT_MOVE
    Public Property Expected_Stock_Hash As String 'Konkurenčno optimistično zaklepanje
    Public Property Expected_Revision As Long? 'Konkurenčno optimistično zaklepanje
    Public Property To_Warehouse_ID As Integer?
    ''' <summary>
    ''' Created empty with the object, so Stock_Items is a usable list, not Nothing, unless a caller
    ''' assigns Nothing.
    ''' </summary>
    Public Property Stock_Items As New List(Of Stock_Adjustment_Item)
    Public Property [Database] As String
    Public Property Prefix As String
    Public Property Action As String
    Public Property Request_ID As String
    ''' <summary>
    ''' Non-nullable, so an omitted value reads as 0, not Nothing.
    ''' </summary>
    Public Property Legacy_UID As Integer
    Public Property Document_Year As Integer
    Public Property Reason As String

    'OPERATIONAL / LEGACY ITEM RECEIPT:
    Public Property PC_Name As String

    'PAGING AND FILTER:
    Public Property Limit As Integer = 10
    ''' <summary>
    ''' Starts at 0, while Limit starts at 10 unless set.
    ''' </summary>
    Public Property Offset As Integer
    Public Property From_Date As DateTime?
    Public Property To_Date As DateTime?
    Public Property Warehouse_ID As Integer?
    ''' <summary>
    ''' Nullable, so Nothing means no receipt was given, which is distinct from an ID of 0.
    ''' </summary>
    Public Property Receipt_ID As Long?

    'ATTACHMENT:
    Public Property Attachment_ID As Long?
    Public Property File_Name As String
    Public Property Document_Type As String
    Public Property Content_Type As String
    Public Property Content_Base64 As String
    Public Property Sha256 As String
    ''' <summary>
    ''' Reads as False when omitted.
    ''' </summary>
    Public Property Repair As Boolean
End Class

Public Class Company_Lot_Settings_Data_In

    Public Property [Database] As String
    Public Property Company_ID As Integer?
    Public Property Issue_Mode As String
    ''' <summary>
    ''' Defaults to True, as does Allow_Lot_Override, so a caller that omits either gets True rather
    ''' than the Boolean default False.
    ''' </summary>
    Public Property Expiry_Required As Boolean = True
    Public Property Allow_Lot_Override As Boolean = True

End Class

Public Class Article_Lot_Settings_Data_In

    Public Property [Database] As String
    Public Property Article_ID As Integer?
    ''' <summary>
    ''' Starts as an empty list beside the single nullable Article_ID, so the class can carry one ID
    ''' or a batch of them.
    ''' </summary>
    Public Property Article_IDs As New List(Of Integer)
    ''' <summary>
    ''' Nullable Boolean, so it holds True, False or Nothing when not given.
    ''' </summary>
    Public Property Lot_Enabled As Boolean?

End Class

Public Class Lot_Stock_Request_Data_In

    Public Property [Database] As String
    Public Property Article_ID As Integer?
    Public Property Warehouse_ID As Integer?
    Public Property Include_Zero As Boolean

End Class

Public Class Lot_Trace_Request_Data_In

    Public Property [Database] As String
    Public Property Article_ID As Integer?
    Public Property Lot_ID As Integer?
    Public Property Lot_Code As String

End Class

Public Class Lot_Overview_Request_Data_In

    Public Property [Database] As String
    Public Property Include_Zero As Boolean
    ''' <summary>
    ''' Takes 2000 when the caller does not set it.
    ''' </summary>
    Public Property Movement_Limit As Integer = 2000

End Class

Public Class Lot_Preview_Request_Data_In

    Public Property [Database] As String
    Public Property Article_ID As Integer?
    Public Property Warehouse_ID As Integer?
    ''' <summary>
    ''' Non-nullable Decimal, so an omitted quantity reads as 0.
    ''' </summary>
    Public Property Quantity As Decimal
    Public Property Preferred_Lot_ID As Integer?
    Public Property Issue_Mode As String

End Class

Public Class Lot_Adjustment_Request_Data_In

    Public Property [Database] As String
    Public Property Article_ID As Integer?
    Public Property Lot_ID As Integer?
    Public Property Warehouse_ID As Integer?
    Public Property Quantity As Decimal
    Public Property Reason As String

End Class

Public Class Lot_User_Role_Request_Data_In

    Public Property [Database] As String
    Public Property Company_ID As String
    Public Property User_Connection_ID As Integer?
    Public Property User_ID As Integer?
    ''' <summary>
    ''' Nullable, so the role can stay Nothing; Lot_User_Role must be a value type for this to
    ''' compile.
    ''' </summary>
    Public Property Lot_Role As Lot_User_Role?
    Public Property Enabled As Boolean?
    Public Property Assigned_By_Connection_ID As Integer?

End Class
