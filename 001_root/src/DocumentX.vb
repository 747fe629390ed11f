''' <summary>
''' A sales or incoming document with its items. Amounts are worked out from Items, where each
''' item's Price_Out is the unit price including VAT.
''' </summary>
Public Class DocumentX

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Points Parent_Documents at the connection with the base tables of the direction: outgoing
    ''' invoices for Out, incomings for In.
    ''' </summary>
    Public Sub New(connection As User_Connection, direction As Item_Direction)
        If direction = Item_Direction.Out Then
            Parent_Documents = New DocumentXs(connection, "outgoing_invoices", "outgoing_invoice_items")
        Else
            Parent_Documents = New DocumentXs(connection, "incomings", "incoming_items")
        End If
    End Sub

    Public Property ID As Integer?
    Public Property UID As Integer?
    Public Property Number As Integer?
    Public Property Parent_Documents As DocumentXs
    Public Property Items As New List(Of DocumentXItem)

    Public Property [Date] As Date?
    Public Property Document_Date As Date?
    Public Property Expire_Date As Date?
    Public Property Document_Number As String
    Public Property Invoice_Type As InvoiceType
    Public Property Fiscal As Boolean
    Public Property Tax_Free As Boolean?
    Public Property Vat_Legal_Basis As String
    ''' <summary>
    ''' Free text. An incoming forex document may carry its calculation as
    ''' "FOREX_CALCULATION=&lt;json&gt;" here when Forex_Note is empty.
    ''' </summary>
    Public Property Note As String
    Public Property Forex_Note As String
    ''' <summary>
    ''' Appended to the items table name in the history log, e.g. "_2024".
    ''' </summary>
    Public Property Year_Sufix As String

    Public Property Client_ID As Integer?
    Public Property Client_Name As String
    Public Property Client_Address As String
    Public Property Subject_ID As Integer?
    Public Property Subject_Type As Integer?
    Public Property Subject_Display_Name As String
    Public Property Type_ID As Integer?
    Public Property Currency_ID As Integer?
    ''' <summary>
    ''' 1 for the home currency.
    ''' </summary>
    Public Property Currency_Rate As Decimal = 1D
    Public Property Authorized_Signatory As String
    Public Property Place_Of_Issue As String

    Public Property EInvoice_Turnover_Date As Date?
    Public Property EInvoice_Reference_Number As String
    Public Property EInvoice_Reference_Date As Date?
    Public Property EInvoice_Correction_Reason As String
    Public Property EInvoice_Advance_Amount As Decimal?

    ''' <summary>
    ''' The client with ID Client_ID from the company's Clients, else from the connection's own
    ''' Clients when it is a VelriMex_Root. Nothing when there is no Client_ID, no such list or no
    ''' such client.
    ''' </summary>
    Public ReadOnly Property Client As Client
        Get
            If Not Client_ID.HasValue Then Return Nothing
            Dim connection = Parent_Documents?.Parent_Connection
            Dim found = connection?.Company?.Clients?.List?.Find(Function(x) x IsNot Nothing AndAlso x.ID = Client_ID.Value)
            If found Is Nothing Then
                found = TryCast(connection, VelriMex_Root)?.Clients?.List?.Find(Function(x) x IsNot Nothing AndAlso x.ID = Client_ID.Value)
            End If
            Return found
        End Get
    End Property

    ''' <summary>
    ''' Total including VAT, the sum of the items' Amount_Out. With taxRate only the items at that
    ''' rate count, e.g. Amount_Out(18D) is the gross of the 18% lines.
    ''' </summary>
    Public Function Amount_Out(Optional taxRate As Decimal? = Nothing) As Decimal
        Return ItemsAt(taxRate).Sum(Function(item) item.Amount_Out)
    End Function

    ''' <summary>
    ''' VAT contained in the gross amounts: per item gross - gross / (1 + rate / 100), unrounded.
    ''' 118 at 18% holds 18. With taxRate only the items at that rate count.
    ''' </summary>
    Public Function Tax_Out_Amount(Optional taxRate As Decimal? = Nothing) As Decimal
        Return ItemsAt(taxRate).Sum(Function(item)
                                        Dim rate = ItemTaxRate(item)
                                        Dim gross = item.Amount_Out
                                        If rate = 0D Then Return 0D
                                        Return gross - gross / (1D + rate / 100D)
                                    End Function)
    End Function

    ''' <summary>
    ''' An item's rate is Tax_Out, else Tax_Percent, else 0, the rule the invoice print uses.
    ''' </summary>
    Private Shared Function ItemTaxRate(item As DocumentXItem) As Decimal
        Return If(item.Tax_Out, If(item.Tax_Percent, 0D))
    End Function

    Private Function ItemsAt(taxRate As Decimal?) As IEnumerable(Of DocumentXItem)
        Dim present = If(Items, New List(Of DocumentXItem)).Where(Function(item) item IsNot Nothing)
        If Not taxRate.HasValue Then Return present
        Return present.Where(Function(item) ItemTaxRate(item) = taxRate.Value)
    End Function
End Class
