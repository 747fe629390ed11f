Imports System.Globalization
Imports Newtonsoft.Json

''' <summary>
''' Reads a Boolean however the server writes it: true/false, a number (nonzero is True), or text
''' such as "1", "0", "true", "false", "yes", "no". Null, blank and unknown text read as False.
''' Written back as a plain JSON boolean.
''' </summary>
Public Class BooleanJsonConverter
    Inherits JsonConverter

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return objectType Is GetType(Boolean) OrElse objectType Is GetType(Boolean?)
    End Function

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        Select Case reader.TokenType
            Case JsonToken.Null, JsonToken.Undefined
                If objectType Is GetType(Boolean?) Then Return Nothing
                Return False
            Case JsonToken.Boolean
                Return CBool(reader.Value)
            Case JsonToken.Integer, JsonToken.Float
                Return Convert.ToDecimal(reader.Value, CultureInfo.InvariantCulture) <> 0D
            Case JsonToken.String
                Return TextToBoolean(CStr(reader.Value))
        End Select
        Throw New JsonSerializationException($"Unexpected token {reader.TokenType} for a Boolean.")
    End Function

    Private Shared Function TextToBoolean(text As String) As Boolean
        Dim value = If(text, "").Trim()
        Dim number As Decimal
        If Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, number) Then Return number <> 0D
        Select Case value.ToLowerInvariant()
            Case "true", "yes", "y", "on" : Return True
        End Select
        Return False
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        If value Is Nothing Then
            writer.WriteNull()
        Else
            writer.WriteValue(CBool(value))
        End If
    End Sub
End Class
