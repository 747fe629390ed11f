''' <summary>
''' LOT role of a user connection. The number is stored in lot_user_roles.lot_role and read back
''' through [Enum].IsDefined, so 0 (an unset column) is no role.
''' </summary>
Public Enum Lot_User_Role
    Admin = 1
    OperatorRole = 2
End Enum

''' <summary>
''' One row of lot_user_roles. User_ID is Nothing when the row's user_id is NULL.
''' </summary>
Public Class Lot_User_Role_Assignment
    Public Property User_Connection_ID As Integer
    Public Property User_ID As Integer?
    Public Property Role As Lot_User_Role
End Class
