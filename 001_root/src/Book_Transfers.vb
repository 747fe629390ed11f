Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Public Class Book_Transfers

    Public Property List As New List(Of Book_Transfer)

    Public Function Register_Transfer(ByVal Username As String, ByVal Password As String, ByVal Transfer As Book_Transfer) As WebResponseMessage
        ' Posts one transfer as form fields: the credentials plus the transfer serialized to JSON,
        ' each percent-encoded so separators inside values stay literal.
        ' BOOK_TRANSFER_ENDPOINT, when set, replaces the address (blank counts as not set), as
        ' XNET_API_ENDPOINT does for the command client.
        Dim url As String = Environment.GetEnvironmentVariable("BOOK_TRANSFER_ENDPOINT")
        If String.IsNullOrWhiteSpace(url) Then url = "https://books.example/almanac/register_book_transfer.php" Else url = url.Trim()
        Dim postData As String = "user=" & Uri.EscapeDataString(Username) &
               "&pass=" & Uri.EscapeDataString(Password) &
               "&transfer_data=" & Uri.EscapeDataString(JsonConvert.SerializeObject(Transfer))

        Dim httpReq As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        httpReq.Method = "POST"
        httpReq.ContentType = "application/x-www-form-urlencoded"

        Dim byteData() As Byte = Encoding.UTF8.GetBytes(postData)
        ' The escaped body is ASCII only, so its byte length equals its string length, and that is
        ' the count written below.
        httpReq.ContentLength = byteData.Length

        Using stream = httpReq.GetRequestStream()
            stream.Write(byteData, 0, byteData.Length)
        End Using

        ' A non-success HTTP status raises WebException here, and this method lets it reach the
        ' caller.
        Dim httpResp As HttpWebResponse = CType(httpReq.GetResponse(), HttpWebResponse)

        Using reader As New IO.StreamReader(httpResp.GetResponseStream())
            Dim responseText As String = reader.ReadToEnd()
            Dim result As WebResponseMessage = JsonConvert.DeserializeObject(Of WebResponseMessage)(responseText)
            Return result
        End Using
    End Function
End Class
