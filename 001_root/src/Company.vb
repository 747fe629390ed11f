' Represents one company and does its data work: it holds the profile fields, maps the key/value
' rows of System_Settings onto those fields, and builds the company's table names from Prefix plus
' an optional year. Reads go through Parent_Connection.Get_Records and return JSON, which is
' parsed into DataTables or typed lists. Writes are either server requests sent through Get_Data
' (insert, update, delete, create table, register document) or raw SQL run directly on MySQL by
' RunQuery and GetRecords. Solved_Exception turns a "table doesn't exist" error into a SolveTable
' call, which asks the server to create the table from its base template; the caller then repeats
' its request. One of the two binding constructors, or an assigned Parent_Connection, is needed
' before the data methods are used.
Imports Newtonsoft.Json

Public Class Company
    Public Property Parent_Connection As User_Connection
    Public Property ID As Integer
    Public Property Login_Type As New Login_Info
    Public Property Internal_ID As Integer
    Public Property Short_Name As String
    Public Property Whole_Name As String
    Public Property GUID As String
    Public Property Server_Address As String
    Public Property Database As String
    Public Property Local_IP As String
    Public Property Hetz As String
    ''' <summary>
    ''' Table-name prefix put in front of every company table this class names. The internal-company
    ''' constructor sets it to "zz_", the seven-digit ID and an underscore, so ID 42 gives
    ''' "zz_0000042_"; ExtractBaseTableName strips exactly that 11-character form. The other
    ''' constructors leave it Nothing, and Nothing concatenates as an empty string, so their table
    ''' names carry no prefix.
    ''' </summary>
    Property Prefix As String
    ''' <summary>
    ''' When True, Warrant_Table and Warrant_Items_Table add "_" and the year, so each year gets its
    ''' own pair of warrant tables. When False, one pair holds every year, which is why
    ''' Get_Max_Warrant_Number also filters by date.
    ''' </summary>
    Property Use_Warrant_Year_Suffix As Boolean
    Public Property Clients As Clients
    Public Property VATNumber As String
    Public Property Address As String
    Public Property City As String
    Public Property Country As String
    Public Property Phone As String
    Public Property EMail As String
    Public Property Description As String
    Public Property Website As String
    Public Property Image_Data As String
    Public Property Description0 As String
    Public Property Staff As Staff
    Public Property Expire_Date As Date?
    Public Property Connection_Type As Int16?
    Public Property System_Settings As System_Settings
    Property Predominant_Activity As String
    Property Predominant_Activity_Number As String
    Property Headquarters As String
    Property Number As String
    Property Inhabited_Place As String
    Property Base As String
    Public Property Auto_Show_Last_5 As Boolean
    Public Property Accountant_Plan As Accountant_Plan
    Public Property Warrants As Warrants
    Public Property Bank_Accounts As Bank_Accounts
    Public Property Articles As Articles
    Public Property ArticlesGroups As ArticlesGroups
    Public Property Warehouses As Warehouses
    Public Property Fixed_Assets As Fixed_Assets
    Public Property Residents As Residents
    Property Postal_Code As String
    Public Property Act_of_Incorporation As String
    Public Property Act_of_Incorporation_Date As Date
    Public Property Business_Number As String
    Public Property Date_Of_Establishment As Date
    Public Property Organizational_Form As String
    Public Property Basic_Capital As Integer
    Public Property PID As String
    Public Property Tax_Number As String
    Public Property Slogan_1 As String
    Public Property Slogan_2 As String
    Public Property Tax_Obligated As Boolean
    ''' <summary>
    ''' Starts at 1 and is replaced only when a warehouse_type setting is present; CInt throws on a
    ''' non-numeric value.
    ''' </summary>
    Public Property Warehouse_Type As Integer = 1
    ''' <summary>
    ''' Starts True, so a company with no trade_* settings counts as retail-only when
    ''' GetWarehouseTradeMode falls back on these flags.
    ''' </summary>
    Public Property Trade_Retail As Boolean = True
    Public Property Trade_Wholesale As Boolean
    Public Property Trade_Services As Boolean
    ''' <summary>
    ''' Register_Magmat_Incoming uses this when its caller gives no legal record type;
    ''' LoadSystemSettings replaces it only with PLT or METG.
    ''' </summary>
    Public Property Default_Legal_Record_Type As String = "PLT"
    ''' <summary>
    ''' Per-warehouse trade mode overrides, keyed by warehouse ID and holding only RETAIL, WHOLESALE
    ''' or BOTH. LoadSystemSettings fills it from keys of the form warehouse_trade_mode_&lt;id&gt;,
    ''' and GetWarehouseTradeMode checks it before the company-wide flags.
    ''' </summary>
    Public Property Warehouse_Trade_Modes As New Dictionary(Of Integer, String)
    Property Type_of_Obligation As Integer
    Property Type_of_Obligator_for_Settlement As Integer
    Property SifraVidObvrska As String
    Property SifraVidObvrznik As String
    Property Telephone_Calling_Number As String
    Property Fax As String
    Property Salary_Type As Integer
    Property Municipality_Designation As String
    Property Title As String
    Public Property Disable_Gray As String
    Public Property Official_Link As String
    Public Property Status As String
    Public Property Contact As String
    Public Property Contact_Phone As String
    Public Property Country_Code As CountryCode
    Property Invoice_Expire_Days As Integer
    Property Map_W As Decimal
    Property Map_E As Decimal
    Property Web_Site As String
    Public Property Allow_Users_To_Check_Cash As Boolean
    Public Property Use_Strict As Boolean
    Public Property Allow_Minus_Quantity As Boolean
    Public Property Plan_Type As Account_Plan_Type
    Public Property SourceType As DataSourceType
    Public Property Use_Foreign_Currencies As Boolean
    Public Property Is_Default_Fiscal As Boolean
    Public Property Have_Production As Boolean
    Public Property Confirmed As Boolean
    ''' <summary>
    ''' Decides whose Accountant_Plan the warrant-item loaders search to attach a Konto: the parent
    ''' accountant's plan when set to Accountant, otherwise this company's own plan.
    ''' </summary>
    Public Property Konten_Plan_Source As Konten_Plan_Source
    Public Property Accountent_Connected As Boolean
    Public Property Warrant_Locked_Ignore As Boolean
    Public Property Articles_Public_Server As String
    Public Property Zaverki As Boolean
    Public Property Student As Boolean
    Public Property Invalid As Boolean
    Public Property Strict_Prices As Boolean
    Public Property Same_Day_Returning As Boolean
    Public Property Default_Bus_Type
    Public Property Ticket_Type As Integer
    Public Property Biletar_Can_Add_Buss As Boolean
    Public Property Max_Days_In_Advance As Int16
    Public Property FiscalPort As String
    Public Property Disable_Fiscal As Boolean
    Public Property Disable_Invoice As Boolean
    Public Property Currencies As Currencies
    ''' <summary>
    ''' Accountant this company belongs to. When its connection exists, BuildDirectConnectionString
    ''' and SolveTable use that connection instead of Parent_Connection; for internal companies,
    ''' Settings_Connection does the same.
    ''' </summary>
    Public ParentAccountent As Accountant
    Public Settings As System_Settings
    Public Property MPIN_Calculation As MpinCalculation
    ''' <summary>
    ''' Leaves the company unbound: no connection, no settings read and no Prefix. Methods that
    ''' dereference Parent_Connection fail until it is assigned.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Binds to an existing connection and registers this instance as the connection's Company;
    ''' Create_Invoice_Document later relies on that link to reach Solved_Exception. ID is still 0
    ''' when LoadSystemSettings runs here, so only keys without a " / ID" suffix are mapped.
    ''' </summary>
    Public Sub New(Accountant As Accountant, Connection As User_Connection)
        Me.ParentAccountent = Accountant
        Me.Parent_Connection = Connection
        Me.Parent_Connection.Company = Me
        Me.System_Settings = New System_Settings(Parent_Connection)
        Me.System_Settings.Read()
        Database = Connection.Database
        LoadSystemSettings()
    End Sub
    ''' <summary>
    ''' Builds an internal company under an accountant. It copies the accountant connection's
    ''' identity, database and server into a new User_Connection that points back to this instance,
    ''' and it takes the supplied settings instead of reading them. ID is assigned before
    ''' LoadSystemSettings, so only keys ending in " / &lt;Row_ID&gt;" are mapped. Prefix is
    ''' assigned afterwards, which is fine because the settings mapping does not use it.
    ''' </summary>
    Public Sub New(Accountant As Accountant, Settings As System_Settings, InternalID As Integer, Row_ID As Integer)
        Me.ParentAccountent = Accountant
        Me.Parent_Connection = New User_Connection With {
            .ID = Accountant.Parent_Connection.ID,
            .Internal_ID = InternalID,
            .Company_Row_ID = Accountant.Parent_Connection.Company_Row_ID,
            .Company_ID = Accountant.Parent_Connection.Company_ID,
            .Company = Me,
            .User = Accountant.Parent_Connection.User,
            .Connection_Type = Accountant.Parent_Connection.Connection_Type,
            .Database = Accountant.Parent_Connection.Database,
            .Server_Address = Accountant.Parent_Connection.Server_Address,
            .User_ID = Accountant.Parent_Connection.User_ID,
            .Address = Accountant.Parent_Connection.Address,
            .Archived = Accountant.Parent_Connection.Archived,
            .City = Accountant.Parent_Connection.City
        }
        ' The settings object is shared with the caller, not read from the database here.
        Me.System_Settings = Settings
        Me.Internal_ID = InternalID
        Me.ID = Row_ID
        Me.Database = Accountant.Parent_Connection.Database
        LoadSystemSettings()
        ' Setting IsInternal is what makes Settings_Connection send this company's settings reads
        ' and writes through the accountant's connection.
        Me.Login_Type.XX = Me
        Me.Login_Type.IsInternal = True
        ' The "0000000" format pads to seven digits: Row_ID 42 gives "zz_0000042_", and Row_ID
        ' 1234567 gives "zz_1234567_". An ID above 9999999 would produce more than seven digits,
        ' and ExtractBaseTableName's 11-character prefix test would no longer match.
        Me.Prefix = "zz_" & Me.ID.ToString("0000000") & "_"
    End Sub
    ''' <summary>
    ''' With Prefix "zz_0000042_", year 2024 and the suffix flag on, the result is
    ''' "zz_0000042_warrants_2024"; with the flag off it is "zz_0000042_warrants" for every year.
    ''' InvariantCulture keeps the year as plain digits.
    ''' </summary>
    Public Function Warrant_Table(year As Integer) As String
        Return Prefix & "warrants" & If(Use_Warrant_Year_Suffix, "_" & year.ToString(Globalization.CultureInfo.InvariantCulture), "")
    End Function
    ''' <summary>
    ''' Same rule as Warrant_Table, so the header table and the items table for a year always share
    ''' the prefix and suffix; "zz_0000042_warrant_items_2024" pairs with
    ''' "zz_0000042_warrants_2024".
    ''' </summary>
    Public Function Warrant_Items_Table(year As Integer) As String
        Return Prefix & "warrant_items" & If(Use_Warrant_Year_Suffix, "_" & year.ToString(Globalization.CultureInfo.InvariantCulture), "")
    End Function
    ''' <summary>
    ''' Runs a SELECT directly on MySQL, bypassing the server request path. The adapter opens and
    ''' closes the connection itself, so no explicit Open is needed. An empty SQL string and any
    ''' failure both return Nothing, while a query with no rows returns an empty DataTable, so
    ''' callers must test for Nothing separately.
    ''' </summary>
    Function GetRecords(SQL As String) As DataTable
        If SQL = "" Then Return Nothing
        ' Allows one retry only, and only after Solved_Exception has created the missing table. A
        ' second failure, or any other error, falls through to Return Nothing.
        Dim retry = False
Retry_Get_Records:
        Try
            Dim dt As New DataTable
            Using ms_con As New MySql.Data.MySqlClient.MySqlConnection(BuildDirectConnectionString())
                Using ms_da As New MySql.Data.MySqlClient.MySqlDataAdapter(SQL, ms_con)
                    ms_da.Fill(dt)
                End Using
            End Using
            Return dt
        Catch ex As Exception
            If Not retry AndAlso Solved_Exception(ex) Then
                retry = True
                ' Jumping back into the Try builds a new DataTable and a new connection, so
                ' nothing from the failed attempt is reused.
                GoTo Retry_Get_Records
            End If
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' A missing table is created and the statement retried once; any other failure, or a second
    ''' one, is thrown to the caller. The local write route is told the target database before
    ''' any connection is opened.
    ''' </summary>
    Public Sub RunQuery(SQL As String, Optional FixServer As String = "", Optional FixDatabase As String = "")
        ' A blank statement returns before the local write route is notified, so no write demand
        ' is recorded for it.
        If String.IsNullOrWhiteSpace(SQL) Then Exit Sub

        LocalDataRoute.DemandLocalDirectWrite(
            If(
                String.IsNullOrWhiteSpace(FixDatabase),
                Me.Parent_Connection.Database,
                FixDatabase
            ),
            SQL
        )

        Dim retry = False

Retry_Run_Query:
        Try
            Using ms_con As New MySql.Data.MySqlClient.MySqlConnection(BuildDirectConnectionString(FixServer, FixDatabase))
                ' ExecuteNonQuery needs an open connection, unlike the adapter Fill in GetRecords,
                ' which opens its own.
                ms_con.Open()
                Using ms_cmd As New MySql.Data.MySqlClient.MySqlCommand(SQL, ms_con)
                    ms_cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            If Not retry AndAlso Solved_Exception(ex) Then
                retry = True
                GoTo Retry_Run_Query
            End If
            ' A bare Throw rethrows the original exception with its stack trace. It is reached on
            ' any error that Solved_Exception does not fix, and on any failure during the retry.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Builds the direct MySQL connection string from a connection's AccountSQL. A non-blank
    ''' fixServer replaces the host unless it parses as a Boolean, so "True" or "false" leaves the
    ''' host unchanged. A non-blank fixDatabase replaces the database. Otherwise an empty database
    ''' in AccountSQL is filled from the connection's Database. Last,
    ''' GetForcedLocalDatabaseConnectionString can replace the whole string for the chosen database,
    ''' and in that case fixServer has no effect.
    ''' </summary>
    Private Function BuildDirectConnectionString(Optional fixServer As String = "", Optional fixDatabase As String = "") As String
        Dim connection = Me.Parent_Connection
        ' The accountant's connection wins whenever it exists, even for a company built with its
        ' own connection.
        If Me.ParentAccountent?.Parent_Connection IsNot Nothing Then connection = Me.ParentAccountent.Parent_Connection
        ' With no connection at all this throws. GetRecords catches the exception and returns
        ' Nothing; RunQuery rethrows it.
        If connection Is Nothing Then Throw New InvalidOperationException("Нема активна конекција со база на податоци.")

        ' The builder parses AccountSQL, so a malformed connection string throws here before any
        ' server or database override is applied.
        Dim builder As New MySql.Data.MySqlClient.MySqlConnectionStringBuilder(connection.AccountSQL)
        Dim explicitHost As Boolean
        If Not String.IsNullOrWhiteSpace(fixServer) AndAlso Not Boolean.TryParse(fixServer, explicitHost) Then builder.Server = fixServer.Trim()
        If Not String.IsNullOrWhiteSpace(fixDatabase) Then
            builder.Database = fixDatabase.Trim()
        ElseIf String.IsNullOrWhiteSpace(builder.Database) AndAlso Not String.IsNullOrWhiteSpace(connection.Database) Then
            builder.Database = connection.Database
        End If
        ' Checked after the database has been settled, so the forced local string is looked up by
        ' the database the statement would actually use.
        Dim forcedLocal = GetForcedLocalDatabaseConnectionString(builder.Database)
        If forcedLocal IsNot Nothing Then Return forcedLocal
        Return builder.ConnectionString
    End Function
    ''' <summary>
    ''' Only a message containing both "Table" (case-sensitive) and "doesn't exist" qualifies. It
    ''' returns True only when a table name could be pulled out and SolveTable reports success; True
    ''' tells the caller to repeat its request. The table is created as a side effect, even when it
    ''' is called inside an exception filter.
    ''' </summary>
    Function Solved_Exception(Ex As Exception) As Boolean
        If Ex.Message.Contains("Table") AndAlso Ex.Message.Contains("doesn't exist") Then
            Dim MissingTableName = ExtractMissingTableName(Ex.Message)
            If MissingTableName <> "" AndAlso SolveTable(MissingTableName) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Extracts the missing table name from MySQL error message
    ''' </summary>
    Private Function ExtractMissingTableName(message As String) As String
        ' Returning "" makes Solved_Exception answer False, so the caller does not retry.
        If String.IsNullOrWhiteSpace(message) Then Return ""

        ' Pattern 1: "Table 'DATABASE.TABLE_NAME' doesn't exist"
        Dim idx = message.IndexOf("Table '", StringComparison.OrdinalIgnoreCase)
        ' For "Table 'acc.zz_0000042_sales_2024' doesn't exist", idx moves past the opening quote,
        ' endIdx stops at the next quote, and the result is "acc.zz_0000042_sales_2024", database
        ' part included. SolveTable splits it later.
        If idx >= 0 Then
            idx += "Table '".Length
            Dim endIdx = message.IndexOf("'"c, idx)
            ' Empty quotes ('') fail this test and fall through to the second pattern.
            If endIdx > idx Then
                Return message.Substring(idx, endIdx - idx)
            End If
        End If

        ' Pattern 2: Look for table name after common prefixes
        Dim cleaned = message.Replace("Database error: ", "").Replace("Error 1146: ", "")

        Dim tableEndIdx = cleaned.IndexOf("' doesn't exist", StringComparison.OrdinalIgnoreCase)
        If tableEndIdx > 0 Then
            cleaned = cleaned.Substring(0, tableEndIdx)
        End If

        Dim sqlIdx = cleaned.IndexOf("| SQL:", StringComparison.OrdinalIgnoreCase)
        If sqlIdx > 0 Then
            cleaned = cleaned.Substring(0, sqlIdx)
        End If

        Return cleaned.Trim().Trim("'"c)
    End Function
    ''' <summary>
    ''' Creates a missing table by asking the server to copy the structure of its base template. The
    ''' name is split into database, template (base) name and target name. If the base table has an
    ''' items table in GetItemsTableName's map, the items table is created too, and the target name
    ''' is recorded once as an internal setting. The result is the success of the last request made,
    ''' and every failure path returns False rather than throwing.
    ''' </summary>
    Public Function SolveTable(Source As String) As Boolean
        ' Determine which connection to use for querying the source table
        Dim sourceConnection As User_Connection = If(ParentAccountent IsNot Nothing, ParentAccountent.Parent_Connection, Parent_Connection)
        ' Without a connection nothing can be created, so the caller gets False and does not
        ' retry.
        If sourceConnection Is Nothing Then Return False

        ' Parse table name - handle both "database.table" and "table" formats
        Dim parsedDatabase As String = ""
        Dim parsedSourceTable As String = ""

        Dim parsedTarget As String = ""
        Dim parsedTargetItems As String = ""
        Dim parsedSourceItems As String = ""

        ' Parse the table name into components
        ParseTableName(Source, parsedDatabase, parsedSourceTable, parsedTarget, parsedTargetItems, parsedSourceItems)

        ' ParseTableName already fills the database with Me.Database when the name has no dot, so
        ' the connection's database is used only when that is blank too.
        Dim _Database = If(String.IsNullOrWhiteSpace(parsedDatabase), sourceConnection.Database, parsedDatabase)
        Dim User = sourceConnection.User
        ' The server requests are sent as this user, so without one the table cannot be created.
        If User Is Nothing Then Return False

        ' For "acc.zz_0000042_sales_2024" this sends Database "acc", Source_Table "sales" and
        ' Target_Table "zz_0000042_sales_2024", so the new table takes the structure of the
        ' unprefixed, year-free template.
        Dim Create_Table = New Create_Table_Data() With {.Database = _Database, .Source_Table = parsedSourceTable, .Target_Table = parsedTarget}
        Dim Result1 = Get_Data(New Data_In(User, Operation_Type.Create_Table) With {.Create_Table_Data = Create_Table}, sourceConnection.Server_Address)

        If Not Result1.Success Then
            Return False
        End If

        ' Runs only for mapped base names. For the sales example, the second request copies
        ' "sale_items" into "zz_0000042_sale_items_2024", so a document table never gets created
        ' without its items table.
        If parsedTargetItems <> "" AndAlso parsedSourceItems <> "" Then
            Dim Create_Table2 = New Create_Table_Data() With {.Database = _Database, .Source_Table = parsedSourceItems, .Target_Table = parsedTargetItems}
            Dim Result2 = Get_Data(New Data_In(User, Operation_Type.Create_Table) With {.Create_Table_Data = Create_Table2}, sourceConnection.Server_Address)

            If Not Result2.Success Then
                Return False
            End If

            ' The marker uses the full target table name as key and "1" as value, and is written
            ' only when no my_settings row has that key. A duplicate-key error on key0_UNIQUE that
            ' names this table is swallowed, so a concurrent insert of the same marker does not
            ' count as a failure.
            If ReadInternalSettingId(parsedTarget) = 0 Then
                Try
                    Save_Internal_Settings(parsedTarget, 1)
                Catch ex As Exception When ex.Message.Contains("Duplicate entry") AndAlso ex.Message.Contains("key0_UNIQUE") AndAlso ex.Message.Contains(parsedTarget)
                End Try
            End If
            Return Result2.Success
        End If

        Return Result1.Success
    End Function

    ''' <summary>
    ''' Exactly one dot means "database.table". No dot, or more than one, makes the whole string the
    ''' table name and uses Me.Database; "a.b.c" becomes table "a.b.c". The target name keeps the
    ''' prefix and year, and the source name is the stripped base. Both items names come from
    ''' GetItemsTableName and stay empty when the base is not mapped.
    ''' </summary>
    Public Sub ParseTableName(source As String, ByRef baseName As String, ByRef sourceTable As String, ByRef targetTable As String, ByRef targetItemsTable As String, Optional ByRef sourceItemsTable As String = Nothing)
        Dim partList As New List(Of String) : partList.AddRange(source.Split("."c))
        Dim tbl_name As String = ""

        If partList.Count = 2 Then
            baseName = partList(0)
            tbl_name = partList(1)
        Else
            baseName = Me.Database
            tbl_name = source
        End If

        targetTable = tbl_name
        sourceTable = ExtractBaseTableName(tbl_name)

        ' Determine the items table
        Dim itemsInfo = GetItemsTableName(tbl_name, sourceTable)
        targetItemsTable = itemsInfo.TargetItemsTable
        sourceItemsTable = itemsInfo.SourceItemsTable
    End Sub

    ''' <summary>
    ''' Contains the target items table name and the source items table name for a given base table.
    ''' </summary>
    Public Class ItemsTableInfo
        ''' <summary>
        ''' Empty strings mean no items table. SolveTable creates an items table only when both
        ''' names are non-empty.
        ''' </summary>
        Public Property TargetItemsTable As String = ""
        Public Property SourceItemsTable As String = ""
    End Class

    ''' <summary>
    ''' Determines the items table name for a given table.
    ''' Returns both the target (company-prefixed) and source (original) items table names.
    ''' </summary>
    Public Function GetItemsTableName(tablePart As String, baseTableName As String) As ItemsTableInfo
        ' The base name must match a map key exactly. The target items name replaces the base name
        ' inside the full table name, so any prefix and suffixes are kept:
        ' "zz_0000042_outgoing_invoices_advance_2024" with base "outgoing_invoices" gives
        ' "zz_0000042_outgoing_invoice_items_advance_2024". The source items name is the bare
        ' mapped value.
        Dim result As New ItemsTableInfo()
        ' Map base table names to their items table names
        Dim tableMapping As New Dictionary(Of String, String) From {
            {"outgoing_invoices", "outgoing_invoice_items"},
            {"incoming_invoices", "incoming_invoice_items"},
            {"sales", "sale_items"},
            {"purchases", "purchase_items"},
            {"credit_notes", "credit_note_items"},
            {"debit_notes", "debit_note_items"},
            {"quotations", "quotation_items"},
            {"orders", "order_items"},
            {"delivery_notes", "delivery_note_items"},
            {"stock_movements", "stock_movement_items"},
            {"inventory_counts", "inventory_count_items"},
            {"bank_statements", "bank_statement_items"}
        }

        For Each mapping In tableMapping
            If baseTableName = mapping.Key Then
                result.TargetItemsTable = tablePart.Replace(baseTableName, mapping.Value)
                result.SourceItemsTable = mapping.Value
                Return result
            End If
        Next
        ' An unmapped base, such as "warrants", gives the empty pair, and SolveTable then creates
        ' only the single table.
        Return result
    End Function

    ''' <summary>
    ''' Extract base table name by removing prefix (zz_xxxxx_), suffix (_2024), and year-month (_YYYY_MM).
    ''' </summary>
    Public Function ExtractBaseTableName(tableName As String) As String
        ' The steps run in a fixed order. For "zz_0000042_outgoing_invoices_advance_2024": the
        ' prefix goes, giving "outgoing_invoices_advance_2024"; "_2024" goes, giving
        ' "outgoing_invoices_advance"; the year-month and bare-year tests do not match; "_advance"
        ' is removed, leaving "outgoing_invoices". Names that match no rule come back unchanged.
        Dim result As String = tableName
        Dim original As String = tableName

        ' Remove prefix if present (zz_xxxxx_ where xxxxx is 7 digits)
        ' Using original for consistent length calculations
        If original.StartsWith("zz_") AndAlso original.Length >= 11 AndAlso IsNumeric(original.Substring(3, 7)) AndAlso original.Length > 11 AndAlso original(10) = "_"c Then
            result = original.Substring(11)  ' Skip "zz_xxxxxxx_" (11 chars)
        End If

        ' Remove year suffix if present (_YYYY at end) - handle first
        ' Using length to check pattern before accessing
        If result.Length >= 5 AndAlso result.Substring(result.Length - 5, 1) = "_" AndAlso IsNumeric(result.Substring(result.Length - 4)) Then
            result = result.Substring(0, result.Length - 5)  ' Remove "_YYYY"
        End If

        ' Remove year-month suffix if present (_YYYY_MM at end) - handle after year removal
        ' Using length checks for safe string operations
        If result.Length >= 8 AndAlso result.Substring(result.Length - 8, 1) = "_" AndAlso result.Length >= 8 Then
            Dim possibleYearPart As String = result.Substring(result.Length - 7, 4) ' Get YYYY
            Dim possibleMonthPart As String = result.Substring(result.Length - 2, 2) ' Get MM
            ' Check if YYYY is numeric, there's an underscore, and MM is numeric
            If IsNumeric(possibleYearPart) AndAlso result.Substring(result.Length - 3, 1) = "_" AndAlso IsNumeric(possibleMonthPart) Then
                Dim monthValue As Integer = CInt(possibleMonthPart)
                If monthValue >= 1 AndAlso monthValue <= 12 Then
                    result = result.Substring(0, result.Length - 8)  ' Remove "_YYYY_MM"
                End If
            End If
        End If

        ' Catches a year written with no underscore, such as "sales2024", giving "sales". Four
        ' digits outside 1900 to 2100, such as "batch0001", are kept.
        If result.Length >= 4 AndAlso IsNumeric(result.Substring(result.Length - 4)) Then
            Dim possibleYear As Integer = CInt(result.Substring(result.Length - 4))
            ' Only treat as year if it's within a reasonable range (1900-2100)
            If possibleYear >= 1900 AndAlso possibleYear <= 2100 Then
                result = result.Substring(0, result.Length - 4)  ' Remove "YYYY"
            End If
        End If

        ' These replacements remove the markers anywhere in the name, not only at the end, so
        ' "outgoing_invoices_cash" becomes "outgoing_invoices" and can be found in
        ' GetItemsTableName's map.
        result = result.Replace("_advance", "")
        result = result.Replace("_proform", "")
        result = result.Replace("_cash", "")
        Return result
    End Function
    ''' <summary>
    ''' Sends a Delete request for the listed tables in Parent_Connection's database, passing ID and
    ''' UID through unchanged. Only the success flag comes back; the server's message is discarded.
    ''' </summary>
    Public Function Delete_Row(Tables As List(Of String), ID As Integer?, UID As Integer?) As Boolean
        Dim Delete_Data = New Delete_Data With {
            .Database = Parent_Connection.Database,
            .Tables = Tables,
            .ID = ID,
            .UID = UID
        }
        Dim rezult = Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Delete) With {
            .Delete_Data = Delete_Data
        }, Parent_Connection.Server_Address)
        Return rezult.Success
    End Function
    ''' <summary>
    ''' Sends one Update request that carries the same columns and row keys for every listed table,
    ''' in Parent_Connection's database. The full Data_Out is returned, so callers can show the
    ''' server's message.
    ''' </summary>
    Public Function Update_Tables(Tables As List(Of String), ID As Integer?, UID As Integer?, Columns As List(Of Insert_Pair)) As Data_Out
        Dim Update_Data = New Update_Data With {
            .Database = Parent_Connection.Database,
            .Tables = Tables,
            .ID = ID,
            .UID = UID,
            .Columns = Columns
        }
        Dim rezult = Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Update) With {
            .Update_Data = Update_Data
        }, Parent_Connection.Server_Address)
        Return rezult
    End Function
    ''' <summary>
    ''' Invalid input returns a failed Data_Out instead of throwing, and an unchanged number
    ''' succeeds without a request. Year 0 means the current year, so a warrant from another year
    ''' needs its year passed, or the wrong tables are targeted when the year suffix is on. The new
    ''' number is written to the "number" column of both the header and the items tables, with rows
    ''' selected by UID.
    ''' </summary>
    Public Function Change_Warrant_Number(UID As Integer, OldNumber As Integer, NewNumber As Integer, Optional Year As Integer = 0) As Data_Out
        If UID <= 0 Then Return New Data_Out With {.Success = False, .Message = "Invalid warrant UID."}
        If NewNumber <= 0 Then Return New Data_Out With {.Success = False, .Message = "Invalid warrant number."}
        If OldNumber = NewNumber Then Return New Data_Out With {.Success = True, .Message = "Warrant number is unchanged."}

        Dim Columns = New List(Of Insert_Pair) From {New Insert_Pair("number", NewNumber)}
        If Year <= 0 Then Year = DateTime.Today.Year
        ' For UID 7, NewNumber 15, Year 2024 and Prefix "zz_0000042_" with the suffix on, both
        ' zz_0000042_warrants_2024 and zz_0000042_warrant_items_2024 get number = 15.
        Return Update_Tables(New List(Of String) From {Warrant_Table(Year), Warrant_Items_Table(Year)}, Nothing, UID, Columns)
    End Function
    ''' <summary>
    ''' The checks run in order: a valid UID, a year from 1900 on, the same year for old and new
    ''' date, then an unchanged calendar day, which succeeds without a request (.Date ignores the
    ''' time). warrant_date is rewritten in both the header and the items table.
    ''' </summary>
    Public Function Change_Warrant_Date(UID As Integer, OldDate As Date, NewDate As Date) As Data_Out
        If UID <= 0 Then Return New Data_Out With {.Success = False, .Message = "Invalid warrant UID."}
        If NewDate.Year < 1900 Then Return New Data_Out With {.Success = False, .Message = "Invalid warrant date."}
        ' The tables are chosen from the old year, so a move into another year would leave the row
        ' in the old year's table; the change is refused instead.
        If OldDate.Year <> NewDate.Year Then Return New Data_Out With {.Success = False, .Message = "Датумот мора да остане во истата година."}
        If OldDate.Date = NewDate.Date Then Return New Data_Out With {.Success = True, .Message = "Warrant date is unchanged."}

        Dim Columns = New List(Of Insert_Pair) From {New Insert_Pair("warrant_date", DateToSql(NewDate))}
        Return Update_Tables(New List(Of String) From {Warrant_Table(OldDate.Year), Warrant_Items_Table(OldDate.Year)}, Nothing, UID, Columns)
    End Function
    ''' <summary>
    ''' A positive integer saved under the key "&lt;Prefix&gt;&lt;year&gt; / warrant" wins. If there
    ''' is none, or it is not a positive integer, the result is the year's highest warrant number
    ''' plus one, so a year with highest number 37 gives 38. Reading does not advance the stored
    ''' value, so two reads return the same number. The key lookup ignores the section column.
    ''' </summary>
    Public Function Get_Warrant_Next_Ordinal_Number(year As Integer) As Integer
        ' Years outside 1900 to 2100 throw, unlike the Set overload below, which returns a failed
        ' Data_Out.
        If year < 1900 OrElse year > 2100 Then Throw New ArgumentOutOfRangeException(NameOf(year))

        Dim key = WarrantOrdinalNumberKey(year)
        Dim rows = Parent_Connection.Get_Records("my_settings", $"`key0` = '{EscapeSql(key)}'",, "1")
        If Not String.IsNullOrWhiteSpace(rows) Then
            Dim dt = JsonConvert.DeserializeObject(Of DataTable)(rows)
            Dim saved As Integer
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Integer.TryParse(dt.Rows(0)("value").ToString(), saved) AndAlso saved > 0 Then
                Return saved
            End If
        End If

        Return Get_Max_Warrant_Number(year) + 1
    End Function
    ''' <summary>
    ''' Invalid arguments and save exceptions both come back as a failed Data_Out, so callers never
    ''' get an exception from this method.
    ''' </summary>
    Public Function Set_Warrant_Next_Ordinal_Number(year As Integer, nextNumber As Integer) As Data_Out
        If year < 1900 OrElse year > 2100 Then Return New Data_Out With {.Success = False, .Message = "Invalid warrant year."}
        If nextNumber <= 0 Then Return New Data_Out With {.Success = False, .Message = "Invalid warrant number."}

        Try
            SaveSettings(WarrantOrdinalNumberKey(year), nextNumber.ToString())
            Return New Data_Out With {.Success = True, .Message = "Следниот број на налог е променет."}
        Catch ex As Exception
            Return New Data_Out With {.Success = False, .Message = ex.Message}
        End Try
    End Function
    ''' <summary>
    ''' Resets the current year's counter to the highest existing number plus one, replacing any
    ''' value set by hand. Failures, including a failed read of the maximum, become a failed
    ''' Data_Out.
    ''' </summary>
    Public Function Set_Warrant_Next_Ordinal_Number() As Data_Out
        Dim year = DateTime.Today.Year
        Try
            Dim nextNumber = Get_Max_Warrant_Number(year) + 1
            Return Set_Warrant_Next_Ordinal_Number(year, nextNumber)
        Catch ex As Exception
            Return New Data_Out With {.Success = False, .Message = ex.Message}
        End Try
    End Function
    ''' <summary>
    ''' With Prefix "zz_0000042_" and year 2024 the key is "zz_0000042_2024 / warrant"; with no
    ''' Prefix it is "2024 / warrant". Different companies sharing one my_settings table therefore
    ''' keep separate counters.
    ''' </summary>
    Private Function WarrantOrdinalNumberKey(year As Integer) As String
        Return $"{Prefix}{year} / warrant"
    End Function
    ''' <summary>
    ''' Filters warrant_date to the calendar year, so it also works when the warrant table holds
    ''' several years. It asks for one row ordered by number descending. No rows, empty JSON or a
    ''' non-integer number all give 0, so the first warrant of a year is numbered 1.
    ''' </summary>
    Private Function Get_Max_Warrant_Number(year As Integer) As Integer
        Dim fromDate = New DateTime(year, 1, 1).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim toDate = New DateTime(year, 12, 31).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim rows = Parent_Connection.Get_Records(Warrant_Table(year), $"`warrant_date` between '{fromDate}' and '{toDate}'", "`number` desc", "1")
        If String.IsNullOrWhiteSpace(rows) Then Return 0

        Dim dt = JsonConvert.DeserializeObject(Of DataTable)(rows)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0

        Dim number As Integer
        If Integer.TryParse(dt.Rows(0)("number").ToString(), number) Then Return number
        Return 0
    End Function
    ''' <summary>
    ''' Doubles each single quote and turns Nothing into an empty string, so "O'Neil" becomes
    ''' 'O''Neil' inside a quoted SQL literal.
    ''' </summary>
    Private Shared Function EscapeSql(value As String) As String
        Return (If(value, "")).Replace("'", "''")
    End Function
    ''' <summary>
    ''' Both markers are matched case-insensitively, so only a duplicate on the number_UNIQUE key
    ''' counts. Register_Magmat_Incoming retries only on that case.
    ''' </summary>
    Private Shared Function IsDuplicateDocumentNumberMessage(message As String) As Boolean
        If String.IsNullOrWhiteSpace(message) Then Return False
        Return message.IndexOf("Duplicate entry", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               message.IndexOf("number_UNIQUE", StringComparison.OrdinalIgnoreCase) >= 0
    End Function
    ''' <summary>
    ''' Passes Parent_Connection, so the number comes from this company's connection; Count is
    ''' passed through unchanged.
    ''' </summary>
    Public Function Get_Next_Number(Table_Name As String, Optional Count As Integer = 1) As Integer
        Return GetNextNumber(Parent_Connection, Table_Name, Count)
    End Function
    ''' <summary>
    ''' Reads every setting into the matching field. When ID is above 0, each Select case matches
    ''' only keys ending in " / &lt;ID&gt;", so settings of other companies in the same list are
    ''' ignored. Keys are compared in lower case, and most fields accept both an underscore and a
    ''' space spelling. CBool, CInt, CDec and CShort throw on a bad value, and that stops the loop,
    ''' so the settings after it stay unmapped.
    ''' </summary>
    Public Sub LoadSystemSettings()
        ' For ID 42 the suffix is " / 42"; for ID 0 it is empty and plain keys match.
        Dim Suffix = If(ID > 0, " / " & CStr(ID), "")
        For Each setting In Me.System_Settings.List
            Dim key = setting.Key0.ToLowerInvariant()
            ' The suffix is stripped only for the warehouse-mode test below, so those keys are
            ' accepted with or without it. The Select further down compares the unstripped key.
            If Suffix <> "" AndAlso key.EndsWith(Suffix) Then
                key = key.Substring(0, key.Length - Suffix.Length)
            End If
            If key.StartsWith("warehouse_trade_mode_", StringComparison.Ordinal) Then
                Dim warehouseId As Integer
                Dim mode = setting.Value.Trim().ToUpperInvariant()
                ' For ID 42, "Warehouse_Trade_Mode_3 / 42" with value " wholesale " becomes key
                ' "warehouse_trade_mode_3" and stores Warehouse_Trade_Modes(3) = "WHOLESALE". A
                ' key for another company, such as "... / 99", leaves "3 / 99", which fails
                ' TryParse and is skipped, as is any mode other than the three listed.
                If Integer.TryParse(key.Substring("warehouse_trade_mode_".Length), warehouseId) AndAlso
                   (mode = "RETAIL" OrElse mode = "WHOLESALE" OrElse mode = "BOTH") Then Warehouse_Trade_Modes(warehouseId) = mode
                ' Warehouse-mode keys never reach the Select, even when their value was rejected.
                Continue For
            End If
            Select Case setting.Key0.ToLower
                Case "xnet_guid" & If(ID > 0, " / " & CStr(ID), ""), "guid" & If(ID > 0, " / " & CStr(ID), "") : GUID = setting.Value
                Case "base" & If(ID > 0, " / " & CStr(ID), "") : Base = setting.Value

                ' CBool accepts "True"/"False" in any case and numeric text ("0" is False, other
                ' numbers True); anything else throws.
                Case "confirmed" & If(ID > 0, " / " & CStr(ID), "") : Confirmed = CBool(setting.Value)
                Case "status" & If(ID > 0, " / " & CStr(ID), "") : Status = setting.Value
                Case "short_name" & If(ID > 0, " / " & CStr(ID), ""), "short name" & If(ID > 0, " / " & CStr(ID), "") : Me.Short_Name = setting.Value
                Case "full_name" & If(ID > 0, " / " & CStr(ID), ""), "full name" & If(ID > 0, " / " & CStr(ID), "") : Me.Whole_Name = setting.Value

                Case "predominant_activity" & If(ID > 0, " / " & CStr(ID), ""), "predominant activity" & If(ID > 0, " / " & CStr(ID), "") : Predominant_Activity = setting.Value
                Case "predominant_activity_number" & If(ID > 0, " / " & CStr(ID), ""), "predominant activity number" & If(ID > 0, " / " & CStr(ID), "") : Predominant_Activity_Number = setting.Value
                Case "headquarters" & If(ID > 0, " / " & CStr(ID), "") : Headquarters = setting.Value
                Case "city" & If(ID > 0, " / " & CStr(ID), "") : Me.City = setting.Value
                Case "address" & If(ID > 0, " / " & CStr(ID), "") : Address = setting.Value
                Case "number" & If(ID > 0, " / " & CStr(ID), "") : Number = setting.Value
                Case "inhabited_place" & If(ID > 0, " / " & CStr(ID), ""), "inhabited place" & If(ID > 0, " / " & CStr(ID), "") : Inhabited_Place = setting.Value
                Case "phone" & If(ID > 0, " / " & CStr(ID), "") : Phone = setting.Value
                Case "postal_code" & If(ID > 0, " / " & CStr(ID), ""), "postal code" & If(ID > 0, " / " & CStr(ID), "") : Postal_Code = setting.Value
                Case "email" & If(ID > 0, " / " & CStr(ID), "") : EMail = setting.Value
                ' Only the exact value "1" turns this on; "true" or "yes" leave it False.
                Case "auto show last 5" & If(ID > 0, " / " & CStr(ID), "") : Auto_Show_Last_5 = (setting.Value = "1")
                Case "act_of_incorporation" & If(ID > 0, " / " & CStr(ID), ""), "act of incorporation" & If(ID > 0, " / " & CStr(ID), "") : Act_of_Incorporation = setting.Value
                ' A string is assigned to a Date, so the text is parsed with the current culture
                ' and throws when it cannot be read as a date. Date_Of_Establishment below works
                ' the same way.
                Case "act_of_incorporation_date" & If(ID > 0, " / " & CStr(ID), ""), "act of incorporation date" & If(ID > 0, " / " & CStr(ID), "") : Act_of_Incorporation_Date = setting.Value
                Case "business_number" & If(ID > 0, " / " & CStr(ID), ""), "business number" & If(ID > 0, " / " & CStr(ID), "") : Business_Number = setting.Value
                Case "date_of_establishment" & If(ID > 0, " / " & CStr(ID), ""), "date of establishment" & If(ID > 0, " / " & CStr(ID), "") : Date_Of_Establishment = setting.Value
                Case "organizational_form" & If(ID > 0, " / " & CStr(ID), ""), "organizational form" & If(ID > 0, " / " & CStr(ID), "") : Organizational_Form = setting.Value
                Case "basic_capital" & If(ID > 0, " / " & CStr(ID), ""), "basic capital" & If(ID > 0, " / " & CStr(ID), "") : Basic_Capital = CInt(setting.Value)
                Case "tax_number" & If(ID > 0, " / " & CStr(ID), ""), "tax number" & If(ID > 0, " / " & CStr(ID), "") : Tax_Number = setting.Value
                Case "pid" & If(ID > 0, " / " & CStr(ID), "") : PID = setting.Value
                Case "slogan_1" & If(ID > 0, " / " & CStr(ID), ""), "slogan 1" & If(ID > 0, " / " & CStr(ID), "") : Slogan_1 = setting.Value
                Case "slogan_2" & If(ID > 0, " / " & CStr(ID), ""), "slogan 2" & If(ID > 0, " / " & CStr(ID), "") : Slogan_2 = setting.Value
                Case "warehouse_type" & If(ID > 0, " / " & CStr(ID), ""), "warehouse_type" & If(ID > 0, " / " & CStr(ID), "") : Warehouse_Type = CInt(setting.Value)
                ' These three flags are True for "1" or "true" in any case and False for anything
                ' else, so unlike the CBool cases they never throw.
                Case "trade_retail" & If(ID > 0, " / " & CStr(ID), "") : Trade_Retail = (setting.Value = "1") OrElse setting.Value.Equals("true", StringComparison.OrdinalIgnoreCase)
                Case "trade_wholesale" & If(ID > 0, " / " & CStr(ID), "") : Trade_Wholesale = (setting.Value = "1") OrElse setting.Value.Equals("true", StringComparison.OrdinalIgnoreCase)
                Case "trade_services" & If(ID > 0, " / " & CStr(ID), "") : Trade_Services = (setting.Value = "1") OrElse setting.Value.Equals("true", StringComparison.OrdinalIgnoreCase)
                Case "default_legal_record_type" & If(ID > 0, " / " & CStr(ID), "")
                    Dim legalRecordType = setting.Value.Trim().ToUpperInvariant()
                    ' Values are trimmed and upper-cased; anything other than PLT or METG keeps
                    ' the previous default.
                    If legalRecordType = "PLT" OrElse legalRecordType = "METG" Then Default_Legal_Record_Type = legalRecordType
                ' Four spellings map to the same pair of fields. The numeric field and the raw
                ' text are both set, and CInt runs first, so a non-numeric value throws before the
                ' text field is assigned.
                Case "type_of_obligation" & If(ID > 0, " / " & CStr(ID), ""), "type of obligation" & If(ID > 0, " / " & CStr(ID), ""), "sifra_vid_obvrska" & If(ID > 0, " / " & CStr(ID), ""), "sifravidobvrska" & If(ID > 0, " / " & CStr(ID), "")
                    Type_of_Obligation = CInt(setting.Value)
                    SifraVidObvrska = setting.Value
                Case "type_of_obligator_for_settlement" & If(ID > 0, " / " & CStr(ID), ""), "type of obligator for settlement" & If(ID > 0, " / " & CStr(ID), ""), "sifra_vid_obvrznik" & If(ID > 0, " / " & CStr(ID), ""), "sifravidobvrznik" & If(ID > 0, " / " & CStr(ID), "")
                    Type_of_Obligator_for_Settlement = CInt(setting.Value)
                    SifraVidObvrznik = setting.Value
                Case "telephone_calling_number" & If(ID > 0, " / " & CStr(ID), ""), "telephone calling number" & If(ID > 0, " / " & CStr(ID), "") : Telephone_Calling_Number = setting.Value
                Case "fax" & If(ID > 0, " / " & CStr(ID), "") : Fax = setting.Value
                Case "salary_type" & If(ID > 0, " / " & CStr(ID), ""), "salary_type" & If(ID > 0, " / " & CStr(ID), "") : Salary_Type = CInt(setting.Value)
                Case "municipality_designation" & If(ID > 0, " / " & CStr(ID), ""), "municipality designation" & If(ID > 0, " / " & CStr(ID), "") : Municipality_Designation = setting.Value
                Case "disable_gray" & If(ID > 0, " / " & CStr(ID), "") : Disable_Gray = setting.Value
                Case "contact_person" & If(ID > 0, " / " & CStr(ID), "") : Contact = setting.Value
                Case "contact_phone" & If(ID > 0, " / " & CStr(ID), "") : Contact_Phone = setting.Value
                Case "tax_obligated" & If(ID > 0, " / " & CStr(ID), "") : Tax_Obligated = CBool(setting.Value)
                Case "invoice_expire_days" & If(ID > 0, " / " & CStr(ID), "") : Invoice_Expire_Days = CInt(setting.Value)
                Case "map_w" & If(ID > 0, " / " & CStr(ID), "") : Map_W = CDec(setting.Value)
                Case "map_e" & If(ID > 0, " / " & CStr(ID), "") : Map_E = CDec(setting.Value)
                Case "web_site" & If(ID > 0, " / " & CStr(ID), "") : Web_Site = setting.Value
                Case "allow_users_to_check_cash" & If(ID > 0, " / " & CStr(ID), "") : Allow_Users_To_Check_Cash = CBool(setting.Value)
                Case "allow_minus_quantity" & If(ID > 0, " / " & CStr(ID), "") : Allow_Minus_Quantity = CBool(setting.Value)
                ' The current value is passed as fallback, so an unrecognised setting leaves
                ' Plan_Type as it was.
                Case "plan_type" & If(ID > 0, " / " & CStr(ID), "") : Plan_Type = ParseAccountPlanType(setting.Value, Plan_Type)
                Case "country_code" & If(ID > 0, " / " & CStr(ID), "") : Country_Code = CInt(setting.Value)
                Case "ticket type" & If(ID > 0, " / " & CStr(ID), "") : Ticket_Type = CInt(setting.Value)
                Case "warrant locked ignore" & If(ID > 0, " / " & CStr(ID), "") : Warrant_Locked_Ignore = CBool(setting.Value)
                Case "articles public server" & If(ID > 0, " / " & CStr(ID), "") : Articles_Public_Server = setting.Value
                Case "disable_fiscal" & If(ID > 0, " / " & CStr(ID), ""), "disable fiscal" & If(ID > 0, " / " & CStr(ID), "") : Disable_Fiscal = CBool(setting.Value)
                Case "disable_invoice" & If(ID > 0, " / " & CStr(ID), ""), "disable invoice" & If(ID > 0, " / " & CStr(ID), "") : Disable_Invoice = CBool(setting.Value)

                ' CShort throws for values outside -32768 to 32767.
                Case "max days in advance" & If(ID > 0, " / " & CStr(ID), "") : Max_Days_In_Advance = CShort(setting.Value)
            End Select
        Next

    End Sub
    ''' <summary>
    ''' A warehouse override wins. Otherwise Retail plus Wholesale gives BOTH, and Wholesale alone
    ''' gives WHOLESALE. Every other combination gives RETAIL, including all flags False, or only
    ''' Trade_Services True.
    ''' </summary>
    Public Function GetWarehouseTradeMode(warehouseId As Integer) As String
        Dim mode As String = Nothing
        If Me.Warehouse_Trade_Modes.TryGetValue(warehouseId, mode) Then Return mode
        If Me.Trade_Retail AndAlso Me.Trade_Wholesale Then Return "BOTH"
        If Me.Trade_Wholesale Then Return "WHOLESALE"
        Return "RETAIL"
    End Function
    ''' <summary>
    ''' A blank value returns the fallback. A name is parsed case-insensitively, and IsDefined
    ''' rejects numbers TryParse accepts that have no enum member. A plain integer is accepted only
    ''' if it is a defined member. Anything else returns the fallback, so for example "7" with no
    ''' member 7 keeps the previous plan type.
    ''' </summary>
    Private Shared Function ParseAccountPlanType(value As String, fallback As Account_Plan_Type) As Account_Plan_Type
        If String.IsNullOrWhiteSpace(value) Then Return fallback

        Dim planType As Account_Plan_Type
        If [Enum].TryParse(value.Trim(), True, planType) AndAlso [Enum].IsDefined(GetType(Account_Plan_Type), planType) Then
            Return planType
        End If

        Dim numericValue As Integer
        If Integer.TryParse(value.Trim(), numericValue) AndAlso [Enum].IsDefined(GetType(Account_Plan_Type), numericValue) Then
            Return CType(numericValue, Account_Plan_Type)
        End If

        Return fallback
    End Function
    ''' <summary>
    ''' Updates one column of one row, selected by ID, in the prefixed account_x_plan table of
    ''' Parent_Connection's database. The Data_Out from Update_Tables is discarded, so a failed
    ''' update raises nothing here.
    ''' </summary>
    Public Sub Edit_account_x_plan(Column As String, Value As Object, ID As Integer)
        Update_Tables(New List(Of String) From {Prefix & "account_x_plan"}, ID, Nothing, New List(Of Insert_Pair) From {New Insert_Pair(Column, Value)})
    End Sub
    ''' <summary>
    ''' Loads warrant items whose Date_Column lies between the two dates, optionally for one
    ''' account, from the items table for From_Date's year; with year-suffixed tables, a range
    ''' crossing years reads only the first year. Date_Column is placed in the SQL as given. Each
    ''' item gets XX set to this company and a Konto found by number in the plan that
    ''' Konten_Plan_Source selects; an unknown number leaves Konto Nothing.
    ''' </summary>
    Public Function Warrant_Item_Between_Dates(AccountNumber As String, From_Date As Date, To_Date As Date, Date_Column As String) As List(Of Warrant_Item)
        ' With an empty AccountNumber the condition starts with just the date range. With "100" it
        ' becomes "account_x = '100' and <column> between ...".
        Dim AN = If(AccountNumber = "", "", "account_x = '" & EscapeSql(AccountNumber) & "' and")
        Dim tbl = Warrant_Items_Table(From_Date.Year)
        Dim Response = Parent_Connection.Get_Records(tbl, $"{AN} {Date_Column} between '{DateToSql(From_Date)}' and '{DateToSql(To_Date)}'", , )
        Dim Muabet = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Warrant_Item))(Response)
        For Each W In Muabet
            W.XX = Me
            If Konten_Plan_Source = Konten_Plan_Source.Accountant Then
                W.Konto = ParentAccountent.Accountant_Plan.List.Find(Function(x) x.Number = W.Account_X)
            Else
                W.Konto = Accountant_Plan.List.Find(Function(x) x.Number = W.Account_X)
            End If
        Next
        Return Muabet
    End Function
    ''' <summary>
    ''' Same linking as the overload above, but the date column is fixed to document_date, and a
    ''' positive Sub_Account_ID adds its own filter. Account "100" with sub-account 5 gives
    ''' "account_x = '100' and sub_account_id = 5 and document_date between ...". Sub-account 0 or
    ''' below adds nothing.
    ''' </summary>
    Public Function Warrant_Item_Between_Dates(AccountNumber As String, Sub_Account_ID As Integer, From_Date As Date, To_Date As Date) As List(Of Warrant_Item)
        Dim AN = (If(AccountNumber = "", "", "account_x = '" & EscapeSql(AccountNumber) & "' and ")) & (If(Sub_Account_ID > 0, "sub_account_id = " & CStr(Sub_Account_ID) & " and ", ""))
        Dim tbl = Warrant_Items_Table(From_Date.Year)
        Dim Response = Parent_Connection.Get_Records(tbl, $"{AN}document_date between '{DateToSql(From_Date)}' and '{DateToSql(To_Date)}'", , )
        Dim Muabet = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Warrant_Item))(Response)
        For Each W In Muabet
            W.XX = Me
            If Konten_Plan_Source = Konten_Plan_Source.Accountant Then
                W.Konto = ParentAccountent.Accountant_Plan.List.Find(Function(x) x.Number = W.Account_X)
            Else
                W.Konto = Accountant_Plan.List.Find(Function(x) x.Number = W.Account_X)
            End If
        Next
        Return Muabet
    End Function
    ''' <summary>
    ''' Strictly before To_Date, sorted by number, from To_Date's year table. Unlike
    ''' Warrant_Item_Between_Dates, the items get no XX or Konto link.
    ''' </summary>
    Public Function Warrant_Items_Before_Date(To_Date As Date, Date_Column As String) As List(Of Warrant_Item)
        Dim Response = Parent_Connection.Get_Records(Warrant_Items_Table(To_Date.Year), Date_Column & " < '" & To_Date.ToString("yyyy-MM-dd") & "'", "number", "")
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Warrant_Item))(Response)
    End Function
    ''' <summary>
    ''' Strictly after FromDate, from FromDate's year table, sorted by number and with no Konto
    ''' linking, as in Warrant_Items_Before_Date.
    ''' </summary>
    Public Function Warrant_Items_After_Date(FromDate As Date, Date_Column As String) As List(Of Warrant_Item)
        Dim Response = Parent_Connection.Get_Records(Warrant_Items_Table(FromDate.Year), Date_Column & " > '" & FromDate.ToString("yyyy-MM-dd") & "'", "number", "")
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Warrant_Item))(Response)
    End Function
    ''' <summary>
    ''' Both dates are inclusive, the table comes from From_Date's year, and the items are returned
    ''' without XX or Konto set.
    ''' </summary>
    Public Function Warrant_Items_In_Year(From_Date As Date, To_Date As Date, Date_Column As String) As List(Of Warrant_Item)
        Dim rezult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Warrant_Item))(Parent_Connection.Get_Records(Warrant_Items_Table(From_Date.Year), Date_Column & " between '" & From_Date.ToString("yyyy-MM-dd") & "' and '" & To_Date.ToString("yyyy-MM-dd") & "'", "number", ""))
        Return rezult
    End Function
    ''' <summary>
    ''' Inserts one account into the prefixed account_x_plan table. It targets the parent
    ''' accountant's database when there is an accountant, but always sends the request as this
    ''' company's user to this company's server. After a missing table is created it calls itself
    ''' again; any other failure throws with all the values in the message.
    ''' </summary>
    Public Sub Insert_New_Account_In_Plan(Plan_Type As Account_Plan_Type, Number As String, _Sub As Int16, Name As String, Description As String)
        Dim _Database = If(Me.ParentAccountent IsNot Nothing, Me.ParentAccountent.Parent_Connection.Database, Me.Parent_Connection.Database)
        Dim Post_Data = New Insert_Data With
        {
             .Database = _Database,
             .Table = Prefix & "account_x_plan",
             .List = New List(Of Insert_Pair) _
             From {
             New Insert_Pair("type", CInt(Plan_Type)),
             New Insert_Pair("number", Number),
             New Insert_Pair("sub", CInt(_Sub)),
             New Insert_Pair("name", Name),
             New Insert_Pair("description", Description)
                 }
        }
        Dim Result = Get_Data(New Data_In(Me.Parent_Connection.User, Operation_Type.Insert) With {
            .Insert_Data = Post_Data
        }, Me.Parent_Connection.Server_Address)
        If Not Result.Success Then
            If Solved_Exception(New Exception(Result.Message)) Then
                Insert_New_Account_In_Plan(Plan_Type, Number, _Sub, Name, Description) : Exit Sub
            Else
                Throw New Exception("Failed to insert new account in plan with number: " & Number & ", sub: " & CInt(_Sub) & ", name: " & Name & ", description: " & Description & ", with message:" & vbNewLine & Result.Message)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Upserts a "system" setting through Settings_Connection. It looks for an existing row by key
    ''' in any section: if one exists, it is updated and moved to section "system"; otherwise a new
    ''' row is inserted. A Nothing value is saved as "". The call ends by returning normally or by
    ''' throwing, never with a silent failure.
    ''' </summary>
    Public Sub SaveSettings(Key As String, Value As String)
        If String.IsNullOrWhiteSpace(Key) Then Throw New ArgumentException("Setting key is required.", NameOf(Key))

        ' For an internal company this is the accountant's connection, so settings keys there
        ' carry the company Prefix to stay apart.
        Dim connection = Settings_Connection()
        If connection Is Nothing OrElse connection.User Is Nothing OrElse String.IsNullOrWhiteSpace(connection.Database) Then
            Throw New InvalidOperationException("Company settings connection is not available.")
        End If

        ' ReadInternalSettingId returns 0 on any read error as well as on no row, so a failed
        ' lookup leads to an insert. The duplicate-entry branch below recovers when that insert
        ' collides.
        Dim existingId = ReadInternalSettingId(Key)
        Dim request As Data_In
        If existingId > 0 Then
            request = New Data_In(connection.User, Operation_Type.Update) With {
                .Update_Data = New Update_Data With {
                    .Database = connection.Database,
                    .Tables = New List(Of String) From {"my_settings"},
                    .ID = existingId,
                    .Columns = New List(Of Insert_Pair) From {
                        New Insert_Pair("section", "system"),
                        New Insert_Pair("value", If(Value, ""))
                    }
                }
            }
        Else
            request = New Data_In(connection.User, Operation_Type.Insert) With {
                .Insert_Data = New Insert_Data With {
                    .Database = connection.Database,
                    .Table = "my_settings",
                    .List = New List(Of Insert_Pair) From {
                        New Insert_Pair("section", "system"),
                        New Insert_Pair("key0", Key),
                        New Insert_Pair("value", If(Value, ""))
                    }
                }
            }
        End If

        Dim Result = Get_Data(request, connection.Server_Address)
        If Result Is Nothing OrElse Not Result.Success Then
            ' Only an insert that failed on a duplicate gets this second chance. The row ID is
            ' read again, and the same values are written as an update.
            If existingId = 0 AndAlso (If(Result?.Message, "")).Contains("Duplicate entry", StringComparison.OrdinalIgnoreCase) Then
                existingId = ReadInternalSettingId(Key)
                If existingId > 0 Then
                    request = New Data_In(connection.User, Operation_Type.Update) With {
                        .Update_Data = New Update_Data With {
                            .Database = connection.Database,
                            .Tables = New List(Of String) From {"my_settings"},
                            .ID = existingId,
                            .Columns = New List(Of Insert_Pair) From {
                                New Insert_Pair("section", "system"),
                                New Insert_Pair("value", If(Value, ""))
                            }
                        }
                    }
                    Result = Get_Data(request, connection.Server_Address)
                End If
            End If
        End If

        ' Reached only when Get_Data returned Nothing, including on the duplicate path's second
        ' request.
        If Result Is Nothing Then
            Throw New Exception("Failed to save setting. Key: " & Key & ", because the server returned no response.")
        End If

        If Not Result.Success Then
            ' After the table is created, the whole save runs again, lookup included, so an insert
            ' or update is chosen against the new table.
            If Solved_Exception(New Exception(Result.Message)) Then
                SaveSettings(Key, Value) : Exit Sub
            Else
                Throw New Exception("Failed to save setting. Key: " & Key & ", Value: " & Value & ", with message:" & vbNewLine & Result.Message)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keys in SystemSettingsList are rejected. The upsert relies on the unique key on key0. It
    ''' runs through RunQuery, so any error other than a missing table is thrown.
    ''' </summary>
    Public Sub Save_System_Settings(Key As String, Value As String)
        If Main_module.SystemSettingsList.Contains(Key) Then Throw New Exception("System keys Not allowed. Key: " & Key)
        ' Unlike SaveSettings, this runs SQL straight on MySQL through RunQuery, using the
        ' connection BuildDirectConnectionString picks (the accountant's whenever one exists), not
        ' Settings_Connection's server request. A key "a'b" is written as 'a''b', and the value is
        ' escaped in both VALUES and the UPDATE part.
        RunQuery($"INSERT INTO my_settings (`section`, `key0`, `value`) VALUES ('system', '{EscapeSql(Key)}', '{EscapeSql(Value)}') ON DUPLICATE KEY UPDATE `section` = 'system', `value` = '{EscapeSql(Value)}';")
    End Sub

    ''' <summary>
    ''' Returns the accountant's connection only when Login_Type is internal and that connection
    ''' exists, otherwise Parent_Connection. Only the internal-company constructor sets IsInternal,
    ''' so companies built any other way keep their own connection.
    ''' </summary>
    Public Function Settings_Connection() As User_Connection
        If Login_Type IsNot Nothing AndAlso Login_Type.IsInternal AndAlso ParentAccountent IsNot Nothing AndAlso ParentAccountent.Parent_Connection IsNot Nothing Then
            Return ParentAccountent.Parent_Connection
        End If
        Return Parent_Connection
    End Function

    ''' <summary>
    ''' Always inserts under section "internal" and never updates. Saving a key that already exists
    ''' therefore fails at the server and ends in the final Throw, which is why SolveTable checks
    ''' ReadInternalSettingId before calling this. Keys in SystemSettingsList are rejected before
    ''' any connection is used.
    ''' </summary>
    Public Sub Save_Internal_Settings(Key As String, Value As String)
        If Main_module.SystemSettingsList.Contains(Key) Then Throw New Exception("System keys Not allowed. Key: " & Key)

        Dim connection = Settings_Connection()
        If connection Is Nothing OrElse connection.User Is Nothing OrElse String.IsNullOrWhiteSpace(connection.Database) Then
            Throw New InvalidOperationException("Company settings connection is not available.")
        End If

        Dim Column_List As New List(Of Insert_Pair) From {
            New Insert_Pair("section", "internal"),
            New Insert_Pair("key0", Key),
            New Insert_Pair("value", Value)
        }
        Dim Insert_Data = New Insert_Data With {
            .Database = connection.Database,
            .Table = "my_settings",
            .List = Column_List
        }
        Dim request = New Data_In(connection.User, Operation_Type.Insert) With {
            .Insert_Data = Insert_Data
        }
        Dim Result = Get_Data(request, connection.Server_Address)
        If Not Result.Success Then
            ' A missing my_settings table is created and the save runs again; any other failure
            ' message is thrown with the key and value.
            If Solved_Exception(New Exception(Result.Message)) Then
                Save_Internal_Settings(Key, Value) : Exit Sub
            Else
                Throw New Exception("Failed to save internal setting. Key: " & Key & ", Value: " & Value & ", with message:" & vbNewLine & Result.Message)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the first row for the key, from any section. A NULL value gives "", not Default.
    ''' A missing table is created and gives Default, converted with ToString; any other read or
    ''' parse error is thrown, so a failed read is not taken for an unset key.
    ''' </summary>
    Public Function GetSettings(Key As String, Optional [Default] As Object = "") As String
        Try
            ' For an internal company, Parent_Connection was built with the accountant's database
            ' and server, so this reads the same my_settings table that the save methods write
            ' through Settings_Connection.
            Dim rows = Parent_Connection.Get_Records("my_settings", $"`key0` = '{EscapeSql(Key)}'",, "1")
            If String.IsNullOrWhiteSpace(rows) Then Return If([Default] Is Nothing, "", [Default].ToString())
            Dim dt = JsonConvert.DeserializeObject(Of DataTable)(rows)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return If(dt.Rows(0)("value") Is DBNull.Value, "", dt.Rows(0)("value").ToString())
            End If
        Catch ex As Exception When Solved_Exception(ex)
        End Try
        Return If([Default] Is Nothing, "", [Default].ToString())
    End Function
    ''' <summary>
    ''' The issue mode defaults to FIFO when the setting is missing, blank or unreadable, and is
    ''' trimmed and upper-cased but not checked against FIFO/FEFO here; only SaveCompanyLotSettings
    ''' enforces that. Expiry_Required and Allow_Lot_Override are always True, and the database
    ''' comes from Settings_Connection.
    ''' </summary>
    Public Function GetCompanyLotSettings() As Company_Lot_Settings_Data_In
        Dim issueMode = ReadInternalSetting("lot_issue_mode", "FIFO")
        If String.IsNullOrWhiteSpace(issueMode) Then issueMode = "FIFO"
        Return New Company_Lot_Settings_Data_In With {
            .Database = Settings_Connection().Database,
            .Issue_Mode = issueMode.Trim().ToUpperInvariant(),
            .Expiry_Required = True,
            .Allow_Lot_Override = True
        }
    End Function
    ''' <summary>
    ''' Nothing becomes FIFO, and the value is trimmed and upper-cased, so " fefo " is stored as
    ''' "FEFO". Any other mode is refused before a connection is used. The write is an update when
    ''' any row with the key exists (which moves it to section "internal"), otherwise an insert.
    ''' </summary>
    Public Sub SaveCompanyLotSettings(issueMode As String)
        Dim mode = If(issueMode, "FIFO").Trim().ToUpperInvariant()
        If mode <> "FIFO" AndAlso mode <> "FEFO" Then Throw New InvalidOperationException("LOT режимот мора да биде FIFO или FEFO.")

        Dim connection = Settings_Connection()
        If connection Is Nothing OrElse connection.User Is Nothing OrElse String.IsNullOrWhiteSpace(connection.Database) Then
            Throw New InvalidOperationException("Конекцијата за LOT поставките не е достапна.")
        End If

        Dim existingId = ReadInternalSettingId("lot_issue_mode")
        Dim request As Data_In
        If existingId > 0 Then
            request = New Data_In(connection.User, Operation_Type.Update) With {
                .Update_Data = New Update_Data With {
                    .Database = connection.Database,
                    .Tables = New List(Of String) From {"my_settings"},
                    .ID = existingId,
                    .Columns = New List(Of Insert_Pair) From {
                        New Insert_Pair("section", "internal"),
                        New Insert_Pair("value", mode)
                    }
                }
            }
        Else
            request = New Data_In(connection.User, Operation_Type.Insert) With {
                .Insert_Data = New Insert_Data With {
                    .Database = connection.Database,
                    .Table = "my_settings",
                    .List = New List(Of Insert_Pair) From {
                        New Insert_Pair("section", "internal"),
                        New Insert_Pair("key0", "lot_issue_mode"),
                        New Insert_Pair("value", mode)
                    }
                }
            }
        End If

        Dim Result = Get_Data(request, connection.Server_Address)
        ' A request with no response, or one reporting failure, throws with the server's message
        ' when there is one.
        If Result Is Nothing OrElse Not Result.Success Then Throw New InvalidOperationException(If(Result?.Message, "LOT политиката не е зачувана."))

        ' ReadInternalSetting reads only section "internal" and returns "" on any error, so an
        ' unreadable setting also fails this check and throws even after a reported success.
        If Not String.Equals(ReadInternalSetting("lot_issue_mode", "").Trim(), mode, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("LOT политиката не е потврдена по зачувувањето.")
        End If
    End Sub
    ''' <summary>
    ''' Reads the newest row (highest id) for the key in section "internal" only. No connection, no
    ''' rows or any exception returns Default, while a NULL value returns "". Callers therefore
    ''' cannot tell a read error from an unset key.
    ''' </summary>
    Private Function ReadInternalSetting(Key As String, Optional [Default] As String = "") As String
        Try
            Dim connection = Settings_Connection()
            If connection Is Nothing Then Return [Default]
            Dim rows = connection.Get_Records("my_settings", $"section = 'internal' and key0 = '{EscapeSql(Key)}'", "id desc", "1")
            If String.IsNullOrWhiteSpace(rows) Then Return [Default]
            Dim table = JsonConvert.DeserializeObject(Of DataTable)(rows)
            If table Is Nothing OrElse table.Rows.Count = 0 Then Return [Default]
            Return If(table.Rows(0)("value") Is DBNull.Value, "", table.Rows(0)("value").ToString())
        Catch
            Return [Default]
        End Try
    End Function
    ''' <summary>
    ''' Unlike ReadInternalSetting, it matches the key in any section and returns the newest row's
    ''' id. No row, a NULL or non-numeric id, and any exception all give 0, which the callers treat
    ''' as "no row yet" and answer with an insert.
    ''' </summary>
    Private Function ReadInternalSettingId(Key As String) As Integer
        Try
            Dim connection = Settings_Connection()
            If connection Is Nothing Then Return 0
            Dim rows = connection.Get_Records("my_settings", $"key0 = '{EscapeSql(Key)}'", "id desc", "1")
            If String.IsNullOrWhiteSpace(rows) Then Return 0
            Dim table = JsonConvert.DeserializeObject(Of DataTable)(rows)
            If table Is Nothing OrElse table.Rows.Count = 0 OrElse table.Rows(0)("id") Is DBNull.Value Then Return 0
            Dim id As Integer
            Return If(Integer.TryParse(table.Rows(0)("id").ToString(), id), id, 0)
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' An ID of 0 or below, a missing row, a NULL value and any read error all give False, so an
    ''' item is treated as lot-tracked only when its row explicitly says so.
    ''' </summary>
    Public Function GetArticleLotEnabled(articleId As Integer) As Boolean
        If articleId <= 0 Then Return False

        Try
            Return ReadArticleLotSettingValue(articleId).GetValueOrDefault(False)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole article_lot_settings table ordered by article_id into a map. Rows with a
    ''' non-positive or unparseable article_id are skipped, a NULL lot_enabled counts as False, and
    ''' a later row for the same article overwrites an earlier one. Any exception returns a new
    ''' empty map, dropping entries already collected.
    ''' </summary>
    Public Function GetArticleLotSettings() As Dictionary(Of Integer, Boolean)
        Dim settings As New Dictionary(Of Integer, Boolean)
        If Me.Parent_Connection Is Nothing Then Return settings

        Try
            Dim rows = Me.Parent_Connection.Get_Records("article_lot_settings",, "article_id")
            If String.IsNullOrWhiteSpace(rows) Then Return settings
            Dim table = JsonConvert.DeserializeObject(Of DataTable)(rows)
            If table Is Nothing Then Return settings

            For Each row As DataRow In table.Rows
                Dim articleId As Integer
                If Integer.TryParse(row("article_id").ToString(), articleId) AndAlso articleId > 0 Then
                    Dim value = If(row("lot_enabled") Is DBNull.Value, "0", row("lot_enabled").ToString())
                    settings(articleId) = (value = "1" OrElse value.Equals("true", StringComparison.OrdinalIgnoreCase))
                End If
            Next
        Catch
            Return New Dictionary(Of Integer, Boolean)
        End Try

        Return settings
    End Function

    ''' <summary>
    ''' Asks the server for the article's lot stock in one warehouse, leaving out zero quantities.
    ''' warehouseId is passed through unchecked. A failed or missing response throws. A success with
    ''' no table data gives an empty DataTable named article_lot_stock.
    ''' </summary>
    Public Function GetArticleLotStock(articleId As Integer, warehouseId As Integer) As DataTable
        If articleId <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(articleId))
        If Me.Parent_Connection Is Nothing OrElse Me.Parent_Connection.User Is Nothing Then
            Throw New InvalidOperationException("Конекцијата за LOT залиха не е достапна.")
        End If

        Dim result = Get_Data(New Data_In(Me.Parent_Connection.User, Operation_Type.Get_Article_Lot_Stock) With {
            .Lot_Stock_Request = New Lot_Stock_Request_Data_In With {
                .Database = Me.Parent_Connection.Database,
                .Article_ID = articleId,
                .Warehouse_ID = warehouseId,
                .Include_Zero = False
            }
        }, Me.Parent_Connection.Server_Address)

        If result Is Nothing OrElse Not result.Success Then
            Throw New InvalidOperationException(If(result?.Message, "LOT залихата не може да се вчита."))
        End If

        If result.Tables_Data Is Nothing OrElse result.Tables_Data.Count = 0 OrElse result.Tables_Data(0).Data Is Nothing Then
            Return New DataTable("article_lot_stock")
        End If

        Dim data = result.Tables_Data(0).Data
        ' The payload may arrive as a JSON string or as an already-parsed object. An object is
        ' serialised back to JSON so that both forms go through the same DataTable conversion.
        Dim json = If(TypeOf data Is String, CStr(data), JsonConvert.SerializeObject(data))
        Return If(JsonConvert.DeserializeObject(Of DataTable)(json), New DataTable("article_lot_stock"))
    End Function
    ''' <summary>
    ''' Fetches lot stock and movements in one request. Returned tables are matched to Stock or
    ''' Movements by name, case-insensitively; null items and unknown names are skipped, so a table
    ''' the server leaves out keeps the initial value from Lot_Overview_Result.
    ''' </summary>
    Public Function GetLotOverview(Optional includeZero As Boolean = True, Optional movementLimit As Integer = 2000) As Lot_Overview_Result
        If Me.Parent_Connection Is Nothing OrElse Me.Parent_Connection.User Is Nothing Then
            Throw New InvalidOperationException("Конекцијата за LOT прегледот не е достапна.")
        End If

        Dim result = Get_Data(New Data_In(Me.Parent_Connection.User, Operation_Type.Get_Lot_Overview) With {
            .Lot_Overview_Request = New Lot_Overview_Request_Data_In With {
                .Database = Me.Parent_Connection.Database,
                .Include_Zero = includeZero,
                .Movement_Limit = Math.Max(50, Math.Min(5000, movementLimit))
            }
        }, Me.Parent_Connection.Server_Address)

        If result Is Nothing OrElse Not result.Success Then
            Throw New InvalidOperationException(If(result?.Message, "LOT прегледот не може да се вчита."))
        End If

        Dim overview As New Lot_Overview_Result()
        For Each item In If(result.Tables_Data, New List(Of Table_Result))
            If item Is Nothing OrElse item.Data Is Nothing Then Continue For
            Dim json = If(TypeOf item.Data Is String, CStr(item.Data), JsonConvert.SerializeObject(item.Data))
            Dim table = If(JsonConvert.DeserializeObject(Of DataTable)(json), New DataTable())
            If String.Equals(item.Table_Name, "article_lot_stock", StringComparison.OrdinalIgnoreCase) Then
                overview.Stock = table
            ElseIf String.Equals(item.Table_Name, "article_lot_movements", StringComparison.OrdinalIgnoreCase) Then
                overview.Movements = table
            End If
        Next

        Return overview
    End Function

    ''' <summary>
    ''' An insert, or an update of the article's row when it has one, followed by a read-back. A
    ''' mismatch, or a missing row, throws even when the save reported success.
    ''' </summary>
    Public Sub SaveArticleLotSetting(articleId As Integer, lotEnabled As Boolean)
        If articleId <= 0 Then Throw New InvalidOperationException("Недостасува article_id за LOT поставка.")
        Dim connection = Me.Parent_Connection
        If connection Is Nothing OrElse connection.User Is Nothing OrElse String.IsNullOrWhiteSpace(connection.Database) Then
            Throw New InvalidOperationException("Конекцијата за LOT артиклите не е достапна.")
        End If

        Dim rows = connection.Get_Records("article_lot_settings", $"article_id = {articleId}",, "1")
        ' The first array element's "id" is read as a nullable integer, and an empty response
        ' gives Nothing, so the choice below is an update by that row ID or an insert of a new
        ' row. The update goes through Update_Tables, which also uses Parent_Connection.
        Dim existingId = If(String.IsNullOrWhiteSpace(rows), Nothing, Newtonsoft.Json.Linq.JArray.Parse(rows).FirstOrDefault()?.Value(Of Integer?)("id"))
        Dim Result = If(existingId.HasValue, Update_Tables(New List(Of String) From {"article_lot_settings"}, existingId, Nothing, New List(Of Insert_Pair) From {New Insert_Pair("lot_enabled", If(lotEnabled, "1", "0"))}), Get_Data(New Data_In(connection.User, Operation_Type.Insert) With {
            .Insert_Data = New Insert_Data With {
                .Database = connection.Database,
                .Table = "article_lot_settings",
                .List = New List(Of Insert_Pair) From {
                    New Insert_Pair("article_id", articleId.ToString(Globalization.CultureInfo.InvariantCulture)),
                    New Insert_Pair("lot_enabled", If(lotEnabled, "1", "0"))
                }
            }
        }, connection.Server_Address))
        If Result Is Nothing OrElse Not Result.Success Then
            Throw New InvalidOperationException(If(Result?.Message, "LOT поставката за артиклот не е зачувана."))
        End If

        ' The read-back can throw, since ReadArticleLotSettingValue catches nothing here. A NULL
        ' or missing row gives no value and counts as a mismatch.
        Dim savedValue = ReadArticleLotSettingValue(articleId)
        If Not savedValue.HasValue OrElse savedValue.Value <> lotEnabled Then
            Throw New InvalidOperationException("LOT поставката за артиклот не е потврдена по зачувувањето.")
        End If
    End Sub
    ''' <summary>
    ''' Returns three states: Nothing when there is no connection, no row or a NULL value; otherwise
    ''' True for "1" or "true" in any case and False for anything else. Read and parse errors
    ''' propagate, and GetArticleLotEnabled catches them while SaveArticleLotSetting does not.
    ''' </summary>
    Private Function ReadArticleLotSettingValue(articleId As Integer) As Boolean?
        If Me.Parent_Connection Is Nothing Then Return Nothing

        Dim rows = Me.Parent_Connection.Get_Records("article_lot_settings", $"article_id = {articleId}",, "1")
        If String.IsNullOrWhiteSpace(rows) Then Return Nothing
        Dim table = JsonConvert.DeserializeObject(Of DataTable)(rows)
        If table Is Nothing OrElse table.Rows.Count = 0 Then Return Nothing
        Dim value = table.Rows(0)("lot_enabled")
        If value Is DBNull.Value Then Return Nothing
        Return value.ToString() = "1" OrElse value.ToString().Equals("true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reads all role rows ordered by connection and role. Rows whose lot_role is not a defined
    ''' Lot_User_Role value are skipped, and a NULL user_id becomes Nothing. Any error, such as a
    ''' non-numeric user_connection_id, returns a new empty list, so one bad row hides every
    ''' assignment.
    ''' </summary>
    Public Function GetLotUserRoles() As List(Of Lot_User_Role_Assignment)
        Dim roles As New List(Of Lot_User_Role_Assignment)
        If Me.Parent_Connection Is Nothing Then Return roles

        Try
            Dim rows = Me.Parent_Connection.Get_Records("lot_user_roles",, "user_connection_id, lot_role")
            If String.IsNullOrWhiteSpace(rows) Then Return roles
            Dim filtered = JsonConvert.DeserializeObject(Of DataTable)(rows)
            If filtered Is Nothing Then Return roles

            For Each row As DataRow In filtered.Rows
                Dim roleValue As Integer
                If Integer.TryParse(row("lot_role").ToString(), roleValue) AndAlso [Enum].IsDefined(GetType(Lot_User_Role), roleValue) Then
                    roles.Add(New Lot_User_Role_Assignment With {
                        .User_Connection_ID = Convert.ToInt32(row("user_connection_id")),
                        .User_ID = If(row("user_id") Is DBNull.Value, CType(Nothing, Integer?), Convert.ToInt32(row("user_id"))),
                        .Role = CType(roleValue, Lot_User_Role)
                    })
                End If
            Next
        Catch
            Return New List(Of Lot_User_Role_Assignment)
        End Try

        Return roles
    End Function

    Public Function HasLotUserRole(userConnectionId As Integer, role As Lot_User_Role) As Boolean
        If userConnectionId <= 0 Then Return False
        ' Reloads the whole role table on every call, and EnsureLotOperatorAccess can call this
        ' twice in one check.
        Return Me.GetLotUserRoles().Any(Function(item) item.User_Connection_ID = userConnectionId AndAlso item.Role = role)
    End Function

    ''' <summary>
    ''' Enabling upserts on the existing role row, and disabling deletes it. Both go through
    ''' RunQuery, so failures other than a missing table are thrown.
    ''' </summary>
    Public Sub SaveLotUserRole(userConnectionId As Integer, userId As Integer, role As Lot_User_Role, enabled As Boolean, assignedByConnectionId As Integer)
        If userConnectionId <= 0 Then Throw New InvalidOperationException("Недостасува корисничка конекција за LOT улогата.")
        If Not [Enum].IsDefined(GetType(Lot_User_Role), role) Then Throw New InvalidOperationException("Невалидна LOT улога.")

        If enabled Then
            ' The values are all Integers, so they are concatenated without quotes. When the
            ' insert collides with an existing unique key, user_id, the assigning connection and
            ' updated_at are refreshed on that row instead.
            Me.RunQuery("INSERT INTO lot_user_roles (user_connection_id, user_id, lot_role, assigned_by_connection_id) VALUES (" & userConnectionId & ", " & userId & ", " & CInt(role) & ", " & assignedByConnectionId & ") ON DUPLICATE KEY UPDATE user_id = VALUES(user_id), assigned_by_connection_id = VALUES(assigned_by_connection_id), updated_at = CURRENT_TIMESTAMP;")
        Else
            ' Removes every row for this connection and role, whatever its user_id.
            Me.RunQuery("DELETE FROM lot_user_roles WHERE user_connection_id = " & userConnectionId & " AND lot_role = " & CInt(role) & ";")
        End If
    End Sub
    ''' <summary>
    ''' Has a side effect: every item whose article is lot-enabled gets Lot_Enabled = True, so the
    ''' flag reaches the request items copied later. An item flagged False explicitly is still
    ''' looked up by article. Null items are skipped. The loop does not stop at the first match,
    ''' because every item needs its flag set.
    ''' </summary>
    Private Function HasLotEnabledItems(items As IEnumerable(Of DocumentXItem)) As Boolean
        If items Is Nothing Then Return False
        Dim found = False
        For Each item In items
            If item Is Nothing Then Continue For
            Dim lotEnabled = If(item.Lot_Enabled, False)
            If Not lotEnabled AndAlso item.Article_ID.HasValue Then lotEnabled = GetArticleLotEnabled(item.Article_ID.Value)
            If lotEnabled Then
                item.Lot_Enabled = True
                found = True
            End If
        Next
        Return found
    End Function
    ''' <summary>
    ''' Access is granted by one of five connection roles, or by a LOT Admin or OperatorRole
    ''' assignment in lot_user_roles. AndAlso short-circuits, so the role table is read only when
    ''' the connection role alone does not grant access. A missing connection always throws.
    ''' </summary>
    Private Sub EnsureLotOperatorAccess()
        If Me.Parent_Connection Is Nothing OrElse
            (Me.Parent_Connection.Role <> User_Role.Owner AndAlso
             Me.Parent_Connection.Role <> User_Role.Direktor AndAlso
             Me.Parent_Connection.Role <> User_Role.Manager AndAlso
             Me.Parent_Connection.Role <> User_Role.LotAdmin AndAlso
             Me.Parent_Connection.Role <> User_Role.LotOperator AndAlso
             Not Me.HasLotUserRole(Me.Parent_Connection.ID, Lot_User_Role.Admin) AndAlso
             Not Me.HasLotUserRole(Me.Parent_Connection.ID, Lot_User_Role.OperatorRole)) Then
            Throw New InvalidOperationException("За работа со LOT артикли е потребна улога LOT оператор.")
        End If
    End Sub

    ''' <summary>
    ''' The suffix goes into both table names before any year: Suffix "_advance" gives
    ''' "outgoing_invoices_advance" and "outgoing_invoice_items_advance". With Year_Suffix and a
    ''' 2024 date, Create_Invoice_Document turns them into
    ''' "&lt;Prefix&gt;outgoing_invoices_advance_2024", the form ExtractBaseTableName undoes.
    ''' </summary>
    Public Function Create_Invoice(Company As Company, ByRef DocX As DocumentX, Suffix As String, Year_Suffix As Boolean) As Data_Out
        Return Create_Invoice_Document(Company, DocX, $"outgoing_invoices{Suffix}", $"outgoing_invoice_items{Suffix}", Year_Suffix)
    End Function
    ''' <summary>
    ''' Builds one invoice, with all its items, from the Company argument's Prefix and connection
    ''' rather than from this instance's, and sends it as Register_Invoices. The request is repeated
    ''' as long as each failure is a missing table that gets created; any other failure throws with
    ''' the server's message.
    ''' </summary>
    Public Function Create_Invoice_Document(Company As Company, ByRef DocX As DocumentX, Base_Table As String, Items_Table As String, Year_Suffix As Boolean) As Data_Out
        Dim list As New List(Of New_Invoice_Data)

        ' With Year_Suffix, DocX.Date must have a value, or .Value throws before any request is
        ' built.
        Dim o = If(Year_Suffix, "_" & DocX.Date.Value.Year.ToString, "")
        Dim New_Invoice As New New_Invoice_Data() With
                                {
                                 .Base_Table = $"{Company.Prefix}{Base_Table}{o}",
                                 .Items_Table = $"{Company.Prefix}{Items_Table}{o}",
                                 .Client_ID = DocX.Client_ID,
                                 .Date = DocX.Date,
                                 .Expire_Date = DocX.Expire_Date,
                                 .Currency_ID = DocX.Currency_ID,
                                 .Currency_Rate = DocX.Currency_Rate,
                                 .Note = If(DocX.Note, ""),
                                 .Subject_ID = DocX.Subject_ID.GetValueOrDefault(),
                                 .Subject_Type = DocX.Type_ID.GetValueOrDefault(),
                                 .Invoice_Type = DocX.Invoice_Type.ToString(),
                                 .Tax_Free = DocX.Tax_Free.GetValueOrDefault(),
                                 .Fiscal = DocX.Fiscal,
                                 .Document_Date = DocX.Date,
                                 .Document_Number = If(DocX.Document_Number, ""),
                                 .PC_Name = Environment.MachineName
                                 }
        For Each Item In DocX.Items
            Dim price_base As Double = 0
            Try
                ' A missing Price_Base makes .Value throw, and the empty Catch leaves price_base
                ' at 0.
                price_base = CDbl(Item.Price_Base.Value)
            Catch ex As Exception

            End Try

            Dim newitem As New New_Invoice_Item_Data() With
                                {
                                 .Article_ID = Item.Article.ID,
                                 .Client_ID = DocX.Client_ID,
                                 .Price_Out = Item.Price_Out,
                                 .Tax_Percent = CByte(Math.Max(0D, Math.Min(100D, Item.Tax_Out.GetValueOrDefault()))),
                                 .Tax_Out = CByte(Math.Max(0D, Math.Min(100D, Item.Tax_Out.GetValueOrDefault()))),
                                 .Quantity = Item.Quantity,
                                 .Price_Base = price_base,
                                 .Name = If(Item.Name, ""),
                                 .Unit = If(Item.Unit, ""),
                                 .Code = Item.Code,
                                 .Supplier_Code = If(Item.Supplier_Code, ""),
                                 .Barcode = If(Item.Barcode, ""),
                                 .Variations = If(Item.Variations, ""),
                                 .Note = If(Item.Note, ""),
                                 .Date = DocX.Date,
                                 .PC_Name = Environment.MachineName,
                                 .Currency_ID = CByte(Math.Max(0, Math.Min(255, DocX.Currency_ID.GetValueOrDefault()))),
                                 .Currency_Rate = DocX.Currency_Rate
                                 }
            New_Invoice.Items.Add(newitem)
        Next
        list.Add(New_Invoice)
        Dim New_Invoices As New New_Invoices_Data With {
                                    .Database = Company.Parent_Connection.Database,
                                    .List = list
                                    }
        Dim request = New Data_In(Company.Parent_Connection.User, Operation_Type.Register_Invoices) With {
                                .New_Invoices_Data = New_Invoices
                                }
        Dim rezult As Data_Out
Retrying:
        rezult = Get_Data(request, Company.Parent_Connection.Server_Address)
        If Not rezult.Success Then
            ' Parent_Connection.Company is this instance after either binding constructor, since
            ' both set it. The retry resends the same request object unchanged.
            If Parent_Connection.Company.Solved_Exception(New Exception(rezult.Message)) Then GoTo Retrying Else Throw New Exception(rezult.Message)
        End If
        Return rezult
    End Function
    ''' <summary>
    ''' Registers a sale, or a return when Returning is set, as one document. Lot items are detected
    ''' (and flagged) first; outside the compliance flow the caller then needs LOT operator rights.
    ''' On success Doc gets the server's UID and number. The operation is Register_Compliant_Sale
    ''' for the compliance flow, Register_Outgoing_Lot when lot items are present, and Register_Sale
    ''' otherwise.
    ''' </summary>
    Public Sub Sale(Doc As DocumentX, Paid_Amount As Decimal, Payment_Method As Payment_Method, Wirehouse_ID As Integer, Returning As Boolean, Note As String, Optional Use_Magmath6_Compliance_Flow As Boolean = False, Optional Legal_Record_Type As String = "ET", Optional Request_ID As String = Nothing)
        Dim list As New List(Of New_Invoice_Data)
        Dim hasLotItems = HasLotEnabledItems(Doc.Items)
        If hasLotItems AndAlso Not Use_Magmath6_Compliance_Flow Then EnsureLotOperatorAccess()

        Dim Client_ID = 0
        Try
            ' A missing Client_ID makes .Value throw, and the empty Catch leaves the client as 0.
            Client_ID = Doc.Client_ID.Value
        Catch ex As Exception

        End Try

        Dim Date_ = If(Doc.Date, DateTime.Now)
        ' The expiry is the document date plus Invoice_Expire_Days, so with 15 days a sale on day
        ' D expires on D+15.
        Dim Expire_Date = Date_.AddDays(Invoice_Expire_Days)

        ' A non-blank Note argument replaces the document's own note; otherwise the document note,
        ' or "", is used.
        Dim Note_ = If(String.IsNullOrWhiteSpace(Note), If(Doc.Note, ""), Note)
        Dim New_Invoice As New New_Invoice_Data With
                                {
                                .Request_ID = If(Not String.IsNullOrWhiteSpace(Request_ID), Request_ID, System.Guid.NewGuid().ToString("D")),
                                .Legal_Record_Type = If(String.Equals(Legal_Record_Type, "METG", StringComparison.OrdinalIgnoreCase), "METG", "ET"),
                                .Invoice_Type = If(Returning, "SALE_RETURN", "SALE"),
                                .Base_Table = $"{Prefix}sales_{Doc.Date.Value.Year}",
                                .Items_Table = $"{Prefix}sale_items_{Doc.Date.Value.Year}",
                                .Change_Stock = True,
                                .Paid_Amount = Paid_Amount,
                                .Payment_Method = Payment_Method,
                                .Client_ID = Client_ID,
                                .Date = Date_,
                                .Expire_Date = Expire_Date,
                                .PC_Name = Environment.MachineName,
                                .Fiscal = Doc.Fiscal,
                                .Note = Note_,
                                .Warehouse_ID = Wirehouse_ID,
                                .Subject_ID = Doc.Subject_ID.GetValueOrDefault(),
                                .Subject_Type = Doc.Type_ID.GetValueOrDefault()
                                }
        For Each Item In Doc.Items.ToList
            Dim price_in As Double = 0
            Dim price_base As Double = 0
            Try
                price_in = CDbl(Item.Price_In.Value)
            Catch ex As Exception
            End Try
            Try
                price_base = CDbl(Item.Price_Base.Value)
            Catch ex As Exception
            End Try

            Dim newitem As New New_Invoice_Item_Data() With
                                    {
                                    .Article_ID = Item.Article_ID,
                                    .Quantity = If(Returning, -Item.Quantity, Item.Quantity),
                                    .Client_ID = New_Invoice.Client_ID,
                                    .Price_Base = price_base,
                                    .Price_In = price_in,
                                    .Price_Out = Item.Price_Out,
                                    .Tax_Percent = Item.Tax_Out,
                                    .Tax_Out = Item.Tax_Out,
                                    .Note = Item.Note,
                                    .Warehouse_ID = Wirehouse_ID,
                                    .Lot_Enabled = Item.Lot_Enabled,
                                    .Lot_Code = Item.Lot_Code,
                                    .Lot_Code_Override = Item.Lot_Code_Override,
                                    .Lot_Expiry_Date = Item.Lot_Expiry_Date,
                                    .Preferred_Lot_ID = Item.Preferred_Lot_ID,
                                    .Preferred_Lot_Code = Item.Preferred_Lot_Code,
                                    .Lot_Override_Used = Item.Lot_Override_Used,
                                    .Lot_Allocation_JSON = Item.Lot_Allocation_JSON
                                    }
            New_Invoice.Items.Add(newitem)
        Next
        list.Add(New_Invoice)
        Dim New_Invoices As New New_Invoices_Data With {
                                    .Database = Me.Parent_Connection.Database,
                                    .Prefix = Me.Prefix,
                                    .List = list,
                                    .Lot_Settings = GetCompanyLotSettings()
                                    }
        Dim Lot_Operation = Operation_Type.Register_Sale
        ' The compliance flow takes precedence over the lot operation, even when lot items are
        ' present.
        If Use_Magmath6_Compliance_Flow Then
            Lot_Operation = Operation_Type.Register_Compliant_Sale
        ElseIf hasLotItems Then
            Lot_Operation = Operation_Type.Register_Outgoing_Lot
        End If
        Dim request = New Data_In(Me.Parent_Connection.User, Lot_Operation) With {
                                .New_Invoices_Data = New_Invoices
                                }
        Dim Stock_Migration_Fallback_Used As Boolean = False
Retrying:
        Dim rezult = Get_Data(request, Me.Parent_Connection.Server_Address)
        If rezult.Success Then
            ' .Value throws if a successful response carries no UID or number.
            Doc.UID = rezult.First_UID.Value
            Doc.Number = rezult.First_Number.Value
        Else
            ' The compliance flow never retries, and any other flow retries at most once, after a
            ' single missing-table fix.
            If Use_Magmath6_Compliance_Flow OrElse Stock_Migration_Fallback_Used Then Throw New Exception(rezult.Message)
            ' Reaching Solved_Exception this way needs Doc.Parent_Documents and its connection's
            ' Company to be set; otherwise a null reference is thrown instead of the server's
            ' message.
            If Doc.Parent_Documents.Parent_Connection.Company.Solved_Exception(New Exception(rezult.Message)) Then Stock_Migration_Fallback_Used = True : GoTo Retrying Else Throw New Exception(rezult.Message)
        End If
    End Sub
    ''' <summary>
    ''' Registers a goods receipt, or a customer return when Customer_Return is set, into the
    ''' incomings or returnings tables for the document's year. The warehouse comes from
    ''' Parent_Connection. Lot items need operator rights and an expiry date. On success Doc gets
    ''' the server's UID and number, and the cached article stock is raised by each item's quantity.
    ''' </summary>
    Public Function Register_Magmat_Incoming(Doc As DocumentX, PC_Name As String, Optional Use_Compliant_Magmath6_Flow As Boolean = False, Optional Legal_Record_Type As String = Nothing, Optional Customer_Return As Boolean = False, Optional Request_ID As String = Nothing) As Boolean
        Dim list As New List(Of New_Invoice_Data)
        ' A blank argument takes Default_Legal_Record_Type, and the value is trimmed and
        ' upper-cased, so " metg " becomes "METG". Anything but PLT or METG throws
        ' ArgumentException before any request is built.
        Dim legalRecordType = If(String.IsNullOrWhiteSpace(Legal_Record_Type), Default_Legal_Record_Type, Legal_Record_Type).Trim().ToUpperInvariant()
        If legalRecordType <> "PLT" AndAlso legalRecordType <> "METG" Then Throw New ArgumentException("Невалиден тип на законска евиденција. Дозволени вредности се PLT и METG.", NameOf(Legal_Record_Type))

        Dim Client_ID = 0
        Try
            Client_ID = Doc.Client_ID.Value
        Catch ex As Exception
        End Try

        ' Missing dates fall back to now, but the table names below use Doc.Document_Date.Value,
        ' so Document_Date must still be set.
        Dim Document_Date = If(Doc.Document_Date, DateTime.Now)
        Dim Expire_Date = If(Doc.Expire_Date, DateTime.Now)
        Dim New_Invoice As New New_Invoice_Data() With
                                {
                                .Request_ID = If(Not String.IsNullOrWhiteSpace(Request_ID), Request_ID, System.Guid.NewGuid().ToString("D")),
                                .Legal_Record_Type = legalRecordType,
                                .Received_At = DateTime.Now,
                                .Base_Table = If(Not Customer_Return, $"{Prefix}incomings_{Doc.Document_Date.Value.Year}", $"{Prefix}returnings_{Doc.Document_Date.Value.Year}"),
                                .Items_Table = If(Not Customer_Return, $"{Prefix}incoming_items_{Doc.Document_Date.Value.Year}", $"{Prefix}returning_items_{Doc.Document_Date.Value.Year}"),
                                .Client_ID = Client_ID,
                                .Document_Date = Document_Date,
                                .Document_Number = Doc.Document_Number,
                                .Invoice_Type = If(Customer_Return, "CUSTOMER_RETURN", "INCOMING"),
                                .Fiscal = Doc.Fiscal,
                                .Expire_Date = Expire_Date,
                                .Note = Doc.Note,
                                .PC_Name = PC_Name,
                                .Warehouse_ID = Parent_Connection.Warehouse_ID.GetValueOrDefault()
                                }
        ' As in Sale: before the items are copied, so the Lot_Enabled flags it sets from the
        ' article settings reach the request and the expiry check below.
        Dim hasLotItems = HasLotEnabledItems(Doc.Items)
        Dim ItemIndex As Integer = 0
        For Each Item In Doc.Items.ToList
            ' Line numbers start at 1 and follow Doc.Items order.
            ItemIndex += 1
            Dim price_in As Double = 0
            Dim price_out As Double = 0
            Dim tax_in As Double = 0
            Dim tax_out As Double = 0
            ' Each missing price or tax makes .Value throw, and the empty Catch leaves the value
            ' at 0.
            Try
                price_in = CDbl(Item.Price_In.Value)
            Catch ex As Exception
            End Try
            Try
                price_out = CDbl(Item.Price_Out.Value)
            Catch ex As Exception
            End Try
            Try
                tax_in = CDbl(Item.Tax_In.Value)
            Catch ex As Exception
            End Try
            Try
                tax_out = CDbl(Item.Tax_Out.Value)
            Catch ex As Exception
            End Try

            Dim newitem As New New_Invoice_Item_Data() With
                                    {
                                    .Line_Number = ItemIndex,
                                    .Article_ID = Item.Article_ID.Value,
                                    .Quantity = Item.Quantity,
                                    .Price_In = price_in,
                                    .Price_Base = If(Item.Price_Base.HasValue AndAlso Item.Price_Base.Value > 0, CType(Item.Price_Base.Value, Double), If(tax_in <> 0, price_in / (1 + tax_in / 100), price_in)),
                                    .Discount_Percent = 0,
                                    .Price_Out = price_out,
                                    .Tax_In = tax_in,
                                    .Tax_Out = tax_out,
                                    .Note = Item.Note,
                                    .Name = Item.Name,
                                    .Unit = Item.Unit,
                                    .Code = Item.Code,
                                    .Supplier_Code = Item.Supplier_Code,
                                    .Barcode = Item.Barcode,
                                    .Client_ID = [New_Invoice].Client_ID,
                                    .Warehouse_ID = [New_Invoice].Warehouse_ID,
                                    .Variations = Item.Variations,
                                    .Lot_Enabled = Item.Lot_Enabled,
                                    .Lot_Code = Item.Lot_Code,
                                    .Lot_Code_Override = Item.Lot_Code_Override,
                                    .Lot_Expiry_Date = Item.Lot_Expiry_Date,
                                    .Preferred_Lot_ID = Item.Preferred_Lot_ID,
                                    .Preferred_Lot_Code = Item.Preferred_Lot_Code,
                                    .Lot_Override_Used = Item.Lot_Override_Used,
                                    .Lot_Allocation_JSON = Item.Lot_Allocation_JSON
                                    }
            New_Invoice.Items.Add(newitem)
        Next
        list.Add(New_Invoice)
        ' The checks run only after all items are built and before anything is sent, so a missing
        ' expiry on any lot item throws and nothing is registered.
        If hasLotItems Then
            EnsureLotOperatorAccess()
            For Each lotItem In New_Invoice.Items.Where(Function(item) item.Lot_Enabled.GetValueOrDefault(False))
                If Not lotItem.Lot_Expiry_Date.HasValue Then
                    Throw New InvalidOperationException("Рокот на траење е задолжителен за секој LOT артикл.")
                End If
            Next
        End If
        Dim New_Invoices As New New_Invoices_Data With {
                                    .Database = Me.Parent_Connection.Database,
                                    .Prefix = Me.Prefix,
                                    .List = list,
                                    .Lot_Settings = GetCompanyLotSettings()
                                    }
        ' As in Sale, the compliance flow takes precedence over the lot operation.
        Dim Lot_Operation = Operation_Type.Register_Incoming
        If Use_Compliant_Magmath6_Flow Then
            Lot_Operation = Operation_Type.Register_Compliant_Incoming
        ElseIf hasLotItems Then
            Lot_Operation = Operation_Type.Register_Incoming_Lot
        End If
        Dim Request = New Data_In(Me.Parent_Connection.User, Lot_Operation) With {
                                .New_Invoices_Data = New_Invoices
                                }
        ' Counts only duplicate-number retries, which are capped at 25. Missing-table retries are
        ' not counted.
        Dim Duplicate_Number_Retries As Integer = 0
Retrying:
        Dim Rezult As Data_Out
        Rezult = Get_Data(Request, Me.Parent_Connection.Server_Address)
        If Rezult.Success Then
            Doc.UID = Rezult.First_UID.Value
            Doc.Number = Rezult.First_Number.Value
            ' After success the document is attached to a new DocumentXs for this connection.
            Doc.Parent_Documents = New DocumentXs(Parent_Connection, "", "")
            Dim Update_Columns As New List(Of Insert_Pair)

            ' Updates only the cached article list, creating or loading it if needed. A Nothing
            ' On_Stock counts as 0, so stock 5 plus a received quantity of 3 gives 8. Articles
            ' missing from the cache are skipped.
            If Me.Articles Is Nothing Then Me.Articles = New Articles(Me)
            If Me.Articles.List Is Nothing Then Me.Articles.Reload(False)
            For Each item In New_Invoice.Items
                Dim Artikal = Me.Articles.List.Find(Function(x) x.ID = item.Article_ID)
                If Artikal IsNot Nothing Then Artikal.On_Stock = If(Artikal.On_Stock, 0) + item.Quantity
            Next
            Return True
        Else
            If Not Solved_Exception(New Exception(Rezult.Message)) Then
                ' The request is resent unchanged, Request_ID included, up to 25 times; the 26th
                ' duplicate, or any other unsolved error, throws the server's message.
                If IsDuplicateDocumentNumberMessage(Rezult.Message) AndAlso Duplicate_Number_Retries < 25 Then
                    Duplicate_Number_Retries += 1
                    GoTo Retrying
                End If
                Throw New Exception(Rezult.Message)
            End If
            ' Reached after Solved_Exception has created the missing table; the same request is
            ' sent again.
            GoTo Retrying
        End If
    End Function
    ''' <summary>
    ''' Sends a return document into the returnings tables using the Register_Incoming operation. It
    ''' sets no Prefix in the request data, no lot settings and no retry, so any failure throws the
    ''' server's message. On success Doc gets the server's UID and number, and the cached stock
    ''' rises by each quantity, as in Register_Magmat_Incoming.
    ''' </summary>
    Public Function Register_Returning(Doc As DocumentX)
        Dim list As New List(Of New_Invoice_Data)
        Dim Client_ID = 0
        Try
            Client_ID = Doc.Client_ID.Value
        Catch ex As Exception
        End Try

        ' Date_ falls back to now, but the table names use Doc.Document_Date.Value, so
        ' Document_Date must be set.
        Dim Date_ = If(Doc.Document_Date, DateTime.Now)
        Dim Expire_Date = If(Doc.Expire_Date, DateTime.Now)
        Dim New_Invoice As New New_Invoice_Data() With
                                {
                                .Base_Table = $"{Prefix}returnings_{Doc.Document_Date.Value.Year}",
                                .Items_Table = $"{Prefix}returning_items_{Doc.Document_Date.Value.Year}",
                                .Client_ID = Client_ID,
                                .Date = Date_,
                                .Expire_Date = Expire_Date,
                                .PC_Name = ""
                                }
        For Each Item In Doc.Items.ToList
            Dim price_in As Double = 0
            Dim price_out As Double = 0
            Dim tax_in As Double = 0
            Dim tax_out As Double = 0
            Try
                price_in = CDbl(Item.Price_In.Value)
            Catch ex As Exception
            End Try
            Try
                price_out = CDbl(Item.Price_Out.Value)
            Catch ex As Exception
            End Try
            Try
                tax_in = CDbl(Item.Tax_In.Value)
            Catch ex As Exception
            End Try
            Try
                tax_out = CDbl(Item.Tax_Out.Value)
            Catch ex As Exception
            End Try

            Dim newitem As New New_Invoice_Item_Data() With
                                    {
                                    .Article_ID = Item.Article_ID.Value,
                                    .Quantity = Item.Quantity,
                                    .Price_In = price_in,
                                    .Price_Out = price_out,
                                    .Tax_In = tax_in,
                                    .Tax_Out = tax_out,
                                    .Note = Item.Note,
                                    .Name = Item.Name,
                                    .Unit = Item.Unit,
                                    .Code = Item.Code,
                                    .Supplier_Code = Item.Supplier_Code,
                                    .Barcode = Item.Barcode,
                                    .Client_ID = [New_Invoice].Client_ID,
                                    .Variations = Item.Variations
                                    }
            New_Invoice.Items.Add(newitem)
        Next
        list.Add(New_Invoice)
        Dim New_Invoices As New New_Invoices_Data With {
                                    .Database = Me.Parent_Connection.Database,
                                    .List = list
                                    }
        Dim request = New Data_In(Me.Parent_Connection.User, Operation_Type.Register_Incoming) With {
                                .New_Invoices_Data = New_Invoices
                                }
        Dim Rezult As Data_Out
        Rezult = Get_Data(request, Me.Parent_Connection.Server_Address)
        If Rezult.Success Then
            Doc.UID = Rezult.First_UID.Value
            Doc.Number = Rezult.First_Number.Value
            If Me.Articles Is Nothing Then Me.Articles = New Articles(Me)
            If Me.Articles.List Is Nothing Then Me.Articles.Reload(False)
            For Each item In New_Invoice.Items
                Dim Artikal = Me.Articles.List.Find(Function(x) x.ID = item.Article_ID)
                If Artikal IsNot Nothing Then Artikal.On_Stock = If(Artikal.On_Stock, 0) + item.Quantity
            Next
            Return True
        Else
            Throw New Exception(Rezult.Message)
        End If
    End Function
    Public Function Register_Magmat_Incoming(lst As List(Of DocumentXItem), User_ID As Integer, Client_ID As Integer, Warehouse_ID As Integer, Document_Number As String, Document_Date As Date, Expire_Date As Date, Note As String, PC_Name As String, Fiscal As Boolean, Type As DocumentType, ByRef Number As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Hands out values from a counter kept as the "&lt;Prefix&gt;barcode13" setting. A missing,
    ''' unparseable or out-of-range value restarts at 200000000001. The value read is returned, and
    ''' the next one is saved: 200000000005 returns 200000000005 and stores 200000000006, while
    ''' 999999999999 is returned and the counter wraps to 200000000001.
    ''' </summary>
    Public Function GetBarcode13() As Long
        Dim counter As Long
        If Not Long.TryParse(GetSettings(Prefix & "barcode13", 200000000001), counter) OrElse counter < 200000000001 OrElse counter > 999999999999 Then
            counter = 200000000001
        End If
        Dim rezult = If(counter >= 999999999999, 200000000001, counter + 1)
        ' The Long is converted to a string for SaveSettings; a failed save throws, so the counter
        ' is not returned unless the next value was stored.
        SaveSettings(Prefix & "barcode13", rezult)
        Return counter
    End Function
    ''' <summary>
    ''' The suffix goes after the year, unlike Create_Invoice: Suffix "_x" with a 2024 date gives
    ''' "&lt;Prefix&gt;offers_2024_x". DocX.Date and every item's Price_Out must have values, or
    ''' .Value throws. There is no missing-table retry, and the raw Data_Out is returned to the
    ''' caller.
    ''' </summary>
    Public Function Create_Offer(UC As User_Connection, ByRef DocX As DocumentX, Suffix As String) As Data_Out
        Dim list As New List(Of New_Invoice_Data)
        Dim o As String = "_" & DocX.Date.Value.Year.ToString
        Dim New_Invoice As New New_Invoice_Data() With
                                 {
                                 .Base_Table = $"{Prefix}offers{o}{Suffix}",
                                 .Items_Table = $"{Prefix}offer_items{o}{Suffix}",
                                 .Client_ID = DocX.Client_ID,
                                 .Date = DocX.Date,
                                 .Expire_Date = DocX.Expire_Date,
                                 .PC_Name = ""
                                 }
        For Each Item In DocX.Items
            Dim price_base As Double = 0
            Try
                price_base = CDbl(Item.Price_Base.Value)
            Catch ex As Exception

            End Try

            Dim newitem As New New_Invoice_Item_Data() With
                                {
                                 .Article_ID = Item.Article.ID,
                                 .Client_ID = DocX.Client_ID,
                                 .Price_Out = Item.Price_Out.Value,
                                 .Tax_Percent = Item.Tax_Out,
                                 .Quantity = Item.Quantity,
                                 .Price_Base = price_base
                                 }
            New_Invoice.Items.Add(newitem)
        Next
        list.Add(New_Invoice)
        Dim New_Invoices As New New_Invoices_Data With {
                                    .Database = Me.Parent_Connection.Database,
                                    .List = list
                                    }
        Dim request = New Data_In(Me.Parent_Connection.User, Operation_Type.Register_Invoices) With {
                                .New_Invoices_Data = New_Invoices
                                }
        Return Get_Data(request, Me.Parent_Connection.Server_Address)
    End Function
    Public Function Get_Accountant_Client_States() As Accountant_Client_States_Out
        ' Sends this company's Database and Prefix, so the server can tell this company's prefixed
        ' tables from others in the same database.
        Dim request = New Data_In(Me.Parent_Connection.User, Operation_Type.Get_Accounatn_Client_States) With {
            .Accountant_Client_States = New Accountant_Client_States With {
                .Database = Me.Database, .Prefix = Me.Prefix
                }
            }
        Return Get_Data(request, Parent_Connection.Server_Address).Accountant_Client_States_Result
    End Function
End Class
