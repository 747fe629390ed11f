' Holds the request shapes, read and written with Json.NET, for device reads, peripheral actions,
' reports and receipts. Each names a Port and Baud and may carry an ExpectedSerial. Only
' DeviceModel is marked NullValueHandling.Ignore, so a null model is left out of serialized JSON
' instead of written as null.
Imports Newtonsoft.Json
Imports root.Fiscals.Accent.PF550

Friend NotInheritable Class Pf550ReadRequest
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)> Public Property DeviceModel As String
    Public Property Port As String
    Public Property Baud As Integer
    Public Property Query As String
    Public Property Number As Integer
    Public Property EndNumber As Integer
    Public Property MaxLines As Integer
    Public Property ExpectedSerial As String
    Public Property FromDate As String
    Public Property ToDate As String
    Public Property DocumentTypes As String
    Public Property MemoryOnly As Boolean
End Class

Friend NotInheritable Class Pf550PeripheralRequest
    Public Property Port As String
    Public Property Baud As Integer
    Public Property Action As String
    Public Property Text As String
    Public Property Lines As Integer
    Public Property ExpectedSerial As String
End Class

Friend NotInheritable Class Pf550ReportRequest
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)> Public Property DeviceModel As String
    Public Property Port As String
    Public Property Baud As Integer
    Public Property Kind As String
    Public Property ExpectedSerial As String
    Public Property Amount As Decimal
End Class

Friend NotInheritable Class Pf550ReceiptRequest
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)> Public Property DeviceModel As String
    Public Property Port As String
    Public Property Baud As Integer
    Public Property OperationId As Guid
    Public Property Kind As String
    Public Property OperatorNumber As Integer
    Public Property OperatorPassword As String
    Public Property TillNumber As Integer
    Public Property ExpectedSerial As String
    ''' <summary>
    ''' When the JSON omits these fields, Json.NET keeps the initialized values. A bare request
    ''' therefore describes one line of quantity 1 at 10, with an expected rate of 18 and "cash" as
    ''' PaymentMethod.
    ''' </summary>
    Public Property Description As String = "ТЕСТ АРТИКЛ"
    Public Property UnitPrice As Decimal = 10D
    Public Property Quantity As Decimal = 1D
    Public Property ExpectedTaxRate As Decimal = 18D
    ''' <summary>
    ''' These are nullable, so an absent reference to an original stays Nothing and is told apart
    ''' from a zero Guid or document number 0.
    ''' </summary>
    Public Property OriginalOperationId As Guid?
    Public Property OriginalDocumentNumber As Integer?
    Public Property Items As SaleLine()
    Public Property PaymentMethod As String = "cash"
    Public Property ExpectedTaxNumber As String
End Class
