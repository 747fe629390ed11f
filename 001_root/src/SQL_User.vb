' The C# part names these two user types in using aliases; nothing else refers to them.

Namespace MGR.SQL
    ''' <summary>
    ''' A user of the MGR SQL side.
    ''' </summary>
    Public Class User
    End Class
End Namespace

Namespace META.SQL
    ''' <summary>
    ''' A user of the META SQL side.
    ''' </summary>
    Public Class User
    End Class
End Namespace
