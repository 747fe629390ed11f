' Newtonsoft maps a save-result JSON object with snake_case names onto Warrant_Save_Data_Out, and
' the nullable fields accept JSON null. Item_IDs is read through IntegerListJsonConverter, which
' accepts several encodings of the ID list. For null, blank or unusable input it returns an empty
' list rather than Nothing or an error.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Warrant_Save_Data_Out
    <JsonProperty("request_id")>
    Public Property Request_ID As String

    <JsonProperty("save_mode")>
    Public Property Save_Mode As String

    <JsonProperty("warrant_uid")>
    Public Property Warrant_UID As Integer

    <JsonProperty("warrant_number")>
    Public Property Warrant_Number As Integer

    <JsonProperty("items_received")>
    Public Property Items_Received As Integer

    <JsonProperty("items_saved")>
    Public Property Items_Saved As Integer

    <JsonProperty("failed_item_index")>
    Public Property Failed_Item_Index As Nullable(Of Integer)

    <JsonProperty("retryable")>
    Public Property Retryable As Boolean

    <JsonProperty("already_completed")>
    Public Property Already_Completed As Boolean

    <JsonProperty("sql_state")>
    Public Property Sql_State As String

    <JsonProperty("error_number")>
    Public Property Error_Number As Nullable(Of Integer)

    ''' <summary>
    ''' This attribute sends item_ids through the converter below instead of the default list
    ''' handling.
    ''' </summary>
    <JsonProperty("item_ids")>
    <JsonConverter(GetType(IntegerListJsonConverter))>
    Public Property Item_IDs As List(Of Integer)
End Class

Public Class IntegerListJsonConverter
    Inherits JsonConverter

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return objectType Is GetType(List(Of Integer))
    End Function

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        ' JSON null gives an empty list, so Item_IDs is not Nothing after reading a null.
        If reader.TokenType = JsonToken.Null Then
            Return New List(Of Integer)
        End If

        Dim token As JToken = JToken.Load(reader)

        ' A string holding JSON text, for example "[1,2]", is parsed again and then handled like
        ' the array [1,2]. Blank or malformed text gives an empty list.
        If token.Type = JTokenType.[String] Then
            Dim rawJson As String = token.Value(Of String)()
            If String.IsNullOrWhiteSpace(rawJson) Then
                Return New List(Of Integer)
            End If
            Try
                token = JToken.Parse(rawJson)
            Catch ex As JsonReaderException
                Return New List(Of Integer)
            End Try
        End If

        If token.Type = JTokenType.Array Then
            ' Elements are converted with the caller's serializer, so an element that cannot
            ' become an Integer raises an exception instead of giving an empty list.
            Return token.ToObject(Of List(Of Integer))(serializer)
        End If

        ' A lone number, for example 7, becomes the one-element list {7}.
        If token.Type = JTokenType.Integer Then
            Return New List(Of Integer) From {CInt(token.Value(Of Integer)())}
        End If

        ' Objects, floats, booleans and any other token kinds give an empty list.
        Return New List(Of Integer)
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        ' Writing uses the serializer's own handling, so the list is written as a plain JSON
        ' array.
        serializer.Serialize(writer, value)
    End Sub
End Class
