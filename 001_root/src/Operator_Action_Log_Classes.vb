' Defines the data shapes for the operator action log: a write entry, a filter for list and
' single-record reads, and a returned log row. The write entry and the filter have no JSON name
' attributes, so they serialize under their property names. The returned row maps snake_case JSON
' fields onto its properties. Default values on the input classes apply whenever a caller leaves
' the property unset.
Imports Newtonsoft.Json

Public Class Operator_Action_Log_Data_In
    Public Property EventUid As String
    Public Property OperationAt As String
    Public Property CompanyGuid As String
    Public Property CompanyDatabase As String
    Public Property SourceApp As String
    Public Property AppVersion As String
    Public Property MachineName As String
    ''' <summary>
    ''' The client reapplies this default when a caller explicitly sets the value to blank.
    ''' </summary>
    Public Property Category As String = "general"
    Public Property ActionCode As String
    Public Property ActionTitle As String
    Public Property Description As String
    Public Property EntityType As String
    Public Property EntityId As String
    Public Property ReferenceNumber As String
    Public Property ResultStatus As String = "success"
    Public Property CorrelationUid As String
    Public Property SessionUid As String
    Public Property RelatedLogId As Long?
    ''' <summary>
    ''' Details is typed as Object, so any JSON-serializable value passes through unchanged in
    ''' shape.
    ''' </summary>
    Public Property Details As Object
End Class


Public Class Operator_Action_Log_Filter_Data_In
    Public Property LogId As Long?
    Public Property EventUid As String
    Public Property DateFrom As String
    Public Property DateTo As String
    Public Property CompanyGuid As String
    Public Property OperatorUserId As Integer?
    Public Property SourceApp As String
    Public Property Category As String
    Public Property ResultStatus As String
    Public Property Search As String
    Public Property BeforeId As Long?
    ''' <summary>
    ''' Get_Operator_Action_Log sets only LogId, so its requests also carry this default of 200.
    ''' </summary>
    Public Property Limit As Integer = 200
End Class


Public Class Operator_Action_Log_Data_Out
    ''' <summary>
    ''' Id, Category, Description and Details have no attribute. Json.NET matches them by property
    ''' name, ignoring case by default.
    ''' </summary>
    Public Property Id As Long

    <JsonProperty("event_uid")>
    Public Property Event_UID As String

    <JsonProperty("created_at")>
    Public Property Created_At As String

    <JsonProperty("operation_at")>
    Public Property Operation_At As String

    ''' <summary>
    ''' This is a non-nullable Integer, so a row that lacks the field deserializes as 0.
    ''' </summary>
    <JsonProperty("operator_user_id")>
    Public Property Operator_User_ID As Integer

    <JsonProperty("operator_username")>
    Public Property Operator_Username As String

    <JsonProperty("operator_display_name")>
    Public Property Operator_Display_Name As String

    <JsonProperty("company_guid")>
    Public Property Company_GUID As String

    <JsonProperty("company_database")>
    Public Property Company_Database As String

    <JsonProperty("company_name")>
    Public Property Company_Name As String

    <JsonProperty("source_app")>
    Public Property Source_App As String

    <JsonProperty("app_version")>
    Public Property App_Version As String

    <JsonProperty("machine_name")>
    Public Property Machine_Name As String

    Public Property Category As String

    <JsonProperty("action_code")>
    Public Property Action_Code As String

    <JsonProperty("action_title")>
    Public Property Action_Title As String

    Public Property Description As String

    <JsonProperty("entity_type")>
    Public Property Entity_Type As String

    <JsonProperty("entity_id")>
    Public Property Entity_ID As String

    <JsonProperty("reference_number")>
    Public Property Reference_Number As String

    <JsonProperty("result_status")>
    Public Property Result_Status As String

    <JsonProperty("correlation_uid")>
    Public Property Correlation_UID As String

    <JsonProperty("session_uid")>
    Public Property Session_UID As String

    ''' <summary>
    ''' Unlike Id, this stays Nothing when the JSON has no value.
    ''' </summary>
    <JsonProperty("related_log_id")>
    Public Property Related_Log_ID As Long?

    Public Property Details As Object

    ''' <summary>
    ''' This flag is read through BooleanJsonConverter instead of Json.NET's default boolean
    ''' handling.
    ''' </summary>
    <JsonProperty("already_exists"), JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Already_Exists As Boolean
End Class
