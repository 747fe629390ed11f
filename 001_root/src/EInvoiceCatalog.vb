''' <summary>
''' Supplies the fixed code lists for e-invoice tax indicators and payment types, plus a display
''' name for each InvoiceType value. Each list entry pairs a short code with a Macedonian display
''' name. The lists are shared and read-only. EInvoiceDraft.Validate checks a draft's codes against
''' them, ignoring case. The private constructor prevents instances, so the catalog is used only
''' through its shared members.
''' </summary>
Public Class EInvoiceCodeItem
    Public Sub New(code As String, name As String)
        Me.Code = code
        Me.Name = name
    End Sub

    Public Property Code As String
    Public Property Name As String

    ''' <summary>
    ''' Joins code and name with a middle dot, giving a single label such as "P12 · банкарски
    ''' пренос".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Code} · {Name}"
    End Function
End Class

Public NotInheritable Class EInvoiceCatalog
    ''' <summary>
    ''' Typed as IReadOnlyList so callers cannot add or remove entries through this field. The list
    ''' is built once, when the type initializes, in the order written.
    ''' </summary>
    Public Shared ReadOnly TaxIndicators As IReadOnlyList(Of EInvoiceCodeItem) = New List(Of EInvoiceCodeItem) From {
        New EInvoiceCodeItem("DDV-0", "без ДДВ / не е определен"),
        New EInvoiceCodeItem("DDV-18", "општа стапка 18%"),
        New EInvoiceCodeItem("DDV-10", "повластена стапка 10%"),
        New EInvoiceCodeItem("DDV-5", "повластена стапка 5%"),
        New EInvoiceCodeItem("DDV-7-I", "извоз, ослободено со право на одбивка"),
        New EInvoiceCodeItem("DDV-8", "ослободено со право на одбивка"),
        New EInvoiceCodeItem("DDV-9", "ослободено без право на одбивка"),
        New EInvoiceCodeItem("DDV-10-13", "добра надвор од даночен опфат"),
        New EInvoiceCodeItem("DDV-10-14", "услуги надвор од даночен опфат"),
        New EInvoiceCodeItem("DDV-11-18", "пренесување обврска 18%"),
        New EInvoiceCodeItem("DDV-11-10", "пренесување обврска 10%"),
        New EInvoiceCodeItem("DDV-11-5", "пренесување обврска 5%")
    }

    ''' <summary>
    ''' The order here is only the order of presentation. Validation checks membership, not
    ''' position.
    ''' </summary>
    Public Shared ReadOnly PaymentTypes As IReadOnlyList(Of EInvoiceCodeItem) = New List(Of EInvoiceCodeItem) From {
        New EInvoiceCodeItem("P10", "готовина"),
        New EInvoiceCodeItem("P11", "платежна картичка"),
        New EInvoiceCodeItem("P12", "банкарски пренос"),
        New EInvoiceCodeItem("P13", "плаќање на рати"),
        New EInvoiceCodeItem("P14", "електронско банкарство"),
        New EInvoiceCodeItem("P15", "мобилна апликација"),
        New EInvoiceCodeItem("P16", "без надомест"),
        New EInvoiceCodeItem("P17", "компензација"),
        New EInvoiceCodeItem("P18", "ваучер"),
        New EInvoiceCodeItem("P19", "друго")
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Any value without its own Case, including InvoiceType.Invoice, falls through to the generic
    ''' name "фактура".
    ''' </summary>
    Public Shared Function InvoiceTypeName(value As InvoiceType) As String
        Select Case value
            Case InvoiceType.Avance
                Return "авансна фактура"
            Case InvoiceType.Proforma
                Return "профактура"
            Case InvoiceType.Cash
                Return "готовинска фактура"
            Case InvoiceType.CreditNote
                Return "кредитно известување"
            Case InvoiceType.DebitNote
                Return "дебитно известување"
            Case Else
                Return "фактура"
        End Select
    End Function
End Class
