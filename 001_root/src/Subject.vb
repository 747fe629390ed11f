''' <summary>
''' A school subject that books belong to.
''' </summary>
Public Class Subject
    Public Property MK_Title As String
End Class
