' Newtonsoft attributes map a JSON object holding a database name and a list of section/key0/value
' entries, with Value kept as a raw JToken so that any JSON shape passes through.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Salary_Status_Source_Out
    <JsonProperty("database")>
    Public Property Database As String

    <JsonProperty("settings")>
    Public Property Settings As List(Of Salary_Status_Setting_Out)
End Class

Public Class Salary_Status_Setting_Out
    <JsonProperty("section")>
    Public Property Section As String

    <JsonProperty("key0")>
    Public Property Key0 As String

    <JsonProperty("value")>
    Public Property Value As JToken
End Class
