Imports Newtonsoft.Json
Public Class Warehouse

        Public Parent_Connection As User_Connection
        Property Articles As List(Of Article)
        Public Property ID As Integer
        Public Property Name As String
        Public Property Address As String
        Public Property Number As String
        Public Property City As String
        Public Property Country As String
        Public Property Source As String
        Public Property Target As String
        Public Property Last_Census_Date As Date?
        Public Property Last_Census_ID As Integer
        Public Sub New(Connection As User_Connection)
            Parent_Connection = Connection
        End Sub
        Public Sub GetArticles()
        End Sub

        Public Function Get_Uncensused(Min_Date As Date?) As List(Of Warehouse_Stock_Item)

            Dim request As New Data_In(Parent_Connection.User, Operation_Type.Get_Uncensused_Quantities) With {
                .Uncensused_Quantities = New Uncensused_Quantities_In With {
                    .Database = Parent_Connection.Database,
                    .From_Date = Min_Date
                }
            }

            Dim result As Data_Out = Zallavex_Module.Get_Data(request, Parent_Connection.Server_Address)
            ' A failed call returns Nothing rather than throwing, so callers must check for it; a
            ' successful call with no result list yields an empty list instead.
            If Not result.Success Then
                Return Nothing
            End If

            Dim a As List(Of Uncensused_Quantities_Out) = If(result.Uncensused_Quantities_Result, New List(Of Uncensused_Quantities_Out))
            Dim Stock_Items = New List(Of Warehouse_Stock_Item)

            For Each g In a.GroupBy(Function(x) New With {Key .ArticleID = x.I, Key .Fiscal = x.F})
                Dim C As New Warehouse_Stock_Item With {.Article_ID = g.Key.ArticleID, .Fiscal = g.Key.Fiscal}
                For Each i In g
                    ' T is trimmed and lowercased, so " Sale " counts as sale, while a Nothing or
                    ' unrecognised T adds nothing; e.g. rows with I=5, F=True, T=sale and Q of 2
                    ' and 3 give Article_ID 5, Fiscal True, Sold 5.
                    Select Case (If(i.T, String.Empty)).Trim().ToLowerInvariant()
                        Case "incoming"
                            If i.F Then C.Received += i.Q Else C.Received_Gray += i.Q
                        Case "returned"
                            If i.F Then C.Returned += i.Q Else C.Returned_Gray += i.Q
                        Case "sale"
                            If i.F Then C.Sold += i.Q Else C.Sold_Gray += i.Q
                        Case "produced"
                            If i.F Then C.Produced += i.Q Else C.Produced_Gray += i.Q
                        Case "spent"
                            If i.F Then C.Spent += i.Q Else C.Spent_Gray += i.Q
                    End Select

                Next
                Stock_Items.Add(C)
            Next
            Return Stock_Items

        End Function

    End Class

''' <summary>
''' Get_Uncensused fills Article_ID, Fiscal and the movement counters; Warehouse_ID and the
''' On_Census pair keep their default zero there.
''' </summary>
Public Class Warehouse_Stock_Item
    Public Property Warehouse_ID As Integer
    Public Property Article_ID As Integer
    Public Property On_Census As Decimal
    Public Property On_Census_Gray As Decimal
    Public Property Received As Decimal
    Public Property Received_Gray As Decimal
    Public Property Sold As Decimal
    Public Property Sold_Gray As Decimal
    Public Property Produced As Decimal
    Public Property Produced_Gray As Decimal
    Public Property Spent As Decimal
    Public Property Spent_Gray As Decimal
    Public Property Returned As Decimal
    Public Property Returned_Gray As Decimal
    Public Property Fiscal As Boolean
End Class

Public Class Warehouses
    Dim XX As Company
    Public List As New List(Of Warehouse)
    Sub New(Company As Company)
        XX = Company
    End Sub
    ''' <summary>
    ''' Indexes List directly, so an index outside 0 to Count-1 raises ArgumentOutOfRangeException.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Warehouse
        Get
            Return List(index)
        End Get
        Set(value As Warehouse)
            List(index) = value
        End Set
    End Property

    Public Sub Read(Reload As Boolean)


    End Sub
    Public Sub Register(
                Name As String,
                Address As String,
                Number As String,
                City As String,
                Country As String,
                Source As String,
                Target As String
                        )

        Read(True)
    End Sub

End Class
