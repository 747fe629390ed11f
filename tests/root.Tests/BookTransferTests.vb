Imports System.IO
Imports Newtonsoft.Json.Linq

''' <summary>
''' The library's school-book transfer (Book_Requests, Book_Transfers) posted to the stand-in
''' endpoint (BOOK_TRANSFER_ENDPOINT, from stubs/OutsideServices/start.sh), which records what it is
''' sent in BOOK_TRANSFER_LOG.
''' </summary>
Public Class BookTransferTests
    ''' <summary>
    ''' Reads the whole log on each call. Every line must be one JSON object, or JObject.Parse
    ''' throws.
    ''' </summary>
    Private Shared Function Recorded(user As String) As List(Of JObject)
        Dim log = If(Environment.GetEnvironmentVariable("BOOK_TRANSFER_LOG"), "/tmp/outside-stub/book-transfers.jsonl")
        Return File.ReadAllLines(log).Select(Function(line) JObject.Parse(line)).Where(Function(record) record.Value(Of String)("user") = user).ToList()
    End Function

    <Fact>
    Public Sub A_transfer_is_posted_with_the_credentials_and_answered()
        ' "bt" plus ten hex digits gives a user name no earlier run shares, so the filter in
        ' Recorded sees only this test's posts.
        Dim user = "bt" & Guid.NewGuid().ToString("N").Substring(0, 10)

        ' Both classes get the same user and password, so both posts land under one filter key.
        Dim request = New Book_Requests().Register_Transfer(user, "Lozinka&=+1", New Book_Transfer())
        Dim transfer = New Book_Transfers().Register_Transfer(user, "Lozinka&=+1", New Book_Transfer())

        Assert.NotNull(request)
        Assert.NotNull(transfer)
        Dim records = Recorded(user)
        ' Each Register_Transfer call is expected to post once, which gives exactly two records.
        Assert.Equal(2, records.Count)
        Assert.All(records, Sub(record)
                                Assert.True(record.Value(Of Boolean)("pass_sent"))
                                Assert.IsType(Of JObject)(record("transfer"))
                            End Sub)
    End Sub
End Class
