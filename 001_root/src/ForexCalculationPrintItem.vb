''' <summary>
''' One printed row of a forex (import) calculation: the document item's code, name, unit and
''' quantity beside the amounts of the matching row of the calculation JSON. Totals are for the
''' whole quantity.
''' </summary>
Public Class ForexCalculationPrintItem
    Public Property Code As Integer
    Public Property Name As String
    Public Property Unit As String
    Public Property Quantity As Decimal
    ''' <summary>
    ''' Unit price in the foreign currency.
    ''' </summary>
    Public Property PriceInForeign As Decimal
    Public Property ForeignTotal As Decimal
    ''' <summary>
    ''' Additional costs of the row.
    ''' </summary>
    Public Property AdditionalTotal As Decimal
    ''' <summary>
    ''' The foreign total converted to the home currency.
    ''' </summary>
    Public Property HomeTotal As Decimal
    Public Property Expenses As Decimal
    ''' <summary>
    ''' Customs rate in percent.
    ''' </summary>
    Public Property CustomsRate As Decimal
    Public Property Customs As Decimal
    ''' <summary>
    ''' Purchase value without VAT.
    ''' </summary>
    Public Property PriceInBaseTotal As Decimal
    ''' <summary>
    ''' Input VAT rate in percent.
    ''' </summary>
    Public Property TaxRate As Decimal
    Public Property Tax As Decimal
    ''' <summary>
    ''' Purchase value with VAT.
    ''' </summary>
    Public Property PriceInTotal As Decimal
End Class
