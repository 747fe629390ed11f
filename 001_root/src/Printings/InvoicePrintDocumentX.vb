' Lays out and paints one sales document (an invoice, a bill or a delivery note) onto GDI+ pages
' of 827 by 1169 units. The constructor first ties the document's items to the company and its
' connection, then BuildPages measures every item on a scratch 1x1 bitmap and splits the items
' into InvoicePrintPage lists, marking only the last list as the one that carries the totals.
' RenderPage paints one planned page per call: invoices go through header, item table, discount
' summary, recap and footer, while bills and delivery notes use their own legacy layout.
' Pagination and drawing must agree, so each row height used for splitting is computed again with
' the same font and width when the row is drawn. Setters whose values change those heights call
' BuildPages again.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO
Imports System.Linq

Namespace Printings

    Public Class InvoicePrintDocumentX

        ''' <summary>
        ''' 827 by 1169 matches an A4 sheet of 8.27 by 11.69 inches when one unit is a hundredth of
        ''' an inch, and every hard-coded coordinate in the class assumes this page.
        ''' </summary>
        Public Const PageWidth As Integer = 827
        Public Const PageHeight As Integer = 1169

        ''' <summary>
        ''' With ContentWidth 771 the invoice table spans x 28 to 799, which leaves the same 28
        ''' units on the right of the 827-wide page.
        ''' </summary>
        Private Const LeftMargin As Integer = 28
        ''' <summary>
        ''' Besides the top gap, this value is reused as a height: the 24-high item header row, the
        ''' step taken after the discount summary, and the vertical offset of the amounts inside the
        ''' recap boxes. Changing it moves all of these together.
        ''' </summary>
        Private Const TopMargin As Integer = 24
        Private Const ContentWidth As Integer = 771
        ''' <summary>
        ''' The invoice header row sits at 360 and the first item row at 384. No later row on a page
        ''' may end below 890, although a page's first row is always placed whatever its height.
        ''' </summary>
        Private Const ItemsTop As Integer = 360
        Private Const ItemsBottom As Integer = 890

        ''' <summary>
        ''' Company and document are fixed at construction and are never Nothing, because the
        ''' constructor rejects null values.
        ''' </summary>
        Private ReadOnly SelectedCompany As Company
        Private ReadOnly SelectedDocument As DocumentX
        Private ReadOnly SelectedKind As SalesPrintDocumentKind
        ''' <summary>
        ''' Filled only by BuildPages. After any build it holds at least one page, and exactly one
        ''' of them, the last, has HasRecap set.
        ''' </summary>
        Private ReadOnly Pages As New List(Of InvoicePrintPage)
        ''' <summary>
        ''' Contract and bank account can be replaced after construction without rebuilding pages,
        ''' because no page-splitting code reads them.
        ''' </summary>
        Private SelectedContract As Contract
        Private SelectedBankAccount As Bank_Account
        ''' <summary>
        ''' Nothing means the subject name has not been looked up yet. An empty string records an
        ''' empty or failed lookup, so that lookup is not repeated on later pages.
        ''' </summary>
        Private ResolvedSubjectDisplayName As String
        Private _showDiscount As Boolean

        ''' <summary>
        ''' One planned page: its items in document order, plus whether totals and signatures are
        ''' drawn below them.
        ''' </summary>
        Private Class InvoicePrintPage
            Public Property Items As New List(Of DocumentXItem)
            Public Property HasRecap As Boolean
        End Class

        ''' <summary>
        ''' X is the column's absolute left edge in page units, and cells are inset 3 units on each
        ''' side when drawn. The legacy tables draw their header text directly and ignore Title.
        ''' </summary>
        Private Class InvoiceColumn
            Public Sub New(ByVal x As Integer, ByVal width As Integer, ByVal title As String)
                Me.X = x
                Me.Width = width
                Me.Title = title
            End Sub

            Public Property X As Integer
            Public Property Width As Integer
            Public Property Title As String
        End Class

        ''' <summary>
        ''' Throws ArgumentNullException for a missing company or document. The contract is optional
        ''' and the kind defaults to an ordinary invoice.
        ''' </summary>
        Public Sub New(
            ByVal company As Company,
            ByVal document As DocumentX,
            Optional ByVal contract As Contract = Nothing,
            Optional ByVal kind As SalesPrintDocumentKind = SalesPrintDocumentKind.Invoice)

            If company Is Nothing Then Throw New ArgumentNullException(NameOf(company))
            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))

            SelectedCompany = company
            SelectedDocument = document
            SelectedKind = kind
            SelectedContract = contract

            ' The document context is set before BuildPages so that every item already points at
            ' this document and company when items are measured. PageCount is valid as soon as the
            ' constructor returns.
            EnsureDocumentContext()
            BuildPages()
        End Sub

        Public Property Contract As Contract
            Get
                Return SelectedContract
            End Get
            Set(value As Contract)
                SelectedContract = value
            End Set
        End Property

        Public Property BankAccount As Bank_Account
            Get
                Return SelectedBankAccount
            End Get
            Set(value As Bank_Account)
                SelectedBankAccount = value
            End Set
        End Property

        ''' <summary>
        ''' Switching discount mode changes the invoice's description column from 268 to 200 wide,
        ''' so names wrap sooner and rows grow. It also adds the discount summary's reserve, which
        ''' is why pages are rebuilt, and only on a real change.
        ''' </summary>
        Public Property ShowDiscount As Boolean
            Get
                Return _showDiscount
            End Get
            Set(value As Boolean)
                If _showDiscount <> value Then
                    _showDiscount = value
                    BuildPages()
                End If
            End Set
        End Property
        ''' <summary>
        ''' These flags are read only while drawing. BuildPages reads none of them, so changing one
        ''' needs no rebuild.
        ''' </summary>
        Public Property ShowTurnoverDate As Boolean = True
        Public Property ShowPlaceOfIssue As Boolean = True
        Public Property ShowLogo As Boolean = True
        Public Property ShowGeneralData As Boolean = True
        Public Property ShowCrmData As Boolean = True
        Public Property ShowClient As Boolean = True
        Public Property ShowTaxRecap As Boolean = True
        Public Property ShowSignatures As Boolean = True
        Public Property ShowBackgroundImage As Boolean = False
        Public Property HideFinalDecimals As Boolean = False

        ''' <summary>
        ''' The delegate receives the Macedonian and the English text and returns the text to print.
        ''' Tr falls back to the Macedonian text when the delegate is unset or returns a blank
        ''' string.
        ''' </summary>
        Private _translateText As Func(Of String, String, String)
        Public Property TranslateText As Func(Of String, String, String)
            Get
                Return _translateText
            End Get
            Set(value As Func(Of String, String, String))
                _translateText = value
                ' Pages are rebuilt on every assignment, even when the same delegate is assigned
                ' again, because the legacy delivery split measures the translated document note.
                BuildPages()
            End Set
        End Property

        ''' <summary>
        ''' For when the translator's output changes while the same delegate stays assigned, for
        ''' example after a language switch. Translated labels change the measured height of a
        ''' delivery note's document note.
        ''' </summary>
        Public Sub RefreshTranslations()
            BuildPages()
        End Sub

        ''' <summary>
        ''' BuildPages always adds at least one page, so the floor of 1 only matters before any
        ''' build. A document with no items still gets one page that carries the totals.
        ''' </summary>
        Public ReadOnly Property PageCount As Integer
            Get
                Return Math.Max(1, Pages.Count)
            End Get
        End Property

        ''' <summary>
        ''' Paints one page onto a caller-supplied Graphics. An index outside 0 to PageCount - 1
        ''' silently draws the first page instead of throwing. The page unit is set first so the
        ''' fixed coordinates scale to the target, and the page is cleared to white before anything
        ''' is drawn.
        ''' </summary>
        Public Sub RenderPage(
            ByVal graphics As Graphics,
            ByVal pageIndex As Integer,
            Optional ByVal pageUnit As GraphicsUnit = GraphicsUnit.Pixel)

            If graphics Is Nothing Then Throw New ArgumentNullException(NameOf(graphics))
            If pageIndex < 0 OrElse pageIndex >= PageCount Then pageIndex = 0

            graphics.SmoothingMode = SmoothingMode.HighQuality
            graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            graphics.PageUnit = pageUnit
            graphics.Clear(Color.White)

            ' Bills and delivery notes skip the invoice header, table and recap completely and
            ' draw their own legacy layouts from the same planned pages.
            If SelectedKind = SalesPrintDocumentKind.Bill Then
                DrawLegacyBillPage(graphics, pageIndex)
                Return
            End If

            If SelectedKind = SalesPrintDocumentKind.DeliveryNote Then
                DrawLegacyDeliveryPage(graphics, pageIndex)
                Return
            End If

            ' Invoice order: the background goes first so everything else is drawn over it. The
            ' discount summary starts 12 below the last row, and the recap starts 10 below the
            ' summary or, when there is no summary, 10 below the point where the summary would
            ' have started. Page numbers passed on are 1-based.
            Dim page = Pages(pageIndex)

            DrawBackgroundImage(graphics)
            DrawHeader(graphics, pageIndex + 1)
            Dim tableBottom = DrawItems(graphics, page)
            If page.HasRecap Then
                Dim discountBottom = DrawDiscountSummary(graphics, tableBottom + 12)
                DrawRecap(graphics, discountBottom + 10)
            End If

            DrawFooter(graphics, pageIndex + 1)
        End Sub

        ''' <summary>
        ''' Scales the image by the smaller of the two ratios so it fits the page without
        ''' distortion, then centres it. A 1000 by 1000 image gets ratios 0.827 and 1.169, so it is
        ''' drawn 827 by 827 at y (1169 - 827) / 2 = 171.
        ''' </summary>
        Private Sub DrawBackgroundImage(ByVal g As Graphics)
            If ShowBackgroundImage Then
                ' The file is read from disk on every page render, and nothing is drawn when it
                ' does not exist.
                Dim bgPath = System.IO.Path.Combine(AppContext.BaseDirectory, "full_back.png")
                If System.IO.File.Exists(bgPath) Then
                    Using img As Image = Image.FromFile(bgPath)
                        Dim scaleX = CSng(PageWidth) / img.Width
                        Dim scaleY = CSng(PageHeight) / img.Height
                        Dim scale = Math.Min(scaleX, scaleY)

                        Dim drawWidth = img.Width * scale
                        Dim drawHeight = img.Height * scale
                        Dim drawX = (PageWidth - drawWidth) / 2
                        Dim drawY = (PageHeight - drawHeight) / 2

                        g.DrawImage(img, drawX, drawY, drawWidth, drawHeight)
                    End Using
                End If
            End If
        End Sub

        ''' <summary>
        ''' Gives a document without a parent collection one bound to the company's connection, and
        ''' in every case points the collection at that connection. It then sets each item's
        ''' document and company back-references, so items are tied to this company before anything
        ''' is measured or drawn.
        ''' </summary>
        Private Sub EnsureDocumentContext()
            If SelectedDocument.Parent_Documents Is Nothing Then
                SelectedDocument.Parent_Documents =
                    New DocumentXs(SelectedCompany.Parent_Connection, "outgoing_invoices", "outgoing_invoice_items")
            End If

            SelectedDocument.Parent_Documents.Parent_Connection = SelectedCompany.Parent_Connection

            For Each item As DocumentXItem In SelectedDocument.Items
                item.Parent_Document = SelectedDocument
                item.Parent_Company = SelectedCompany
            Next
        End Sub

        Private Sub BuildPages()
            ' Clearing first lets the constructor, the setters and RefreshTranslations call this
            ' again without pages piling up.
            Pages.Clear()

            ' Bills and delivery notes are split with the legacy row and note heights that their
            ' own layouts draw. Legacy rows start below the 30-high table header at 150: bill rows
            ' at 181, delivery rows at 180. A bill's total and signatures start 68 below the rows,
            ' and its signature block needs the same 139 that the delivery split allows after its
            ' 30 gap. A delivery note's signature block and spacing need 169 plus the document
            ' note's measured height, and each of its rows includes its note row.
            If SelectedKind = SalesPrintDocumentKind.Bill Then
                BuildLegacyPages(150 + 31, AddressOf LegacyBillItemHeight, Function(g) 68 + 139)
                Return
            End If

            If SelectedKind = SalesPrintDocumentKind.DeliveryNote Then
                BuildLegacyPages(150 + 30,
                                 Function(g, item) LegacyDeliveryItemHeight(g, item) + LegacyDeliveryItemNoteHeight(g, item),
                                 Function(g) 169 + LegacyDeliveryDocumentNoteHeight(g))
                Return
            End If

            ' Invoice split: rows stack from 384 and a new page starts when the next row would end
            ' below 890. One-line rows without a note are 30 high, so 16 of them fit: 384 + 16 *
            ' 30 = 864, and a 17th would reach 894.
            Dim current As New InvoicePrintPage()
            Dim y = ItemsTop + 24

            ' A 1x1 bitmap supplies a Graphics for MeasureString without needing a printer.
            ' DrawItems measures again on the drawing surface instead of reading these heights.
            Using bmp As New Bitmap(1, 1)
                Using g = Graphics.FromImage(bmp)
                    For Each item As DocumentXItem In SelectedDocument.Items
                        Dim h = ItemHeight(g, item)
                        ' The Count > 0 guard places an item on an empty page even when it is
                        ' taller than the whole band, so no page is left empty and the loop always
                        ' moves forward.
                        If current.Items.Count > 0 AndAlso y + h > ItemsBottom Then
                            Pages.Add(current)
                            current = New InvoicePrintPage()
                            y = ItemsTop + 24
                        End If

                        current.Items.Add(item)
                        y += h
                    Next
                End Using
            End Using

            ' The recap needs 190 units, plus 48 for a document note and 24 for a discount summary
            ' line, and must end by 1040. After 16 plain rows (y 864) with no note or discount,
            ' 864 + 190 = 1054 is too much, so the recap moves to a page of its own. After 10
            ' rows, 684 + 190 = 874 fits.
            Dim footerHeight = CommentHeight() + If(HasDiscountSummary(), TopMargin, 0) + 190
            ' When the current page has no items, the recap stays on it whatever the reserve, so a
            ' document without items still prints on a single page.
            If current.Items.Count > 0 AndAlso y + footerHeight > 1040 Then
                Pages.Add(current)
                current = New InvoicePrintPage()
            End If

            ' Only the final page gets HasRecap, so totals and signatures are printed once, after
            ' the last row.
            current.HasRecap = True
            Pages.Add(current)
        End Sub

        ''' <summary>
        ''' Splits items greedily between firstRowY and the bottom limit of 1050, then moves the
        ''' recap to a page of its own when summaryHeight does not fit below the last row.
        ''' </summary>
        Private Sub BuildLegacyPages(
            ByVal firstRowY As Integer,
            ByVal rowHeight As Func(Of Graphics, DocumentXItem, Integer),
            ByVal summaryHeight As Func(Of Graphics, Integer))

            ' With 22-high rows starting at 181, a bill page takes 39 rows (181 + 39 * 22 = 1039,
            ' and a 40th would end at 1061). The bill's 207 units of totals and signatures fit
            ' below at most 30 such rows, because 181 + 30 * 22 + 207 = 1048.
            Using bmp As New Bitmap(1, 1)
                Using g = Graphics.FromImage(bmp)
                    Dim current As New InvoicePrintPage()
                    Dim y = firstRowY

                    For Each item As DocumentXItem In SelectedDocument.Items
                        Dim h = rowHeight(g, item)

                        ' The same guard as in the invoice split: the first item on a page is
                        ' always taken, so an oversized row cannot cause an empty page or an
                        ' endless loop.
                        If current.Items.Count > 0 AndAlso y + h > 1050 Then
                            Pages.Add(current)
                            current = New InvoicePrintPage()
                            y = firstRowY
                        End If

                        current.Items.Add(item)
                        y += h
                    Next

                    ' When the items end too low for the summary, the summary goes to a new page
                    ' with no items. When there are no items at all, it stays on the single page.
                    If current.Items.Count > 0 AndAlso y + summaryHeight(g) > 1050 Then
                        Pages.Add(current)
                        current = New InvoicePrintPage()
                    End If

                    current.HasRecap = True
                    Pages.Add(current)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws the invoice header in fixed zones: company data at the top left, bank and
        ''' registration data at the top right, the document box at x 25 to 225, an optional
        ''' contract box at 230 to 420 and the client box at 450 to 790. All fonts and pens are
        ''' created and disposed within each call.
        ''' </summary>
        Private Sub DrawHeader(ByVal g As Graphics, ByVal pageNumber As Integer)
            Using font16 As New Font("Arial", 16, FontStyle.Bold),
                font12 As New Font("Arial", 12, FontStyle.Bold),
                font9 As New Font("Arial", 9),
                font8 As New Font("Arial", 8),
                fontTitle As New Font("Calibri", 13),
                fontValue As New Font("Calibri", 14, FontStyle.Bold),
                fontDate As New Font("Consolas", 10),
                fontClientAddress As New Font("Calibri", 12),
                pen As New Pen(Color.Black, 1),
                headerBrush As New SolidBrush(Color.Gainsboro)

                Dim leftPositionX As Integer = LeftMargin

                ' The logo is drawn 96 square at y 20 and pushes the company text right by 116 (96
                ' plus a 20 gap). When the image cannot be loaded, the error is swallowed and the
                ' text stays at x 28.
                Dim logoPath = IO.Path.Combine(System.AppContext.BaseDirectory, "logo.png")
                If ShowLogo AndAlso IO.File.Exists(logoPath) Then
                    Try
                        Using logoImg As Image = Image.FromFile(logoPath)
                            g.DrawImage(logoImg, leftPositionX, 20, 96, 96)
                            leftPositionX = leftPositionX + 116
                        End Using
                    Catch
                    End Try
                End If

                If ShowGeneralData Then
                    ' The short name is the heading. The whole name gets a second line only when
                    ' it is not blank and differs from the heading, ignoring case, so a company
                    ' without a short name does not print its name twice.
                    Dim title As String = FirstText(SelectedCompany.Short_Name, SelectedCompany.Whole_Name)
                    Dim wholeName As String = If(SelectedCompany.Whole_Name, "").Trim()

                    g.DrawString(title, font16, Brushes.Black, leftPositionX, 20)
                    If Not String.IsNullOrWhiteSpace(wholeName) AndAlso Not String.Equals(title, wholeName, StringComparison.OrdinalIgnoreCase) Then
                        g.DrawString(wholeName, font12, Brushes.Black, leftPositionX + 2, 52)
                    End If
                    ' Address and phone fall back from the company's own fields to its
                    ' connection's. FirstText returns an empty string when every candidate is
                    ' blank, so a label is printed with nothing after it.
                    g.DrawString($"{FirstText(SelectedCompany.Address, SelectedCompany.Parent_Connection?.Address)} {FirstText(SelectedCompany.Number)}", font9, Brushes.Black, leftPositionX + 2, 72)
                    g.DrawString($"{Tr("Тел", "Telephone")}: {FirstText(SelectedCompany.Phone, SelectedCompany.Contact_Phone, SelectedCompany.Parent_Connection?.Phone)}", font9, Brushes.Black, leftPositionX + 2, 90)
                    g.DrawString($"{Tr("Е-пошта", "Email")}: {FirstText(SelectedCompany.EMail)}", font9, Brushes.Black, leftPositionX + 2, 108)
                    g.DrawString($"{Tr("Веб-страница", "Website")}: {FirstText(SelectedCompany.Web_Site, SelectedCompany.Website)}", font9, Brushes.Black, leftPositionX + 2, 126)
                End If

                If ShowCrmData Then
                    ' An explicitly assigned BankAccount wins over the company's first stored
                    ' account. When neither exists, the labels are still printed with empty
                    ' values.
                    Dim bank = FirstBankAccount()
                    g.DrawString(Tr("Жиро сметка", "Bank account") & ":", font9, Brushes.Black, 455, 34)
                    g.DrawString(If(bank?.Account, ""), font9, Brushes.Black, 565, 34)
                    g.DrawString(Tr("Банка", "Bank") & ":", font9, Brushes.Black, 455, 54)
                    g.DrawString(If(bank?.Bank, ""), font9, Brushes.Black, 565, 54)
                    g.DrawString(Tr("ЕДБ", "Tax number") & ":", font9, Brushes.Black, 455, 74)
                    g.DrawString(If(SelectedCompany.Tax_Number, ""), font9, Brushes.Black, 565, 74)
                    g.DrawString(Tr("ЕМБС", "Company ID") & ":", font9, Brushes.Black, 455, 94)
                    g.DrawString(If(SelectedCompany.PID, ""), font9, Brushes.Black, 565, 94)
                End If

                g.FillRectangle(headerBrush, 25, 180, 200, 25)
                g.DrawRectangle(pen, 25, 180, 200, 25)
                g.DrawString(InvoiceTitle(), fontTitle, Brushes.Black, 30, 180)

                DrawBoxMarker(g, 45, 205)
                DrawBoxMarker(g, 200, 205)
                g.DrawRectangle(pen, 25, 210, 200, 70)
                ' The number prints as 0 when it is missing. After the slash comes the document
                ' year minus 2000.
                g.DrawString($"{SelectedDocument.Number.GetValueOrDefault()}/{DocumentDate().Year - 2000}", fontValue, Brushes.Black, 30, 218)
                g.DrawString($"{Tr("Датум", "Date")}: {FormatDate(DocumentDate())}", fontDate, Brushes.Black, 30, 240)
                ' Due date and turnover date both fall back to the document date when they are not
                ' set.
                g.DrawString($"{Tr("Рок", "Due date")}: {FormatDate(If(SelectedDocument.Expire_Date, DocumentDate()))}", fontDate, Brushes.Black, 30, 255)
                If ShowTurnoverDate Then g.DrawString($"{Tr("Промет", "Turnover")}: {FormatDate(If(SelectedDocument.EInvoice_Turnover_Date, DocumentDate()))}", font8, Brushes.Black, 30, 285)
                ' When the turnover line is hidden, the place line moves up to 285 so no empty gap
                ' is left.
                If ShowPlaceOfIssue Then g.DrawString($"{Tr("Место", "Place")}: {If(SelectedDocument.Place_Of_Issue, "")}", font8, Brushes.Black, 30, If(ShowTurnoverDate, 300, 285))

                DrawContract(g, pen, headerBrush, fontTitle, font8)

                If ShowClient Then
                    g.FillRectangle(headerBrush, 450, 180, 340, 25)
                    g.DrawRectangle(pen, 450, 180, 340, 25)
                    g.DrawString(Tr("Назив и адреса на клиент", "Name and address of client"), fontTitle, Brushes.Black, 488, 180)

                    DrawBoxMarker(g, 470, 205)
                    DrawBoxMarker(g, 765, 205)
                    g.DrawRectangle(pen, 450, 210, 340, 110)

                    ' The client name falls back from the loaded client's display name and short
                    ' name to the name stored on the document. Address and city lines are trimmed,
                    ' so missing parts leave no stray spaces.
                    Dim selectedClient = SafeClient()
                    Dim clientName As String = FirstText(selectedClient?.Display_Name, selectedClient?.Short_Name, SelectedDocument.Client_Name)
                    Dim clientAddress As String = FirstText($"{selectedClient?.Address} {selectedClient?.Number}".Trim(), "")
                    Dim clientCity As String = FirstText($"{selectedClient?.Postal_Code} {selectedClient?.City}".Trim(), "")
                    ' With no usable name, a grey centred placeholder fills the whole 340 by 110
                    ' box instead of the name, address and city.
                    If String.IsNullOrWhiteSpace(clientName) Then
                        g.DrawString(Tr("без клиент", "No client"), fontValue, Brushes.Gray, New RectangleF(450, 210, 340, 110), StringCenter())
                    Else
                        g.DrawString(clientName, fontValue, Brushes.Black, New RectangleF(455, 210, 330, 45), StringNear())
                        g.DrawString($"{clientAddress}{Environment.NewLine}{clientCity}", fontClientAddress, Brushes.Black, New RectangleF(455, 255, 330, 60))
                    End If
                End If

                ' The page counter is right-aligned in a 145-wide band ending at x 795 and uses
                ' PageCount, so an empty plan still reads as page 1 of 1.
                g.DrawString($"{Tr("Страна", "Page")} {pageNumber} / {PageCount}", font8, Brushes.Gray, New RectangleF(650, 136, 145, 16), StringFar())
            End Using
        End Sub

        Private Sub DrawContract(
            ByVal g As Graphics,
            ByVal borderPen As Pen,
            ByVal headerBrush As Brush,
            ByVal titleFont As Font,
            ByVal valueFont As Font)

            ' The contract box appears only on the ordinary invoice kind, and only for a contract
            ' with a non-blank number. Missing contract dates print as empty text.
            If SelectedKind = SalesPrintDocumentKind.Invoice _
                AndAlso SelectedContract IsNot Nothing _
                AndAlso Not String.IsNullOrWhiteSpace(SelectedContract.Number) Then

                g.FillRectangle(headerBrush, 230, 180, 190, 25)
                g.DrawRectangle(borderPen, 230, 180, 190, 25)
                g.DrawString(Tr("Договор", "Contract"), titleFont, Brushes.Black, 235, 180)

                DrawBoxMarker(g, 250, 205)
                DrawBoxMarker(g, 395, 205)
                g.DrawRectangle(borderPen, 230, 210, 190, 70)
                Using fontNumber As New Font("Calibri", 11, FontStyle.Bold),
                    fontDate As New Font("Consolas", 10)
                    g.DrawString($"{Tr("Број", "No.")}: {SelectedContract.Number}", fontNumber, Brushes.Black, New RectangleF(235, 218, 180, 20))
                    g.DrawString($"{Tr("Датум", "Date")}: {FormatDate(SelectedContract.From_Date)}", fontDate, Brushes.Black, 235, 240)
                    g.DrawString($"{Tr("Истекува", "Expires")}: {FormatDate(SelectedContract.To_Date)}", fontDate, Brushes.Black, 235, 258)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Returns the y just below the last row, which RenderPage uses to place the recap. Heights
        ''' are recomputed with ItemHeight so rows land where BuildPages planned them. The row
        ''' number is the item's position in the whole document, so numbering continues across
        ''' pages. IndexOf returns the first match, so an item that appears twice gets its first
        ''' position both times.
        ''' </summary>
        Private Function DrawItems(ByVal g As Graphics, ByVal page As InvoicePrintPage) As Integer
            DrawItemsHeader(g)

            Dim y As Integer = ItemsTop + 24
            For Each item As DocumentXItem In page.Items
                Dim h = ItemHeight(g, item)
                DrawItem(g, item, SelectedDocument.Items.IndexOf(item) + 1, y, h)
                y += h
            Next

            Return y
        End Function

        ''' <summary>
        ''' Draws the grey 24-high header row at ItemsTop, with a grid line at each column's left
        ''' edge and one at the right edge, x 799.
        ''' </summary>
        Private Sub DrawItemsHeader(ByVal g As Graphics)
            Using headerBrush As New SolidBrush(Color.FromArgb(235, 235, 235)),
                pen As New Pen(Color.Black, 1),
                gridPen As New Pen(Color.Gray, 1),
                font As New Font("Calibri", 8, FontStyle.Regular)

                Dim h As Integer = TopMargin
                Dim columns = ItemColumns()

                g.FillRectangle(headerBrush, LeftMargin, ItemsTop, ContentWidth, h)
                g.DrawRectangle(pen, LeftMargin, ItemsTop, ContentWidth, h)

                For Each column In columns
                    g.DrawLine(gridPen, column.X, ItemsTop, column.X, ItemsTop + h)
                    ' The titles sit 2 below ItemsTop in a 20-high box. The first and discount
                    ' columns hold two-line titles separated by a newline.
                    g.DrawString(column.Title, font, Brushes.Black, New RectangleF(column.X + 3, 362, column.Width - 6, h - 4), StringNear())
                Next
                g.DrawLine(gridPen, LeftMargin + ContentWidth, ItemsTop, LeftMargin + ContentWidth, ItemsTop + h)
            End Using
        End Sub

        ''' <summary>
        ''' Draws one row of height h at y. The first column is shaded, a grid line is drawn at each
        ''' column edge, and the number cells are right-aligned.
        ''' </summary>
        Private Sub DrawItem(
            ByVal g As Graphics,
            ByVal item As DocumentXItem,
            ByVal number As Integer,
            ByVal y As Integer,
            ByVal h As Integer)

            Dim columns = ItemColumns()

            Using pen As New Pen(Color.Silver, 1),
                fillPen As New SolidBrush(Color.FromArgb(242, 242, 242)),
                font As New Font("Bahnschrift", 7, FontStyle.Regular),
                fontMiddle As New Font("Calibri", 8)

                Dim taxRate = TaxPercent(item)
                g.FillRectangle(fillPen, columns(0).X, y, columns(0).Width, h)
                g.DrawRectangle(pen, LeftMargin, y, ContentWidth, h)
                For Each column In columns
                    g.DrawLine(pen, column.X, y, column.X, y + h)
                Next
                g.DrawLine(pen, LeftMargin + ContentWidth, y, LeftMargin + ContentWidth, y + h)

                ' Price_Out is treated as a tax-inclusive unit price and split back into base and
                ' tax. At 118 and 18%, the base is 100 and the tax 18. A quantity of 3 then prints
                ' amount 300, VAT 54 and total 354.
                Dim totalPrice = SafeDecimal(item.Price_Out)
                Dim unitPrice = BaseFromTotal(totalPrice, taxRate)
                Dim unitTax = totalPrice - unitPrice

                DrawCell(g, number.ToString(CultureInfo.InvariantCulture), fontMiddle, columns(0), y, h, StringNear())
                DrawCell(g, ItemName(item), fontMiddle, columns(1), y, h, StringNear())
                DrawCell(g, FirstText(item.Unit, item.Article?.Unit), fontMiddle, columns(2), y, h, StringNear())
                DrawCell(g, FormatCellNumber(item.Quantity, 2), font, columns(3), y, h, StringFar())

                If SelectedKind = SalesPrintDocumentKind.DeliveryNote Then
                    If Not String.IsNullOrWhiteSpace(item.Note) Then
                        g.DrawString(item.Note, fontMiddle, Brushes.Black, New RectangleF(36, y + h - 18, 755, 16), StringNear())
                    End If
                    Return
                End If

                If SelectedKind = SalesPrintDocumentKind.Bill Then
                    Dim billLineTotal = totalPrice * item.Quantity
                    DrawCell(g, FormatCellNumber(totalPrice, 2), font, columns(4), y, h, StringFar())
                    DrawCell(g, FormatCellNumber(billLineTotal, 2), font, columns(5), y, h, StringFar())
                    If Not String.IsNullOrWhiteSpace(item.Note) Then
                        g.DrawString(item.Note, fontMiddle, Brushes.Black, New RectangleF(36, y + h - 18, 755, 16), StringNear())
                    End If
                    Return
                End If

                ' Discount mode uses twelve columns. The discount is measured against Price_Base:
                ' a base of 150 with Price_Out 120 gives (1 - 120 / 150) * 100 = 20.00. A missing
                ' or non-positive base falls back to Price_Out, which gives 0, and 0 prints as an
                ' empty cell.
                If ShowDiscount Then
                    Dim regularUnitPrice = SafeDecimal(item.Price_Base)
                    If regularUnitPrice <= 0 Then regularUnitPrice = totalPrice

                    Dim discountPercent =
                        If(regularUnitPrice = 0D,
                           0D,
                           (1D - (totalPrice / regularUnitPrice)) * 100D)

                    DrawCell(g, FormatCellNumber(regularUnitPrice, 2), font, columns(4), y, h, StringFar())
                    DrawCell(g, FormatCellNumber(discountPercent, 2), font, columns(5), y, h, StringFar())
                    DrawCell(g, FormatCellNumber(unitPrice, 2), font, columns(6), y, h, StringFar())
                    DrawCell(g, FormatCellNumber(unitPrice * item.Quantity, 2), font, columns(7), y, h, StringFar())
                    ' The tax rate prints with no decimals, and FormatCellNumber leaves a 0% rate
                    ' and every zero amount blank.
                    DrawCell(g, FormatCellNumber(taxRate, 0), font, columns(8), y, h, StringFar())
                    DrawCell(g, FormatCellNumber(unitTax * item.Quantity, 2), font, columns(9), y, h, StringFar())
                    DrawCell(g, FormatCellNumber(totalPrice, 2), font, columns(10), y, h, StringFar())
                    DrawCell(g, FormatCellNumber(totalPrice * item.Quantity, 2), font, columns(11), y, h, StringFar())
                Else
                    DrawCell(g, FormatCellNumber(unitPrice, 2), font, columns(4), y, h, StringFar())
                    DrawCell(g, FormatCellNumber(unitPrice * item.Quantity, 2), font, columns(5), y, h, StringFar())
                    DrawCell(g, FormatCellNumber(taxRate, 0), font, columns(6), y, h, StringFar())
                    DrawCell(g, FormatCellNumber(unitTax * item.Quantity, 2), font, columns(7), y, h, StringFar())
                    DrawCell(g, FormatCellNumber(totalPrice, 2), font, columns(8), y, h, StringFar())
                    DrawCell(g, FormatCellNumber(totalPrice * item.Quantity, 2), font, columns(9), y, h, StringFar())
                End If

                ' The item note takes the bottom 18 units of the row. ItemHeight adds 16 to a row
                ' with a note so the note does not cover the description.
                If Not String.IsNullOrWhiteSpace(item.Note) Then
                    g.DrawString(item.Note, fontMiddle, Brushes.Black, New RectangleF(36, y + h - 18, 755, 16), StringNear())
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Returns y unchanged when no summary applies, so the recap moves up. Otherwise it returns
        ''' y + 24, which matches the 24 that BuildPages reserves for this line.
        ''' </summary>
        Private Function DrawDiscountSummary(ByVal g As Graphics, ByVal y As Integer) As Integer
            Dim invoiceTotal As Decimal
            Dim discountTotal As Decimal
            If Not TryGetDiscountSummary(invoiceTotal, discountTotal) Then Return y

            Using font9 As New Font("Calibri", 9, FontStyle.Regular)
                Dim text As String =
                    $"{Tr("Вкупен износ", "Total amount")}: {FormatNumber(invoiceTotal, 2)}    {Tr("Вкупен попуст", "Total discount")}: {FormatNumber(discountTotal, 2)}"
                g.DrawString(text, font9, Brushes.Black, New RectangleF(LeftMargin, y, ContentWidth, 18), StringFar())
            End Using

            Return y + TopMargin
        End Function

        Private Sub DrawRecap(ByVal g As Graphics, ByVal y As Integer)
            ' Clamps the recap between 418 and 930. On a page holding only the recap, the table
            ' ends at 384, and 384 + 12 + 10 = 406 is raised to 418. At 930 the totals boxes end
            ' at 930 + 18 + 54 = 1002, above the signature boxes fixed at 1060.
            y = Math.Min(Math.Max(y, 418), 930)
            Using font9 As New Font("Calibri", 9, FontStyle.Regular),
                font10 As New Font("Calibri", 10, FontStyle.Regular),
                fontTotal As New Font("Bahnschrift Condensed", 18, FontStyle.Bold),
                fontAmount As New Font("Bahnschrift Condensed", 16, FontStyle.Regular),
                pen As New Pen(Color.Black, 1),
                penSilver As New Pen(Color.Silver, 1)

                If SelectedKind <> SalesPrintDocumentKind.Invoice Then
                    Dim documentNote As String = InvoiceNote()
                    If SelectedKind = SalesPrintDocumentKind.Bill Then
                        Dim totalTableWidth As Integer = 350
                        Dim totalTableX As Integer = LeftMargin + ContentWidth - totalTableWidth
                        Dim totaldocument = SelectedDocument.Amount_Out
                        g.DrawRectangle(pen, totalTableX, y, totalTableWidth, 46)
                        g.DrawString("Вкупно", font10, Brushes.Black, CInt(totalTableX + 8), CInt(y + 7))
                        g.DrawString(FormatNumber(totaldocument, 0), fontTotal, Brushes.Black, New RectangleF(totalTableX + 128, y + 7, totalTableWidth - 138, 32), StringFar())
                        y += 70
                    End If

                    If Not String.IsNullOrWhiteSpace(documentNote) Then
                        g.DrawString(documentNote, font9, Brushes.Black, New RectangleF(LeftMargin, y, ContentWidth, 48))
                    End If
                    DrawSignatureBox(g, LeftMargin, 1060, "Издал")
                    DrawSignatureBox(g, 298, 1060, "Овластено лице")
                    DrawSignatureBox(g, 600, 1060, "Примил")
                    Return

                End If

                ' Each rate's base is that rate's amount minus its tax. The 0% row adds up the
                ' amounts of items whose effective rate, Tax_Out before Tax_Percent, is 0. Items
                ' at any rate other than 0, 5, 10 or 18 have no row here but still count in the
                ' totals below.
                Dim base5 = SelectedDocument.Amount_Out(5D) - CDec(SelectedDocument.Tax_Out_Amount(5D))
                Dim tax5 = CDec(SelectedDocument.Tax_Out_Amount(5D))
                Dim base18 = SelectedDocument.Amount_Out(18D) - CDec(SelectedDocument.Tax_Out_Amount(18D))
                Dim tax18 = CDec(SelectedDocument.Tax_Out_Amount(18D))
                Dim base10 = SelectedDocument.Amount_Out(10D) - CDec(SelectedDocument.Tax_Out_Amount(10D))
                Dim tax10 = CDec(SelectedDocument.Tax_Out_Amount(10D))
                Dim base0 = SelectedDocument.Items.
                    Where(Function(item) If(item.Tax_Out, If(item.Tax_Percent, 0D)) = 0D).
                    Sum(Function(item) item.Amount_Out)
                Dim tableX As Integer = LeftMargin
                Dim recapTableWidth As Integer = 410
                Dim recapTableX As Integer = LeftMargin + ContentWidth - recapTableWidth
                ' The rate table is 270 wide at the left margin, with rows 15 apart below an
                ' 18-high label line. When it is hidden, y still moves down 18, so the totals
                ' boxes keep the same position.
                If ShowTaxRecap Then
                    g.DrawString(Tr("Основица", "Tax base"), font9, Brushes.Black, CInt(tableX + 22), CInt(y))
                    g.DrawString(Tr("ДДВ износ", "VAT amount"), font9, Brushes.Black, CInt(tableX + 112), CInt(y))
                    g.DrawString(Tr("Вкупно", "Total"), font9, Brushes.Black, CInt(tableX + 200), CInt(y))

                    y += 18
                    DrawTaxRow(g, "5%", base5, tax5, base5 + tax5, y, tableX)
                    DrawTaxRow(g, "10%", base10, tax10, base10 + tax10, y + 15, tableX)
                    DrawTaxRow(g, "18%", base18, tax18, base18 + tax18, y + 30, tableX)
                    DrawTaxRow(g, "0%", base0, 0D, base0, y + 45, tableX)
                    g.DrawRectangle(penSilver, tableX, y, 270, 61)
                Else
                    y += 18
                End If

                ' Net and VAT come from the full document. Only the payable total deducts the
                ' advance, floored at zero: an amount of 1,000 with an advance of 300 prints 700,
                ' and with an advance of 1,200 it prints 0.
                Dim netAmount = SelectedDocument.Amount_Out - CDec(SelectedDocument.Tax_Out_Amount())
                Dim taxAmount = CDec(SelectedDocument.Tax_Out_Amount())
                Dim grossAmount = Math.Max(0D, SelectedDocument.Amount_Out - If(SelectedDocument.EInvoice_Advance_Amount, 0D))
                g.DrawRectangle(pen, recapTableX, y, 140, 54)
                g.DrawRectangle(pen, recapTableX + 140, y, 120, 54)
                g.DrawRectangle(pen, recapTableX + 260, y, 150, 54)
                g.DrawString(Tr("Износ без ДДВ", "Amount excluding VAT"), font10, Brushes.Black, CInt(recapTableX + 4), CInt(y + 4))
                g.DrawString(Tr("ДДВ износ", "VAT amount"), font10, Brushes.Black, CInt(recapTableX + 144), CInt(y + 4))
                g.DrawString(Tr("Вкупно за плаќање", "Total payable"), font10, Brushes.Black, CInt(recapTableX + 264), CInt(y + 4))
                g.DrawString(FormatFinalNumber(netAmount), fontAmount, Brushes.Gray, New RectangleF(recapTableX + 4, y + TopMargin, 130, 25), StringFar())
                g.DrawString(FormatFinalNumber(taxAmount), fontAmount, Brushes.Gray, New RectangleF(recapTableX + 144, y + TopMargin, 110, 25), StringFar())
                g.DrawString(FormatFinalNumber(grossAmount), fontTotal, Brushes.Black, New RectangleF(recapTableX + 264, y + 22, 140, 28), StringFar())

                ' The note starts 74 below the totals row, which is the 54-high boxes plus a 20
                ' gap. It gets 48 units, the same height CommentHeight reserves during pagination.
                Dim note As String = InvoiceNote()
                If Not String.IsNullOrWhiteSpace(note) Then
                    g.DrawString(note, font9, Brushes.Black, New RectangleF(LeftMargin, y + 74, ContentWidth, 48))
                End If

                ' Signature boxes are fixed at y 1060 whatever the recap's position. A named
                ' authorized signatory is printed centred inside the middle box, below its grey
                ' title band.
                If ShowSignatures Then
                    DrawSignatureBox(g, LeftMargin, 1060, Tr("Фактурирал", "Invoiced by"))
                    DrawSignatureBox(g, 298, 1060, Tr("Овластено лице за потпис", "Authorized signatory"))
                    If Not String.IsNullOrWhiteSpace(SelectedDocument.Authorized_Signatory) Then
                        g.DrawString(SelectedDocument.Authorized_Signatory, font9, Brushes.Black, New RectangleF(302, 1087, 192, 34), StringCenter())
                    End If
                    DrawSignatureBox(g, 600, 1060, Tr("Примил", "Received by"))
                End If
            End Using
        End Sub

        ''' <summary>
        ''' The two slogans are joined and trimmed, so a single slogan prints without a stray space.
        ''' At y 1142 they sit below the signature boxes, which end at 1130.
        ''' </summary>
        Private Sub DrawFooter(ByVal g As Graphics, ByVal pageNumber As Integer)
            Using font7 As New Font("Calibri", 7, FontStyle.Regular)
                g.DrawString($"{FirstText(SelectedCompany.Slogan_1)} {FirstText(SelectedCompany.Slogan_2)}".Trim(), font7, Brushes.Gray, 28, 1142)
            End Using
        End Sub

        ''' <summary>
        ''' Draws one rate row in four cells whose x offsets (2, 42, 122, 192) line up under the
        ''' labels that DrawRecap draws at 22, 112 and 200. Zero amounts print blank.
        ''' </summary>
        Private Sub DrawTaxRow(
            ByVal g As Graphics,
            ByVal label As String,
            ByVal baseAmount As Decimal,
            ByVal taxAmount As Decimal,
            ByVal total As Decimal,
            ByVal y As Integer,
            ByVal x As Integer)

            Using font9 As New Font("Calibri", 9, FontStyle.Regular)
                g.DrawString(label, font9, Brushes.Black, New RectangleF(x + 2, y, 36, 15), StringNear())
                g.DrawString(FormatCellNumber(baseAmount, 2), font9, Brushes.Black, New RectangleF(x + 42, y, 76, 15), StringFar())
                g.DrawString(FormatCellNumber(taxAmount, 2), font9, Brushes.Black, New RectangleF(x + 122, y, 66, 15), StringFar())
                g.DrawString(FormatCellNumber(total, 2), font9, Brushes.Black, New RectangleF(x + 192, y, 76, 15), StringFar())
            End Using
        End Sub

        ''' <summary>
        ''' A 200 by 70 box with a 20-high grey title band. Callers place three of them at x 28, 298
        ''' and 600.
        ''' </summary>
        Private Sub DrawSignatureBox(
            ByVal g As Graphics,
            ByVal x As Integer,
            ByVal y As Integer,
            ByVal title As String)

            Using headerBrush As New SolidBrush(Color.Silver),
                font As New Font("Calibri", 10, FontStyle.Regular),
                pen As New Pen(Color.Black, 1)

                g.FillRectangle(headerBrush, x, y, 200, 20)
                g.DrawRectangle(pen, x, y, 200, 70)
                g.DrawString(title, font, Brushes.Black, x + 4, y + 2)
            End Using
        End Sub

        ''' <summary>
        ''' The total box spans from 12 to 57 below the table, and the signatures start 68 below it.
        ''' That 68 is the offset BuildPages adds to the signature block when it decides whether the
        ''' recap fits.
        ''' </summary>
        Private Sub DrawLegacyBillPage(ByVal g As Graphics, ByVal pageIndex As Integer)
            Dim page = Pages(pageIndex)
            DrawLegacyBillTitle(g, "Сметка")
            Dim tableBottom = DrawLegacyBillItems(g, page)
            If page.HasRecap Then
                DrawLegacyBillTotal(g, tableBottom + 20)
                DrawLegacyBillSignatures(g, tableBottom + 68)
            End If
        End Sub

        ''' <summary>
        ''' The document note and signatures start 30 below the last row or note row, which matches
        ''' the delivery split's reserve.
        ''' </summary>
        Private Sub DrawLegacyDeliveryPage(ByVal g As Graphics, ByVal pageIndex As Integer)
            Dim page = Pages(pageIndex)
            DrawLegacyBillTitle(g, "Испратница")
            Dim tableBottom = DrawLegacyDeliveryItems(g, page)
            If page.HasRecap Then
                DrawLegacyDeliveryRecap(g, tableBottom + 30)
            End If
        End Sub

        ''' <summary>
        ''' Shared letterhead of the bill and the delivery note, with only the document title
        ''' different. The company name and the title are each drawn twice, one unit apart in black
        ''' and white, to give a shadowed look.
        ''' </summary>
        Private Sub DrawLegacyBillTitle(ByVal g As Graphics, ByVal documentTitle As String)
            Using font13 As New Font("Calibri", 13, FontStyle.Regular),
                fontBigBold As New Font("Calibri", 18, FontStyle.Bold),
                font9 As New Font("Arial", 9, FontStyle.Regular),
                font10 As New Font("Arial", 10),
                fontNumberBold As New Font("Bahnschrift", 23, FontStyle.Bold),
                fontClientBold As New Font("Arial", 10, FontStyle.Bold),
                pen As New Pen(Color.Gray, 0.5F),
                lightBlueBrush As New SolidBrush(Color.LightSteelBlue),
                headerBrush As New SolidBrush(Color.Gainsboro)

                g.FillRectangle(lightBlueBrush, 120, 50, 250, 26)
                g.DrawString(FirstText(SelectedCompany.Slogan_1), font10, Brushes.Black, 120, 2)
                g.DrawString(FirstText(SelectedCompany.Slogan_2), font10, Brushes.Black, 120, 17)
                g.DrawString(FirstText(SelectedCompany.Short_Name, SelectedCompany.Whole_Name), fontBigBold, Brushes.Black, 125, 47)
                g.DrawString(FirstText(SelectedCompany.Short_Name, SelectedCompany.Whole_Name), fontBigBold, Brushes.White, 124, 46)
                g.DrawString(FirstText(SelectedCompany.Phone, SelectedCompany.Contact_Phone, SelectedCompany.Parent_Connection?.Phone), font9, Brushes.Black, 125, 76)
                g.DrawString($"{FirstText(SelectedCompany.Address, SelectedCompany.Parent_Connection?.Address)} {FirstText(SelectedCompany.Number)}".Trim(), font9, Brushes.Black, 125, 88)
                g.DrawString(FirstText(SelectedCompany.EMail), font9, Brushes.Black, 125, 100)
                g.DrawString(FirstText(SelectedCompany.Web_Site, SelectedCompany.Website), font9, Brushes.Black, 125, 112)

                ' The number box spans x 375 to 545. The number is right-aligned in its lower 75
                ' units, below the 25-high title band.
                Dim numberBox As New Rectangle(375, 50, 170, 95)
                Dim numberTextBox As New Rectangle(375, 75, 170, 75)

                g.FillRectangle(headerBrush, 375, 50, 170, 25)
                g.DrawRectangle(pen, numberBox)
                g.DrawString(documentTitle, font10, Brushes.White, 380, 54)
                g.DrawString(documentTitle, font10, Brushes.Black, 379, 53)
                g.DrawString(SelectedDocument.Number.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), fontNumberBold, Brushes.Black, numberTextBox, StringFar())

                Dim selectedClient = SafeClient()
                Dim clientDisplayName As String = FirstText(selectedClient?.Display_Name, selectedClient?.Short_Name, SelectedDocument.Client_Name)
                Dim hasClientName = HasUsefulText(clientDisplayName)
                ' The client box is drawn when a client object loads or any name text exists. It
                ' starts 10 right of the number box, at x 555, and ends at 790, which makes it 235
                ' wide.
                If selectedClient IsNot Nothing OrElse Not String.IsNullOrWhiteSpace(clientDisplayName) Then
                    Dim clientX As Integer = CInt(numberTextBox.Left + numberTextBox.Width + 10)
                    Dim clientWidth As Integer = 790 - clientX
                    Dim clientBox As New Rectangle(clientX, 50, clientWidth, 95)
                    g.FillRectangle(headerBrush, clientX, 50, clientWidth, 25)
                    g.DrawRectangle(pen, clientBox)

                    ' HasUsefulText needs a letter or a digit, so a name such as "-" still shows
                    ' the grey placeholder.
                    If Not hasClientName Then
                        g.DrawString("без клиент", fontClientBold, Brushes.Gray, clientBox, StringCenter())
                    Else
                        ' When only the document's stored client name exists, the ID after the
                        ' label is empty.
                        Dim clientId = If(selectedClient IsNot Nothing, selectedClient.ID.ToString(System.Globalization.CultureInfo.InvariantCulture), "")
                        g.DrawString($"Client ID: {clientId}", font10, Brushes.White, clientX + 1, 55)
                        g.DrawString($"Client ID: {clientId}", font10, Brushes.Black, clientX, 54)
                        g.DrawString(clientDisplayName, fontClientBold, Brushes.Black, clientX, 75)
                        g.DrawString(FirstText(selectedClient?.Phone1, selectedClient?.Phone), font9, Brushes.Black, clientX, 90)
                        g.DrawString(FirstText(selectedClient?.Address, SelectedDocument.Client_Address), font9, Brushes.Black, clientX, 105)

                        ' The subject line does not wrap and is cut with an ellipsis, so a long
                        ' name stays on one 18-high line inside the box. Its StringFormat is local
                        ' and disposed here, separate from the shared per-thread ones.
                        Dim subjectName = SubjectDisplayName()
                        If Not String.IsNullOrWhiteSpace(subjectName) Then
                            Using stringFormat As New StringFormat With {
                                .Alignment = StringAlignment.Near,
                                .LineAlignment = StringAlignment.Center,
                                .FormatFlags = StringFormatFlags.NoWrap,
                                .Trimming = StringTrimming.EllipsisCharacter
                            }
                                g.DrawString($"Субјект: {subjectName}", font9, Brushes.Black, New RectangleF(clientX, 118, clientWidth - 4, 18), stringFormat)
                            End Using
                        End If
                    End If
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Unlike the invoice table, rows here are numbered from 1 on every page. Rows start at
        ''' 181, below the 30-high header and a 1-unit gap, which is the first-row y used by the
        ''' bill split.
        ''' </summary>
        Private Function DrawLegacyBillItems(ByVal g As Graphics, ByVal page As InvoicePrintPage) As Integer
            Dim headerY As Integer = 150

            Using headerBrush As New SolidBrush(Color.Gainsboro),
                rowShadowBrush As New SolidBrush(Color.Gainsboro),
                pen As New Pen(Color.Black, 1),
                pen1 As New Pen(Color.Silver, 1),
                font10 As New Font("Segoe UI", 10),
                font10B As New Font("Segoe UI", 10, FontStyle.Bold),
                fontArial As New Font("Segoe UI", 10),
                fontNumberArial As New Font("Lekton", 10),
                fontNumberArialBold As New Font("Lekton", 10, FontStyle.Bold)

                Dim columns = LegacyBillColumns()

                Dim headerHeight As Integer = 30
                g.FillRectangle(headerBrush, 10, headerY, 780, headerHeight)
                g.DrawRectangle(pen, 10, headerY, 780, headerHeight)
                For Each column In columns
                    g.DrawLine(pen, column.X, headerY, column.X, headerY + headerHeight)
                Next
                g.DrawLine(pen, 790, headerY, 790, headerY + headerHeight)

                g.DrawString("рб", font10, Brushes.Black, New RectangleF(columns(0).X + 3, headerY + 2, columns(0).Width - 6, headerHeight - 4), StringNear())
                g.DrawString("артикл (услуга)", font10, Brushes.Black, New RectangleF(columns(1).X + 3, headerY + 2, columns(1).Width - 6, headerHeight - 4), StringNear())
                g.DrawString("мерка", font10, Brushes.Black, New RectangleF(columns(2).X + 3, headerY + 2, columns(2).Width - 6, headerHeight - 4), StringNear())
                g.DrawString("количина", font10, Brushes.Black, New RectangleF(columns(3).X + 3, headerY + 2, columns(3).Width - 6, headerHeight - 4), StringNear())
                g.DrawString("ед. цена", font10, Brushes.Black, New RectangleF(columns(4).X + 3, headerY + 2, columns(4).Width - 6, headerHeight - 4), StringNear())
                g.DrawString("вкупно", font10B, Brushes.Black, New RectangleF(columns(5).X + 3, headerY + 2, columns(5).Width - 6, headerHeight - 4), StringNear())

                headerY += headerHeight + 1
                Dim rowIndex As Integer = 1
                For Each item As DocumentXItem In page.Items
                    Dim rowHeight As Integer = LegacyBillItemHeight(g, item)
                    Dim borderRect As New Rectangle(10, headerY, 780, rowHeight)
                    g.FillRectangle(rowShadowBrush, columns(0).X, headerY, columns(0).Width, rowHeight)
                    g.DrawRectangle(pen1, borderRect)
                    g.DrawString(rowIndex.ToString(CultureInfo.InvariantCulture), fontArial, Brushes.Black, New RectangleF(columns(0).X + 3, headerY + 2, columns(0).Width - 6, rowHeight - 4), StringNear())
                    g.DrawString(ItemName(item), fontArial, Brushes.Black, New RectangleF(columns(1).X + 3, headerY + 2, columns(1).Width - 6, rowHeight - 4), StringNear())
                    g.DrawString(FirstText(item.Unit, item.Article?.Unit), fontArial, Brushes.Black, New RectangleF(columns(2).X + 3, headerY + 2, columns(2).Width - 6, rowHeight - 4), StringNear())
                    g.DrawString(FormatBillPrintNumber(item.Quantity), fontNumberArial, Brushes.Black, New RectangleF(columns(3).X + 3, headerY + 2, columns(3).Width - 6, rowHeight - 4), StringFar())
                    g.DrawString(FormatBillPrintNumber(item.Price_Out), fontNumberArial, Brushes.Black, New RectangleF(columns(4).X + 3, headerY + 2, columns(4).Width - 6, rowHeight - 4), StringFar())
                    ' The line total is Price_Out times Quantity, rounded to a whole number by the
                    ' N0 format and grouped with spaces.
                    g.DrawString(FormatBillPrintNumber(item.Price_Out * item.Quantity), fontNumberArialBold, Brushes.Black, New RectangleF(columns(5).X + 3, headerY + 2, columns(5).Width - 6, rowHeight - 4), StringFar())
                    headerY += rowHeight
                    rowIndex += 1
                Next
            End Using

            Return headerY
        End Function

        ''' <summary>
        ''' Draws the delivery table at the same 150 header and 181 first row as the bill, with four
        ''' columns and an optional note row under each item.
        ''' </summary>
        Private Function DrawLegacyDeliveryItems(ByVal g As Graphics, ByVal page As InvoicePrintPage) As Integer
            Dim headerY As Integer = 150

            Using headerBrush As New SolidBrush(Color.Gainsboro),
                rowShadowBrush As New SolidBrush(Color.Gainsboro),
                pen As New Pen(Color.Black, 1),
                pen1 As New Pen(Color.Silver, 1),
                font10 As New Font("Segoe UI", 10, FontStyle.Regular),
                fontArial As New Font("Segoe UI", 10, FontStyle.Regular),
                fontNumberArial As New Font("Lekton", 10, FontStyle.Regular),
                font9 As New Font("Calibri", 9, FontStyle.Regular)

                Dim columns = LegacyDeliveryColumns()

                g.FillRectangle(headerBrush, 10, headerY, 780, 30)
                g.DrawRectangle(pen, 10, headerY, 780, 30)
                For Each column In columns
                    g.DrawLine(pen, column.X, headerY, column.X, headerY + 30)
                Next
                g.DrawLine(pen, 790, headerY, 790, headerY + 30)

                g.DrawString("рб", font10, Brushes.Black, New RectangleF(columns(0).X + 3, headerY + 2, columns(0).Width - 6, 26), StringNear())
                g.DrawString("артикл (услуга)", font10, Brushes.Black, New RectangleF(columns(1).X + 3, headerY + 2, columns(1).Width - 6, 26), StringNear())
                g.DrawString("мера", font10, Brushes.Black, New RectangleF(columns(2).X + 3, headerY + 2, columns(2).Width - 6, 26), StringNear())
                g.DrawString("количина", font10, Brushes.Black, New RectangleF(columns(3).X + 3, headerY + 2, columns(3).Width - 6, 26), StringNear())

                headerY += 31
                Dim rowIndex As Integer = 1
                For Each item As DocumentXItem In page.Items
                    Dim rowHeight As Integer = LegacyDeliveryItemHeight(g, item)
                    Dim borderRect As New Rectangle(10, headerY, 780, rowHeight)
                    g.FillRectangle(rowShadowBrush, columns(0).X, headerY, columns(0).Width, rowHeight)
                    g.DrawRectangle(pen1, borderRect)
                    g.DrawString(rowIndex.ToString(CultureInfo.InvariantCulture), fontArial, Brushes.Black, New RectangleF(columns(0).X + 3, headerY + 2, columns(0).Width - 6, rowHeight - 4), StringNear())
                    g.DrawString(ItemName(item), fontArial, Brushes.Black, New RectangleF(columns(1).X + 3, headerY + 2, columns(1).Width - 6, rowHeight - 4), StringNear())
                    g.DrawString(FirstText(item.Unit, item.Article?.Unit), fontArial, Brushes.Black, New RectangleF(columns(2).X + 3, headerY + 2, columns(2).Width - 6, rowHeight - 4), StringNear())
                    g.DrawString(FormatDeliveryQuantity(item.Quantity), fontNumberArial, Brushes.Black, New RectangleF(columns(3).X + 3, headerY + 2, columns(3).Width - 6, rowHeight - 4), StringFar())
                    headerY += rowHeight

                    ' This must use the same note height as the delivery split in BuildPages, or rows
                    ' shift away from the planned split.
                    Dim noteHeight As Integer = LegacyDeliveryItemNoteHeight(g, item)
                    If noteHeight > 0 Then
                        Dim noteRect As New Rectangle(10, headerY, 780, noteHeight)
                        g.DrawRectangle(pen1, noteRect)
                        ' The prefix drawn here is the same text LegacyDeliveryItemNoteHeight
                        ' measures, so the measured and drawn note heights stay equal.
                        g.DrawString("┗ " & item.Note, font9, Brushes.Black, New RectangleF(noteRect.X + 3, noteRect.Y + 1, noteRect.Width - 6, noteRect.Height - 2), StringNear())
                        headerY += noteHeight
                    End If

                    rowIndex += 1
                Next
            End Using

            Return headerY
        End Function

        ''' <summary>
        ''' Draws the document note at the measured height that the delivery split reserved, then
        ''' the signature block straight below it.
        ''' </summary>
        Private Sub DrawLegacyDeliveryRecap(ByVal g As Graphics, ByVal y As Integer)
            Dim note As String = InvoiceNote()
            If Not String.IsNullOrWhiteSpace(note) Then
                Using font9 As New Font("Calibri", 9, FontStyle.Regular)
                    Dim noteHeight As Integer = LegacyDeliveryDocumentNoteHeight(g)
                    g.DrawString(note, font9, Brushes.Black, New RectangleF(10, y, 780, noteHeight))
                    y += noteHeight
                End Using
            End If

            DrawLegacyBillSignatures(g, y)
        End Sub

        Private Sub DrawLegacyBillTotal(ByVal g As Graphics, ByVal y As Integer)
            Using font16 As New Font("Segoe UI", 16, FontStyle.Bold),
                fontTotal As New Font("Bahnschrift", 17, FontStyle.Bold),
                pen As New Pen(Color.Black, 1)

                ' The box starts 8 above y, so the bill's y of table bottom + 20 puts the box 12
                ' below the last row.
                Dim totalbox As New Rectangle(440, y - 8, 350, 45)
                g.DrawRectangle(pen, totalbox)
                g.DrawString("Вкупно", font16, Brushes.Black, New RectangleF(totalbox.X + 4, totalbox.Y + 2, 150, totalbox.Height - 4), StringNear())
                Dim totalRect = New RectangleF(totalbox.X + 154, totalbox.Y + 2, totalbox.Width - 164, totalbox.Height)
                g.DrawString(FormatBillPrintNumber(SelectedDocument.Amount_Out), fontTotal, Brushes.Black, totalRect, StringFar())
            End Using
        End Sub

        ''' <summary>
        ''' A 48-high box with two split lines for the handover and receipt labels. At y + 50 comes
        ''' a line with the date, company name and city, and at y + 70 a grey stamp with this
        ''' machine's name and the current time.
        ''' </summary>
        Private Sub DrawLegacyBillSignatures(ByVal g As Graphics, ByVal y As Integer)
            Using font9 As New Font("Calibri", 9, FontStyle.Regular),
                font12 As New Font("Calibri", 12),
                pen As New Pen(Color.Black, 1),
                pen1 As New Pen(Color.Silver, 1)

                Dim predajBox As New Rectangle(10, y, 780, 48)
                g.DrawRectangle(pen, predajBox)
                g.DrawString("Предал", font9, Brushes.Black, 290, y)
                g.DrawString("Примил", font9, Brushes.Black, 550, y)
                g.DrawLine(pen1, 285, y + 8, 285, y + 40)
                g.DrawLine(pen1, 545, y + 8, 545, y + 40)
                g.DrawString($"{FormatDate(DocumentDate())} - {FirstText(SelectedCompany.Short_Name, SelectedCompany.Whole_Name)} - {FirstText(SelectedCompany.City, SelectedCompany.Parent_Connection?.City)}", font12, Brushes.Black, 20, y + 50)
                g.DrawString($"Документот е испечатен од: {Environment.MachineName} / {DateTime.Now:dd.MM.yyyy HH:mm:ss}", font9, Brushes.Silver, 22, y + 70)
            End Using
        End Sub

        ''' <summary>
        ''' Concatenating with an empty string turns a Nothing text into an empty string before
        ''' drawing. The text box is inset 3 on each side and 2 from the row's top and bottom.
        ''' </summary>
        Private Shared Sub DrawCell(
            ByVal g As Graphics,
            ByVal text As String,
            ByVal font As Font,
            ByVal column As InvoiceColumn,
            ByVal y As Integer,
            ByVal h As Integer,
            ByVal format As StringFormat)

            g.DrawString(text & "", font, Brushes.Black, New RectangleF(column.X + 3, y + 2, column.Width - 6, h - 4), format)
        End Sub

        ''' <summary>
        ''' Draws the small 5 by 5 square placed on the top edge of the header boxes.
        ''' </summary>
        Private Shared Sub DrawBoxMarker(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer)
            Using pen As New Pen(Color.Black, 1)
                g.DrawRectangle(pen, x, y, 5, 5)
            End Using
        End Sub

        ''' <summary>
        ''' In both invoice layouts each column's X equals the previous X plus its width, and the
        ''' widths add up to 771, so the table ends exactly at 799. Index 1 is always the
        ''' description column, whose width ItemHeight reads.
        ''' </summary>
        Private Function ItemColumns() As InvoiceColumn()
            Select Case SelectedKind
                Case SalesPrintDocumentKind.Bill
                    Return {
                        New InvoiceColumn(LeftMargin, 45, "рб"),
                        New InvoiceColumn(73, 400, "артикл (услуга)"),
                        New InvoiceColumn(473, 50, "мера"),
                        New InvoiceColumn(523, 80, "кол."),
                        New InvoiceColumn(603, 85, "ед. цена"),
                        New InvoiceColumn(688, 111, "вкупно")}
                Case SalesPrintDocumentKind.DeliveryNote
                    Return {
                        New InvoiceColumn(LeftMargin, 50, "рб"),
                        New InvoiceColumn(78, 511, "артикл (услуга)"),
                        New InvoiceColumn(589, 80, "мера"),
                        New InvoiceColumn(669, 130, "количина")}
                Case Else
                    If ShowDiscount Then
                        Return {
                            New InvoiceColumn(LeftMargin, 42, Tr("р.б.", "No.") & Environment.NewLine & Tr("шифра", "Code")),
                            New InvoiceColumn(70, 200, Tr("артикл (услуга)", "Article / service")),
                            New InvoiceColumn(270, 43, Tr("мера", "Unit")),
                            New InvoiceColumn(313, 50, Tr("кол.", "Quantity")),
                            New InvoiceColumn(363, 65, Tr("осн. цена", "Regular price")),
                            New InvoiceColumn(428, 42, Tr("попуст", "Discount") & Environment.NewLine & "%"),
                            New InvoiceColumn(470, 60, Tr("ед. цена", "Unit price")),
                            New InvoiceColumn(530, 65, Tr("износ", "Amount")),
                            New InvoiceColumn(595, 28, "%"),
                            New InvoiceColumn(623, 55, Tr("ДДВ", "VAT")),
                            New InvoiceColumn(678, 55, Tr("цена", "Price")),
                            New InvoiceColumn(733, 66, Tr("вкупно", "Total"))
                        }
                    Else
                        Return {
                            New InvoiceColumn(LeftMargin, 45, Tr("р.б.", "No.") & Environment.NewLine & Tr("шифра", "Code")),
                            New InvoiceColumn(73, 268, Tr("артикл (услуга)", "Article / service")),
                            New InvoiceColumn(341, 40, Tr("мера", "Unit")),
                            New InvoiceColumn(381, 60, Tr("кол.", "Quantity")),
                            New InvoiceColumn(441, 70, Tr("ед. цена", "Unit price")),
                            New InvoiceColumn(511, 80, Tr("износ", "Amount")),
                            New InvoiceColumn(591, 28, "%"),
                            New InvoiceColumn(619, 70, Tr("ДДВ", "VAT")),
                            New InvoiceColumn(689, 55, Tr("цена", "Price")),
                            New InvoiceColumn(744, 55, Tr("вкупно", "Total"))}
                    End If
            End Select
        End Function

        ''' <summary>
        ''' Measures the name at the description width minus 6 and turns the measured height into
        ''' whole lines. The 0.1 tolerance stops a height a hair above one line from counting as
        ''' two. One line without a note gives 18 + 12 = 30, two lines with a note give 18 + 24 + 16
        ''' = 58, and no row is lower than 22.
        ''' </summary>
        Private Function ItemHeight(ByVal g As Graphics, ByVal item As DocumentXItem) As Integer
            Dim descriptionWidth As Integer = ItemColumns()(1).Width
            Using font8 As New Font("Calibri", 8)
                Dim descriptionSize = g.MeasureString(ItemName(item), font8, Math.Max(1, descriptionWidth - 6))
                Dim lineHeight = Math.Max(1.0F, g.MeasureString("Ag", font8, Integer.MaxValue).Height)
                Dim lineCount = Math.Max(1, CInt(Math.Ceiling((descriptionSize.Height - 0.1F) / lineHeight)))
                Dim noteLines = If(String.IsNullOrWhiteSpace(item.Note), 0, 1)
                Return Math.Max(If(SelectedKind = SalesPrintDocumentKind.DeliveryNote, 34, 22), 18 + lineCount * 12 + noteLines * 16)
            End Using
        End Function

        ''' <summary>
        ''' Measures the name at 400 wide in the same font the row is drawn with, adds 4 for the
        ''' cell padding, and never returns less than 22.
        ''' </summary>
        Private Function LegacyBillItemHeight(ByVal g As Graphics, ByVal item As DocumentXItem) As Integer
            Using font10 As New Font("Segoe UI", 10)
                Dim descriptionSize = g.MeasureString(ItemName(item), font10, 400)
                Return Math.Max(22, CInt(Math.Ceiling(descriptionSize.Height)) + 4)
            End Using
        End Function

        ''' <summary>
        ''' The same measurement at 520 wide, the width of the delivery table's description column.
        ''' The note row's height is computed separately.
        ''' </summary>
        Private Function LegacyDeliveryItemHeight(ByVal g As Graphics, ByVal item As DocumentXItem) As Integer
            Using font10 As New Font("Segoe UI", 10)
                Dim descriptionSize = g.MeasureString(ItemName(item), font10, 520)
                Return Math.Max(22, CInt(Math.Ceiling(descriptionSize.Height)) + 4)
            End Using
        End Function

        ''' <summary>
        ''' Returns 0 when the item has no note, so no note row is drawn or reserved. Otherwise the
        ''' prefixed note is measured at 774, which is the 780-wide row minus 6, with 4 added and a
        ''' minimum of 18.
        ''' </summary>
        Private Function LegacyDeliveryItemNoteHeight(ByVal g As Graphics, ByVal item As DocumentXItem) As Integer
            If String.IsNullOrWhiteSpace(item.Note) Then Return 0
            Using font9 As New Font("Calibri", 9)
                Dim noteSize = g.MeasureString("┗ " & item.Note, font9, 774)
                Return Math.Max(18, CInt(Math.Ceiling(noteSize.Height)) + 4)
            End Using
        End Function

        ''' <summary>
        ''' Measures the full translated note at the 780 width it is drawn at, with no padding and a
        ''' minimum of 18. It returns 0 when there is no note.
        ''' </summary>
        Private Function LegacyDeliveryDocumentNoteHeight(ByVal g As Graphics) As Integer
            Dim note As String = InvoiceNote()
            If String.IsNullOrWhiteSpace(note) Then Return 0

            Using font9 As New Font("Calibri", 9)
                Dim noteSize = g.MeasureString(note, font9, 780)
                Return Math.Max(18, CInt(Math.Ceiling(noteSize.Height)))
            End Using
        End Function

        ''' <summary>
        ''' The bill columns run edge to edge from x 10 to 790, which matches the 780-wide rows the
        ''' legacy table draws.
        ''' </summary>
        Private Shared Function LegacyBillColumns() As InvoiceColumn()
            Return {
                New InvoiceColumn(10, 45, "рб"),
                New InvoiceColumn(55, 395, "артикл (услуга)"),
                New InvoiceColumn(450, 55, "мерка"),
                New InvoiceColumn(505, 80, "Количина"),
                New InvoiceColumn(585, 85, "Ед. цена"),
                New InvoiceColumn(670, 120, "Вкупно")}
        End Function

        Private Shared Function LegacyDeliveryColumns() As InvoiceColumn()
            Return {
                New InvoiceColumn(10, 50, "рб"),
                New InvoiceColumn(60, 520, "артикл (услуга)"),
                New InvoiceColumn(580, 80, "мера"),
                New InvoiceColumn(660, 130, "количина")}
        End Function

        ''' <summary>
        ''' Reserves a fixed 48 for any non-blank note, the height of the note box in DrawRecap,
        ''' whatever the note's length.
        ''' </summary>
        Private Function CommentHeight() As Integer
            Return If(String.IsNullOrWhiteSpace(InvoiceNote()), 0, 48)
        End Function

        ''' <summary>
        ''' Bills and delivery notes use fixed titles. Invoices are titled by invoice type, and an
        ''' ordinary invoice with a currency ID above 0 is titled as a foreign invoice.
        ''' </summary>
        Private Function InvoiceTitle() As String
            Select Case SelectedKind
                Case SalesPrintDocumentKind.Bill
                    Return "Сметка"
                Case SalesPrintDocumentKind.DeliveryNote
                    Return "Испратница"
                Case Else
                    Select Case SelectedDocument.Invoice_Type
                        Case InvoiceType.Avance
                            Return Tr("Авансна фактура", "Advance invoice")
                        Case InvoiceType.Proforma
                            Return Tr("Профактура", "Proforma invoice")
                        Case InvoiceType.Cash
                            Return Tr("Готовинска фактура", "Cash invoice")
                        Case InvoiceType.CreditNote
                            Return Tr("Кредитно одобрение", "Credit note")
                        Case InvoiceType.DebitNote
                            Return Tr("Дебитно задолжување", "Debit note")
                        Case Else
                            Return If(SelectedDocument.Currency_ID.GetValueOrDefault() > 0, Tr("Странска фактура", "Foreign invoice"), Tr("Фактура", "Invoice"))
                    End Select
            End Select
        End Function

        ''' <summary>
        ''' Builds the note in layers. A VAT legal basis comes first, and without one a tax-free
        ''' document gets a warning line. The user's note follows with a label. Proforma and credit
        ''' or debit documents get a heading line on top, and a positive advance is appended last.
        ''' The final Trim removes the leading newline when only the advance line exists, so an
        ''' empty note with an advance of 500 becomes "Advance used: 500.00".
        ''' </summary>
        Private Function InvoiceNote() As String
            Dim note As String = If(SelectedDocument.Note, "")

            If Not String.IsNullOrWhiteSpace(SelectedDocument.Vat_Legal_Basis) Then
                Dim legalNote = Tr("Правна основа за ДДВ", "VAT legal basis") & ": " & SelectedDocument.Vat_Legal_Basis.Trim()
                note = If(String.IsNullOrWhiteSpace(note), legalNote, legalNote & Environment.NewLine & Tr("Забелешка", "Note") & ": " & note)
            ElseIf SelectedDocument.Tax_Free.GetValueOrDefault(False) Then
                Dim legalNote = Tr("ДДВ не е пресметан; задолжително внесете правна основа.", "VAT is not charged; a legal basis must be entered.")
                note = If(String.IsNullOrWhiteSpace(note), legalNote, legalNote & Environment.NewLine & Tr("Забелешка", "Note") & ": " & note)
            ElseIf Not String.IsNullOrWhiteSpace(note) Then
                note = Tr("Забелешка", "Note") & ": " & note
            End If

            If SelectedDocument.Invoice_Type = InvoiceType.Proforma Then
                note = Tr("ПРОФАКТУРА — НЕ Е ДАНОЧНА ФАКТУРА", "PROFORMA — NOT A TAX INVOICE") & If(String.IsNullOrWhiteSpace(note), "", Environment.NewLine & note)
            End If
            If SelectedDocument.Invoice_Type = InvoiceType.CreditNote OrElse SelectedDocument.Invoice_Type = InvoiceType.DebitNote Then
                note = $"{Tr("Поврзан документ", "Referenced document")}: {SelectedDocument.EInvoice_Reference_Number} {FormatDate(SelectedDocument.EInvoice_Reference_Date)}; {Tr("Причина", "Reason")}: {SelectedDocument.EInvoice_Correction_Reason}" & If(String.IsNullOrWhiteSpace(note), "", Environment.NewLine & note)
            End If
            If SelectedDocument.EInvoice_Advance_Amount.GetValueOrDefault() > 0 Then
                note &= Environment.NewLine & $"{Tr("Искористен аванс", "Advance used")}: {FormatNumber(SelectedDocument.EInvoice_Advance_Amount.Value, 2)}"
            End If

            Return note.Trim()
        End Function

        ''' <summary>
        ''' An assigned BankAccount is returned without touching storage. Otherwise the company's
        ''' account list is created when missing, reloaded and its first entry returned. Nothing is
        ''' cached, so every header draw repeats the reload, and any exception gives Nothing.
        ''' </summary>
        Private Function FirstBankAccount() As Bank_Account
            If SelectedBankAccount IsNot Nothing Then Return SelectedBankAccount
            Try
                If SelectedCompany.Bank_Accounts Is Nothing Then
                    SelectedCompany.Bank_Accounts = New Bank_Accounts(SelectedCompany)
                End If
                SelectedCompany.Bank_Accounts.Reload(False)
                Return SelectedCompany.Bank_Accounts.List.FirstOrDefault()
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Any exception raised while the document's client is read becomes Nothing, so header
        ''' drawing can go on with only the stored client name.
        ''' </summary>
        Private Function SafeClient() As Client
            Try
                Return SelectedDocument.Client
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The document's stored subject name is used when present. With no name and no positive
        ''' subject ID, the result is an empty string. Otherwise one server read asks for that
        ''' client's subject and takes the row whose Id matches, falling back to the result's own
        ''' display name. The answer is cached, including an empty one after a failure.
        ''' </summary>
        Private Function SubjectDisplayName() As String
            If ResolvedSubjectDisplayName IsNot Nothing Then Return ResolvedSubjectDisplayName

            ResolvedSubjectDisplayName = FirstText(SelectedDocument.Subject_Display_Name)
            Dim subjectId = SelectedDocument.Subject_ID.GetValueOrDefault()
            If Not String.IsNullOrWhiteSpace(ResolvedSubjectDisplayName) OrElse subjectId <= 0 Then
                Return ResolvedSubjectDisplayName
            End If

            Try
                Dim data = Zallavex_Module.Get_Data(New Data_In(SelectedCompany.Parent_Connection.User, Operation_Type.Client_Subjects_Read) With {
                .Client_Subject_Data = New Client_Subject_Data_In() With {.Database = SelectedCompany.Parent_Connection.Database,
                           .Client_ID = SelectedDocument.Client_ID,
                           .Subject_ID = subjectId,
                           .Active_Only = False,
                           .Limit = 1}}, SelectedCompany.Parent_Connection.Server_Address)
                Dim item = data?.Client_Subject_Result?.Subjects?.FirstOrDefault(Function(row) row.Id = subjectId)
                ResolvedSubjectDisplayName = FirstText(item?.Display_Name, data?.Client_Subject_Result?.Display_Name)
            Catch
                ResolvedSubjectDisplayName = ""
            End Try
            Return ResolvedSubjectDisplayName
        End Function

        ''' <summary>
        ''' Falls back from Date to Document_Date to today, so headers, due dates and signatures
        ''' always have a date to print.
        ''' </summary>
        Private Function DocumentDate() As DateTime
            Return If(SelectedDocument.Date, If(SelectedDocument.Document_Date, Date.Today))
        End Function

        ''' <summary>
        ''' Falls back through the item name, fiscal name and article name to a generated label.
        ''' With no article ID, that label ends in 0.
        ''' </summary>
        Private Shared Function ItemName(ByVal item As DocumentXItem) As String
            Return FirstText(item.Name, item.Fiscal_Name, item.Article?.Name, $"Артикал {item.Article_ID.GetValueOrDefault()}")
        End Function

        ''' <summary>
        ''' Tax_Out wins over Tax_Percent, and a missing rate counts as 0%.
        ''' </summary>
        Private Shared Function TaxPercent(ByVal item As DocumentXItem) As Decimal
            Return If(item.Tax_Out, If(item.Tax_Percent, 0D))
        End Function

        Private Shared Function SafeDecimal(ByVal value As Decimal?) As Decimal
            Return If(value, 0D)
        End Function

        ''' <summary>
        ''' Only the yes/no answer is wanted here. The totals are computed and discarded.
        ''' </summary>
        Private Function HasDiscountSummary() As Boolean
            Dim invoiceTotal As Decimal
            Dim discountTotal As Decimal
            Return TryGetDiscountSummary(invoiceTotal, discountTotal)
        End Function

        ''' <summary>
        ''' Adds up how far each item's Price_Base exceeds its Price_Out times the quantity. A base
        ''' of 150, a price of 120 and a quantity of 2 give a discount of 60, and with Amount_Out
        ''' 240 the printed total amount is 300. Items priced at or above their base add nothing.
        ''' The method returns False whenever discount mode is off or the sum is 0.
        ''' </summary>
        Private Function TryGetDiscountSummary(ByRef invoiceTotal As Decimal, ByRef discountTotal As Decimal) As Boolean
            invoiceTotal = SelectedDocument.Amount_Out
            discountTotal = 0D

            If Not ShowDiscount Then Return False

            For Each item As DocumentXItem In SelectedDocument.Items
                Dim regularUnitPrice = SafeDecimal(item.Price_Base)
                Dim actualUnitPrice = SafeDecimal(item.Price_Out)
                If regularUnitPrice > actualUnitPrice Then
                    discountTotal += (regularUnitPrice - actualUnitPrice) * item.Quantity
                End If
            Next

            invoiceTotal += discountTotal
            Return discountTotal > 0D
        End Function

        ''' <summary>
        ''' Removes a percentage tax from a tax-inclusive amount: 118 at 18 becomes 118 / 1.18 =
        ''' 100. A rate of 0 returns the amount unchanged.
        ''' </summary>
        Private Shared Function BaseFromTotal(
            ByVal total As Decimal,
            ByVal taxRate As Decimal) As Decimal

            If taxRate = 0D Then Return total
            Return total / (1D + taxRate / 100D)
        End Function

        ''' <summary>A missing date prints as an empty string.</summary>
        Private Shared Function FormatDate(ByVal value As Date?) As String
            Return If(value?.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture), "")
        End Function

        ''' <summary>
        ''' With HideFinalDecimals set, only a zero fraction is dropped: "1,234.00" becomes "1,234",
        ''' while "1,234.50" stays as it is.
        ''' </summary>
        Private Function FormatFinalNumber(ByVal value As Decimal) As String
            Dim formatted As String = FormatNumber(value, 2)
            If HideFinalDecimals AndAlso formatted.EndsWith(".00", StringComparison.Ordinal) Then
                Return formatted.Substring(0, formatted.Length - 3)
            End If
            Return formatted
        End Function

        ''' <summary>
        ''' The invariant culture fixes "," as the group separator and "." as the decimal point,
        ''' whatever the machine's culture.
        ''' </summary>
        Private Shared Function FormatNumber(ByVal value As Decimal, ByVal decimals As Integer) As String
            Return value.ToString("N" & decimals, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Zero prints as an empty string, so cells with no price, tax or quantity stay blank.
        ''' </summary>
        Private Shared Function FormatCellNumber(ByVal value As Decimal, ByVal decimals As Integer) As String
            If value = 0D Then Return ""
            Return FormatNumber(value, decimals)
        End Function

        ''' <summary>
        ''' Rounds to a whole number and groups thousands with spaces: 1234567.6 becomes "1,234,568"
        ''' and then "1 234 568". A missing value prints as 0.
        ''' </summary>
        Private Shared Function FormatBillPrintNumber(ByVal value As Decimal?) As String
            Return (If(value, 0D)).ToString("N0", CultureInfo.InvariantCulture).Replace(",", " ")
        End Function

        ''' <summary>
        ''' Uses the current culture's decimal separator and drops the fraction only when it is
        ''' zero: 2 prints as "2" and 2.5 as "2.50".
        ''' </summary>
        Private Shared Function FormatDeliveryQuantity(ByVal value As Decimal?) As String
            Dim formatted As String = (If(value, 0D)).ToString("N2", CultureInfo.CurrentCulture)
            Dim zeroDecimals As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator & "00"
            If formatted.EndsWith(zeroDecimals, StringComparison.Ordinal) Then
                Return formatted.Substring(0, formatted.Length - zeroDecimals.Length)
            End If
            Return formatted
        End Function

        ''' <summary>
        ''' Returns the Macedonian text when no translator is set or the translator returns a blank
        ''' string, so a label is never left empty.
        ''' </summary>
        Private Function Tr(ByVal macedonian As String, ByVal english As String) As String
            If _translateText Is Nothing Then Return macedonian
            Dim translated = _translateText(macedonian, english)
            Return If(String.IsNullOrWhiteSpace(translated), macedonian, translated)
        End Function

        ''' <summary>
        ''' Returns the first argument that is not Nothing, empty or whitespace, trimmed, or an
        ''' empty string when none qualifies.
        ''' </summary>
        Private Shared Function FirstText(ByVal ParamArray values As String()) As String
            For Each value In values
                If Not String.IsNullOrWhiteSpace(value) Then Return value.Trim()
            Next
            Return ""
        End Function

        ''' <summary>
        ''' True only when the text holds at least one letter or digit, so names made only of
        ''' punctuation count as missing.
        ''' </summary>
        Private Shared Function HasUsefulText(ByVal value As String) As Boolean
            If String.IsNullOrWhiteSpace(value) Then Return False
            Return value.Any(Function(ch) Char.IsLetterOrDigit(ch))
        End Function

        ''' <summary>
        ''' Each thread reuses one StringFormat instance per alignment, so callers must not dispose
        ''' or change it.
        ''' </summary>
        <ThreadStatic> Private Shared _stringNear As StringFormat
        <ThreadStatic> Private Shared _stringFar As StringFormat
        <ThreadStatic> Private Shared _stringCenter As StringFormat

        ''' <summary>
        ''' Created on first use, because a ThreadStatic field is Nothing on each thread until that
        ''' thread assigns it. Each alignment also centres text vertically in its box.
        ''' </summary>
        Private Shared Function StringNear() As StringFormat
            If _stringNear Is Nothing Then _stringNear = New StringFormat With {.Alignment = StringAlignment.Near, .LineAlignment = StringAlignment.Center}
            Return _stringNear
        End Function

        Private Shared Function StringFar() As StringFormat
            If _stringFar Is Nothing Then _stringFar = New StringFormat With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Center}
            Return _stringFar
        End Function

        Private Shared Function StringCenter() As StringFormat
            If _stringCenter Is Nothing Then _stringCenter = New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            Return _stringCenter
        End Function

    End Class

End Namespace
