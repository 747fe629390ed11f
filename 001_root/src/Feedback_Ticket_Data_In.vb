''' <summary>
''' Carries a feedback ticket with an optional ticket ID and message IDs, a title and a description;
''' Category and Priority start as "feedback" and "normal" when nothing sets them. It also records
''' the source app and version, a context key, title and route, company identifiers, the sender, and
''' suggested actions. The three snapshot properties are typed Object, so they take values of any
''' shape. A second class holds list filters by status, context key, company GUID and search text,
''' with Limit starting at 100.
''' </summary>
Public Class Feedback_Ticket_Data_In
    Public Property TicketId As Long?
    Public Property MessageIds As List(Of Long)
    Public Property Title As String
    Public Property Description As String
    Public Property Category As String = "feedback"
    Public Property Priority As String = "normal"
    Public Property SourceApp As String
    Public Property AppVersion As String
    Public Property ContextKey As String
    Public Property ContextTitle As String
    Public Property ContextRoute As String
    Public Property CompanyGuid As String
    Public Property CompanyDatabase As String
    Public Property CompanyName As String
    Public Property SenderUsername As String
    Public Property SenderDisplayName As String
    Public Property SenderSnapshot As Object
    Public Property SystemSnapshot As Object
    Public Property FormSnapshot As Object
    Public Property ActionSuggestions As List(Of String)
End Class

Public Class Feedback_Filter_Data_In
    Public Property Status As String
    Public Property ContextKey As String
    Public Property CompanyGuid As String
    Public Property Search As String
    Public Property Limit As Integer = 100
End Class
