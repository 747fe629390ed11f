Imports System.Text

''' <summary>
''' Set-up the support tickets need once per process before their texts (tickets, messages, read
''' receipts) are handled.
''' </summary>
Public NotInheritable Class FeedbackReadReceiptText
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Makes the Windows code pages, such as Cyrillic windows-1251, available to the process; .NET
    ''' leaves them out until their provider is registered. Calling it again changes nothing.
    ''' </summary>
    Public Shared Sub EnsureRegistered()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub
End Class
