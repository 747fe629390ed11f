Imports System.Net.Mail

Public Module Main_module

    ''' <summary>
    ''' Setting keys that identify the company and are written only by the server. Save_System_Settings
    ''' and Save_Internal_Settings refuse them. Matched without regard to case, as LoadSystemSettings
    ''' reads keys lowercased.
    ''' </summary>
    Public ReadOnly Property SystemSettingsList As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "guid", "xnet_guid", "confirmed", "status"
    }

    ''' <summary>
    ''' True when the text, trimmed, is one plain address of the form name@domain.tld, with no
    ''' display name around it.
    ''' </summary>
    Public Function IsValidEmail(email As String) As Boolean
        If String.IsNullOrWhiteSpace(email) Then Return False
        Dim text = email.Trim()
        Dim address As MailAddress = Nothing
        If Not MailAddress.TryCreate(text, address) OrElse address.Address <> text Then Return False
        Return address.Host.Contains("."c) AndAlso Not address.Host.StartsWith("."c) AndAlso Not address.Host.EndsWith("."c)
    End Function

End Module

''' <summary>
''' The name the C# part uses for Main_module.
''' </summary>
Public Module Main_Modul

    Public Function IsValidEmail(email As String) As Boolean
        Return Main_module.IsValidEmail(email)
    End Function

End Module
