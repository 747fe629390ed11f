Imports System.Globalization
Imports MySql.Data.MySqlClient

Public Module Zallavex_Module

    ''' <summary>
    ''' Sends one request. It goes to the command server through XNetRootDataClient, unless a local
    ''' executor is installed or ROOT_LOCAL_MYSQL forces the local database: then LocalDataRoute
    ''' answers it, and a local failure comes back as a failed Data_Out like a transport error.
    ''' </summary>
    Public Function Get_Data(request As Data_In, serverAddress As String) As Data_Out
        If LocalOperationExecutor Is Nothing AndAlso ForcedLocalConnection() Is Nothing Then
            Return XNetRootDataClient.Send(request, serverAddress)
        End If

        Try
            Return ExecuteLocalData(request)
        Catch ex As Exception
            Return New Data_Out With {
                .Success = False,
                .Status = Get_Data_Result_Status.Error,
                .Message = ex.GetBaseException().Message
            }
        End Try
    End Function

    ''' <summary>
    ''' Signs in at the command server: the result carries the user and the user's company connections.
    ''' </summary>
    Public Function Login(username As String, password As String) As Data_Out_Login
        Return XNetRootDataClient.SendLogin(username, password)
    End Function

    ''' <summary>
    ''' The date alone, in the form MySQL reads inside a quoted literal, e.g. 2024-03-09.
    ''' </summary>
    Public Function DateToSql(d As Date) As String
        Return d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Asks the server for the next document number of the table, reserving count numbers.
    ''' Throws when the server fails or returns no number.
    ''' </summary>
    Public Function GetNextNumber(connection As User_Connection, table As String, count As Integer) As Integer
        Dim result = Get_Data(New Data_In(connection.User, Operation_Type.Get_Number) With {
            .Get_Number_Data = New Get_Number_Data_In With {
                .Database = connection.Database,
                .Document_Name = table,
                .Count = count
            }
        }, connection.Server_Address)
        If result Is Nothing OrElse Not result.Success Then Throw New InvalidOperationException(If(result?.Message, "Серверот не врати следен број."))
        If result.Get_Number_Result Is Nothing Then Throw New InvalidOperationException("Серверот не врати следен број.")
        Return result.Get_Number_Result.Number
    End Function

    ''' <summary>
    ''' Nothing unless ROOT_LOCAL_MYSQL holds a MySQL connection string. When it does, every direct
    ''' connection goes to that server, with the database set to the one asked for.
    ''' </summary>
    Public Function GetForcedLocalDatabaseConnectionString(database As String) As String
        Dim configured = ForcedLocalConnection()
        If configured Is Nothing Then Return Nothing

        Dim builder As New MySqlConnectionStringBuilder(configured)
        If Not String.IsNullOrWhiteSpace(database) Then builder.Database = database.Trim()
        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' Read on every call, like XNET_API_ENDPOINT; blank counts as not set.
    ''' </summary>
    Private Function ForcedLocalConnection() As String
        Dim configured = Environment.GetEnvironmentVariable("ROOT_LOCAL_MYSQL")
        If String.IsNullOrWhiteSpace(configured) Then Return Nothing
        Return configured.Trim()
    End Function

End Module
