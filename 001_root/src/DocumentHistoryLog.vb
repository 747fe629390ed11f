' Records document history by inserting one row into the log_documents table through
' Zallavex_Module.Get_Data. Each public helper turns one kind of event into an operation label
' plus old, new and extra values, then passes them to Write. These events are column and client
' changes, items added or removed, archiving, printing, export and registration. Write checks that
' the document reaches a connection with a company. It then turns every value into
' invariant-culture text, cuts text columns to fixed widths, and reports missing context as a
' failed Data_Out instead of throwing.
Imports System.Globalization

Public Module DocumentHistoryLog

    ''' <summary>
    ''' The checks run in order: document, then its connection, then the company. The first missing
    ''' piece returns a failed Data_Out before any insert is built.
    ''' </summary>
    Public Function Write(ByVal Document As DocumentX, ByVal Operation As String, Optional ByVal OldValue As String = "", Optional ByVal NewValue As String = "", Optional ByVal Value As String = "") As Data_Out
        If Document Is Nothing Then
            Return Failed("нема документ за историја.")
        End If

        If Document.Parent_Documents Is Nothing OrElse Document.Parent_Documents.Parent_Connection Is Nothing Then
            Return Failed("документот нема конекција за историја.")
        End If

        Dim Connection As User_Connection = Document.Parent_Documents.Parent_Connection
        If Connection.Company Is Nothing Then
            Return Failed("конекцијата нема фирма за историја.")
        End If

        ' A connection without a user is still logged, with user_id 0.
        Dim UserId As Integer = If(Connection.User Is Nothing, 0, Connection.User.ID)

        Dim Insert As New Insert_Data With {
            .Database = Connection.Database,
            .Table = "log_documents",
            .List = New List(Of Insert_Pair)
        }

        ' NumberText turns a missing ID, UID or number into "0", so these columns are never empty.
        Insert.List.Add(New Insert_Pair("document_id", NumberText(Document.ID)))
        Insert.List.Add(New Insert_Pair("document_uid", NumberText(Document.UID)))
        Insert.List.Add(New Insert_Pair("document_number", NumberText(Document.Number)))
        ' Text columns are cut rather than rejected. The source table keeps at most 60 characters
        ' and the other text columns at most 45.
        Insert.List.Add(New Insert_Pair("source_table", Fit(SourceTable(Document), 60)))
        Insert.List.Add(New Insert_Pair("user_id", UserId.ToString(CultureInfo.InvariantCulture)))
        Insert.List.Add(New Insert_Pair("operation", Fit(SafeText(Operation), 45)))
        Insert.List.Add(New Insert_Pair("old_value", Fit(SafeText(OldValue), 45)))
        Insert.List.Add(New Insert_Pair("new_value", Fit(SafeText(NewValue), 45)))
        Insert.List.Add(New Insert_Pair("value", Fit(SafeText(Value), 45)))
        Insert.List.Add(New Insert_Pair("pc_name", Fit(Environment.MachineName, 45)))

        ' The Data_Out from the insert is returned unchanged, so the caller sees the server's
        ' success flag and message.
        Return Zallavex_Module.Get_Data(New Data_In(Connection.User, Operation_Type.Insert) With {
            .Insert_Data = Insert
        }, Connection.Server_Address)
    End Function

    ''' <summary>
    ''' The operation becomes "cc: " plus the column name and is cut to 45 characters. A column name
    ''' longer than 41 characters therefore loses its tail.
    ''' </summary>
    Public Function ChangeColumn(ByVal Document As DocumentX, ByVal ColumnName As String, ByVal OldValue As Object, ByVal NewValue As Object, Optional ByVal Value As Object = Nothing) As Data_Out
        Return Write(
            Document,
            "cc: " & SafeText(ColumnName),
            ToLogText(OldValue),
            ToLogText(NewValue),
            ToLogText(Value)
        )
    End Function

    Public Function ChangeClient(ByVal Document As DocumentX, ByVal OldClientId As Object, ByVal NewClientId As Object) As Data_Out
        Return Write(
            Document,
            "change client",
            ToLogText(OldClientId),
            ToLogText(NewClientId))
    End Function

    Public Function DeleteItem(ByVal Document As DocumentX, ByVal Item As DocumentXItem) As Data_Out
        If Item Is Nothing Then
            Return Failed("нема ставка за историја.")
        End If

        ' Quantity goes to old_value, sale price to new_value and the item name to value, with
        ' semicolons removed from the name.
        Return Write(Document, "di", ToLogText(Item.Quantity), ToLogText(Item.Price_Out), SafeText(Item.Name).Replace(";", ""))
    End Function

    Public Function AddItem(ByVal Document As DocumentX, ByVal Item As DocumentXItem) As Data_Out
        If Item Is Nothing Then
            Return Failed("нема ставка за историја.")
        End If

        Return Write(Document, "ai", ToLogText(Item.Quantity), ToLogText(Item.Price_Out), SafeText(Item.Name).Replace(";", ""))
    End Function

    Public Function AddToSale(ByVal Document As DocumentX, ByVal SaleDocument As DocumentX) As Data_Out
        If SaleDocument Is Nothing Then
            Return Failed("нема продажба за историја.")
        End If

        ' old_value stays empty, new_value holds the sale document's number and value holds its
        ' UID.
        Return Write(
            Document,
            "add to sale",
            "",
            NumberText(SaleDocument.Number),
            NumberText(SaleDocument.UID))
    End Function

    ''' <summary>
    ''' Goes through ChangeColumn, so the logged operation is "cc: archived".
    ''' </summary>
    Public Function Archive(ByVal Document As DocumentX, ByVal OldValue As Object, ByVal NewValue As Object) As Data_Out
        Return ChangeColumn(Document, "archived", OldValue, NewValue)
    End Function

    Public Function Registered(ByVal Document As DocumentX, Optional ByVal Details As String = "") As Data_Out
        Return Write(Document, "register document", "", NumberText(Document.Number), Details)
    End Function

    Public Function Deleted(ByVal Document As DocumentX, Optional ByVal Details As String = "") As Data_Out
        Return Write(Document, "delete document", "", "deleted", Details)
    End Function

    Public Function Printed(ByVal Document As DocumentX, ByVal Printer As String, Optional ByVal Details As String = "") As Data_Out
        Return Write(Document, "print document", "", SafeText(Printer), Details)
    End Function

    Public Function PdfExported(ByVal Document As DocumentX, ByVal FilePath As String, Optional ByVal Details As String = "") As Data_Out
        Return Write(Document, "export pdf", "", SafeText(FilePath), Details)
    End Function

    Public Function EInvoicePrepared(ByVal Document As DocumentX, Optional ByVal Details As String = "") As Data_Out
        Return Write(Document, "prepare e-invoice", "", "prepared", Details)
    End Function

    ''' <summary>
    ''' The result is the items table name with the company prefix added only when missing, then the
    ''' year suffix. For example, prefix "ab_" with table "items" gives "ab_items" plus the suffix.
    ''' "AB_items" is left as is because the prefix check ignores case. An empty table name yields
    ''' "" whatever the prefix.
    ''' </summary>
    Private Function SourceTable(ByVal Document As DocumentX) As String
        Dim items_table_name As String = If(Document.Parent_Documents Is Nothing, "", Document.Parent_Documents.Items_Table_Name)
        Dim prefix As String = If(Document.Parent_Documents Is Nothing OrElse Document.Parent_Documents.Parent_Connection Is Nothing OrElse Document.Parent_Documents.Parent_Connection.Company Is Nothing, "", Document.Parent_Documents.Parent_Connection.Company.Prefix)
        Dim year_sufix As String = Document.Year_Sufix
        If String.IsNullOrWhiteSpace(items_table_name) Then
            Return ""
        End If

        If Not String.IsNullOrWhiteSpace(prefix) AndAlso Not items_table_name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
            items_table_name = prefix & items_table_name
        End If

        Return items_table_name & year_sufix
    End Function

    Private Function NumberText(ByVal value As Integer?) As String
        Return (If(value, 0)).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Date is tested before IFormattable so dates get the fixed "yyyy-MM-dd HH:mm:ss" form instead
    ''' of a culture-dependent one. Booleans are logged as "1" or "0".
    ''' </summary>
    Private Function ToLogText(ByVal value As Object) As String
        If value Is Nothing Then
            Return ""
        End If

        If TypeOf value Is Date Then
            Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End If

        If TypeOf value Is Boolean Then
            Return If(CBool(value), "1", "0")
        End If

        If TypeOf value Is Boolean? Then
            Dim boolean_value As Boolean? = DirectCast(value, Boolean?)
            Return If(boolean_value.HasValue, If(boolean_value.Value, "1", "0"), "")
        End If

        ' Numbers are written with the invariant culture, so 1.5 is logged as "1.5" even where the
        ' local decimal separator is a comma.
        If TypeOf value Is IFormattable Then
            Return DirectCast(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        End If

        Return value.ToString()
    End Function

    Private Function SafeText(ByVal value As String) As String
        Return If(value, "")
    End Function

    ''' <summary>
    ''' Null becomes "" first. Longer text is cut to its first maxLength characters, so "abcdef"
    ''' with 4 gives "abcd".
    ''' </summary>
    Private Function Fit(ByVal value As String, ByVal maxLength As Integer) As String
        Dim safe_value As String = SafeText(value)
        Return If(safe_value.Length <= maxLength, safe_value, safe_value.Substring(0, maxLength))
    End Function

    ''' <summary>
    ''' Builds the failure result the public helpers return in place of throwing when the document,
    ''' item or connection context is missing.
    ''' </summary>
    Private Function Failed(ByVal message As String) As Data_Out
        Return New Data_Out With {
            .Success = False,
            .Message = message
        }
    End Function

End Module
