Imports Newtonsoft.Json
''' <summary>
''' One line of a DocumentX. Prices are per unit; Price_Out includes VAT.
''' </summary>
Public Class DocumentXItem
    Private _Article As Article

    Public Sub New()
    End Sub

    Public Sub New(document As DocumentX, company As Company)
        Parent_Document = document
        Parent_Company = company
    End Sub

    <JsonIgnore>
    Public Property Parent_Document As DocumentX
    <JsonIgnore>
    Public Property Parent_Company As Company

    Public Property ID As Integer
    Public Property UID As Integer?
    ''' <summary>
    ''' Position of the line in its document, from 1.
    ''' </summary>
    Public Property Number As Integer
    Public Property Article_ID As Integer?
    ''' <summary>
    ''' Whole-number article code; Create_Invoice_Document sends it as text.
    ''' </summary>
    Public Property Code As Integer
    Public Property Name As String
    Public Property Fiscal_Name As String
    Public Property Unit As String
    Public Property Note As String
    Public Property Supplier_Code As String
    Public Property Barcode As String
    Public Property Variations As String

    Public Property Quantity As Decimal
    Public Property Price_Base As Decimal?
    Public Property Price_In As Decimal?
    Public Property Price_Out As Decimal?
    Public Property Tax_In As Decimal?
    Public Property Tax_Out As Decimal?
    Public Property Tax_Percent As Decimal?

    Public Property Lot_Enabled As Boolean?
    Public Property Lot_Code As String
    Public Property Lot_Code_Override As String
    Public Property Preferred_Lot_ID As Integer?
    Public Property Preferred_Lot_Code As String
    Public Property Lot_Expiry_Date As Date?
    Public Property Lot_Override_Used As Boolean?
    Public Property Lot_Allocation_JSON As String

    ''' <summary>
    ''' An article set here wins. Otherwise the article with ID Article_ID in the company's
    ''' Articles list, as far as that list is filled; no read is started from here.
    ''' </summary>
    <JsonIgnore>
    Public Property Article As Article
        Get
            If _Article IsNot Nothing OrElse Not Article_ID.HasValue Then Return _Article
            Return Parent_Company?.Articles?.List?.Find(Function(x) x IsNot Nothing AndAlso x.ID = Article_ID.Value)
        End Get
        Set(value As Article)
            _Article = value
        End Set
    End Property

    ''' <summary>
    ''' Line total including VAT: Price_Out times Quantity, a missing price counting as 0.
    ''' </summary>
    Public ReadOnly Property Amount_Out As Decimal
        Get
            Return If(Price_Out, 0D) * Quantity
        End Get
    End Property
End Class
