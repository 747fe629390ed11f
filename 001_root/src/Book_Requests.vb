Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Public Class Book_Requests

    Public Property List As New List(Of Book_Transfer)
    Public Function Register_Transfer(ByVal Username As String, ByVal Password As String, ByVal Transfer As Book_Transfer) As WebResponseMessage
        ' The form body carries the user's credentials and the transfer as JSON, each
        ' percent-encoded so that '&', '=' or '+' in a value cannot split or change the form
        ' fields.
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
        ' After escaping, the body is pure ASCII, so the UTF-8 byte count equals the character
        ' count and matches what is written below.
        httpReq.ContentLength = byteData.Length

        Using stream = httpReq.GetRequestStream()
            stream.Write(byteData, 0, byteData.Length)
        End Using

        ' HttpWebRequest throws WebException for non-success statuses, and nothing here catches
        ' it, so the caller receives it.
        Dim httpResp As HttpWebResponse = CType(httpReq.GetResponse(), HttpWebResponse)

        Using reader As New IO.StreamReader(httpResp.GetResponseStream())
            Dim responseText As String = reader.ReadToEnd()
            Dim result As WebResponseMessage = JsonConvert.DeserializeObject(Of WebResponseMessage)(responseText)
            Return result
        End Using
    End Function
End Class
