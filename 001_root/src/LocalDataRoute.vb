' Routes a Data_In request either to in-process handling or to a local MySQL stored procedure.
' Callers set the three delegate properties as shared module state. In ExecuteLocalData, a data
' policy may refuse the request with a message, then an executor may answer it in memory, and
' otherwise the request goes to ExecuteLocalJson as JSON. DemandLocalDirectWrite is a separate
' guard that throws instead of returning a failure. A delegate left as Nothing skips its step.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Public Module LocalDataRoute
    Public Property LocalOperationExecutor As Func(Of Data_In, Data_Out)
    Public Property LocalDirectWritePolicy As Func(Of String, String, String)
    Public Property LocalDataPolicy As Func(Of Data_In, String)

    Public Sub DemandLocalDirectWrite(database As String, sql As String)
        ' A missing policy, or a blank or whitespace reason, means the write is allowed. Any other
        ' text becomes the exception message.
        Dim reason = LocalDirectWritePolicy?.Invoke(database, sql)
        If Not String.IsNullOrWhiteSpace(reason) Then Throw New UnauthorizedAccessException(reason)
    End Sub

    Public Function ExecuteLocalData(request As Data_In) As Data_Out
        ' A denial comes back as an unsuccessful Data_Out, not as an exception, so callers handle
        ' it like any other failed result.
        Dim denial = LocalDataPolicy?.Invoke(request)
        If Not String.IsNullOrWhiteSpace(denial) Then Return New Data_Out() With {.Success = False, .Message = denial}

        If LocalOperationExecutor IsNot Nothing Then
            Dim result = LocalOperationExecutor(request)
            ' If the executor returns Nothing, the request falls through to the database, so an
            ' executor can answer only the requests it recognizes.
            If result IsNot Nothing Then Return result
        End If

        Return JsonConvert.DeserializeObject(Of Data_Out)(ExecuteLocalJson(request))
    End Function

    Public Function ExecuteLocalJson(request As Data_In) As String

        Using connection As New MySqlConnection(GetForcedLocalDatabaseConnectionString("00"))
            connection.Open()

            Using command As New MySqlCommand("get_data", connection)
                command.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds, so the procedure may run for up to four minutes.
                command.CommandTimeout = 240

                command.Parameters.Add("@data_in", MySqlDbType.JSON).Value = JsonConvert.SerializeObject(request)

                Dim outputParameter As New MySqlParameter("@data_out", MySqlDbType.JSON) With {
                    .Direction = ParameterDirection.Output
                }
                command.Parameters.Add(outputParameter)

                ' The output parameter is filled only by this execution, so it must be read after
                ' this call.
                command.ExecuteNonQuery()

                ' A missing output raises an error instead of producing an empty result, so
                ' ExecuteLocalData never parses an absent value.
                If outputParameter.Value Is Nothing OrElse outputParameter.Value Is DBNull.Value Then
                    Throw New InvalidOperationException("Local procedure returned no result.")
                End If

                Return outputParameter.Value.ToString()
            End Using
        End Using
    End Function

End Module
