''' <summary>
''' Creates Target_Table with the structure of Source_Table, e.g. a prefixed or yearly copy.
''' </summary>
Public Class Create_Table_Data
    Public Property Database As String
    Public Property Source_Table As String
    Public Property Target_Table As String
End Class
