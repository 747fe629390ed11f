''' <summary>
''' Holds one book's fields and shows its linked subject's title, with a fixed symbol when no
''' subject is linked.
''' </summary>
Public Class Book

    Public Property ID As Integer
    Public Property Title As String
    Public Property Year As Short
    Public Property Subject_ID As Integer
    Public Property Subject As Subject
    Public ReadOnly Property Subject_MK_Title As String
        Get
            ' A fixed symbol is returned here so the getter never reads through Nothing.
            If Me.Subject Is Nothing Then
                Return "⚡" & ChrW(&HFE0E)
            End If
            Return Me.Subject.MK_Title
        End Get
    End Property
    Public Property Language_ID As Integer
End Class
