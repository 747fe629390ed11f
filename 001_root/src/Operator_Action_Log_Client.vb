' Wraps the operator action log operations in Data_In requests tagged with an Operation_Type and
' hands each to Get_Data. Write_Operator_Action_Log validates the entry, then fills blank fields
' from the connection, the entry assembly and the machine. It fills them on the caller's own
' object, so the caller sees the filled values afterwards. List and Get take a User and an
' optional server address, while Write takes the address from the connection.
Imports System.Globalization

Public Module Operator_Action_Log_Client
    Public Function Write_Operator_Action_Log(connection As User_Connection, logEntry As Operator_Action_Log_Data_In) As Data_Out
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If connection.User Is Nothing Then Throw New InvalidOperationException("The connection does not have an assigned user.")
        If logEntry Is Nothing Then Throw New ArgumentNullException(NameOf(logEntry))
        ' ActionCode and ActionTitle have no fallback, so a blank value rejects the entry before
        ' any request is built.
        If String.IsNullOrWhiteSpace(logEntry.ActionCode) Then Throw New ArgumentException("ActionCode is required.", NameOf(logEntry))
        If String.IsNullOrWhiteSpace(logEntry.ActionTitle) Then Throw New ArgumentException("ActionTitle is required.", NameOf(logEntry))

        ' Because this writes back into the caller's object, resending the same entry object
        ' reuses the same EventUid.
        If String.IsNullOrWhiteSpace(logEntry.EventUid) Then logEntry.EventUid = Guid.NewGuid().ToString()
        ' This uses local time, not UTC. The invariant culture and six fractional digits give
        ' microsecond text regardless of the machine's culture settings.
        If String.IsNullOrWhiteSpace(logEntry.OperationAt) Then logEntry.OperationAt = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ffffff", CultureInfo.InvariantCulture)
        If String.IsNullOrWhiteSpace(logEntry.CompanyGuid) Then logEntry.CompanyGuid = connection.Company_ID
        If String.IsNullOrWhiteSpace(logEntry.CompanyDatabase) Then logEntry.CompanyDatabase = connection.Database
        If String.IsNullOrWhiteSpace(logEntry.SourceApp) Then logEntry.SourceApp = EntryApplicationName()
        If String.IsNullOrWhiteSpace(logEntry.AppVersion) Then logEntry.AppVersion = EntryApplicationVersion()
        If String.IsNullOrWhiteSpace(logEntry.MachineName) Then logEntry.MachineName = Environment.MachineName
        ' The class defaults only cover unset properties, so an explicit blank is replaced here.
        If String.IsNullOrWhiteSpace(logEntry.Category) Then logEntry.Category = "general"
        If String.IsNullOrWhiteSpace(logEntry.ResultStatus) Then logEntry.ResultStatus = "success"

        Return Get_Data(New Data_In(connection.User, Operation_Type.Operator_Action_Log_Write) With {
            .Operator_Action_Log = logEntry
        }, connection.Server_Address)
    End Function


    Public Function List_Operator_Action_Logs(user As User, filter As Operator_Action_Log_Filter_Data_In, Optional serverAddress As String = "") As Data_Out
        If user Is Nothing Then Throw New ArgumentNullException(NameOf(user))
        Return Get_Data(New Data_In(user, Operation_Type.Operator_Action_Log_List) With {
            .Operator_Action_Log_Filter = If(filter, New Operator_Action_Log_Filter_Data_In())
        }, serverAddress)
    End Function


    Public Function Get_Operator_Action_Log(user As User, logId As Long, Optional serverAddress As String = "") As Data_Out
        If user Is Nothing Then Throw New ArgumentNullException(NameOf(user))
        ' Zero and negative ids are rejected before any request is sent.
        If logId <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(logId))
        Return Get_Data(New Data_In(user, Operation_Type.Operator_Action_Log_Get) With {
            .Operator_Action_Log_Filter = New Operator_Action_Log_Filter_Data_In() With {.LogId = logId}
        }, serverAddress)
    End Function

    Private Function EntryApplicationName() As String
        ' GetEntryAssembly can return Nothing, for example under some unmanaged hosts. The name
        ' then falls back to "unknown", while the version below falls back to an empty string.
        Return If(Reflection.Assembly.GetEntryAssembly()?.GetName().Name, "unknown")
    End Function

    Private Function EntryApplicationVersion() As String
        Return If(Reflection.Assembly.GetEntryAssembly()?.GetName().Version?.ToString(), "")
    End Function
End Module
