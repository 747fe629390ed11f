''' <summary>
''' Holds one titled text line's data: its title, text, a caller-supplied tag object, and password
''' and read-only flags, all settable after construction.
''' </summary>
Public Class TitledTextboxLine
    Public Property Title As String
    Public Property Text As String
    Public Property Tag As Object
    Public Property IsPassword As Boolean
    Public Property ReadOnlyContent As Boolean

    ''' <summary>
    ''' Only the title is required; omitted arguments leave the text empty, the tag Nothing and both
    ''' flags False.
    ''' </summary>
    Public Sub New(title As String, Optional text As String = "", Optional tag As Object = Nothing, Optional isPassword As Boolean = False, Optional readOnlyContent As Boolean = False)
        Me.Title = title
        Me.Text = text
        Me.Tag = tag
        Me.IsPassword = isPassword
        Me.ReadOnlyContent = readOnlyContent
    End Sub
End Class
