' Builds a printable, paged calculation sheet for one document. It pairs each document item with
' the matching entry in a JSON calculation stored on the document, and draws a header, four
' summary boxes and a 14-column item table. The constructor parses the JSON, builds the rows and
' counts the pages before the window's controls are filled. One page-drawing routine serves both
' the printer and the on-screen preview. CurrentPage and PrintAllPages are shared state: the print
' buttons and the preview set them before drawing and restore them afterwards, so the page shown
' on screen stays in step with the page dropdown.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Namespace Controls.Incoming
    ''' <summary>
    ''' Window that owns the print rows, the PrintDocument and the paging state. Every drawing call
    ''' reads CurrentPage to decide which slice of PrintItems to render.
    ''' </summary>
    Public Class ForexCalculationPrintWindow

        ''' <summary>
        ''' PaperSize takes hundredths of an inch, so the sheet is 11.69 by 8.27 inches with the
        ''' long side across. The same numbers give the preview bitmap's pixel size and bound every
        ''' drawing coordinate.
        ''' </summary>
        Private Const PageWidth As Integer = 1169
        Private Const PageHeight As Integer = 827
        ''' <summary>
        ''' Item rows per page. The paging formula, the row slicing and the footer all depend on
        ''' this value. DrawGroupBox also uses it as its header band height.
        ''' </summary>
        Private Const RowsPerPage As Integer = 22
        Private Const RowHeight As Integer = 20

        Private ReadOnly SelectedDocument As DocumentX
        Private ReadOnly PrintDoc As PrintDocument
        Private ReadOnly AlignLeft As StringFormat
        Private ReadOnly AlignCenter As StringFormat
        Private ReadOnly AlignRight As StringFormat
        Private ReadOnly PrintItems As List(Of ForexCalculationPrintItem)
        Private PageCount As Integer
        ''' <summary>
        ''' One-based page that the next draw will render. Printing all pages advances it, and the
        ''' print buttons reset it from the page dropdown.
        ''' </summary>
        Private CurrentPage As Integer = 1
        ''' <summary>
        ''' When True, each PrintPage call advances CurrentPage and requests another page until the
        ''' last one is drawn.
        ''' </summary>
        Private PrintAllPages As Boolean
        ''' <summary>
        ''' Set while the dropdowns are being filled, so selection handlers do not save settings or
        ''' re-render partway through.
        ''' </summary>
        Private LoadingControls As Boolean
        ''' <summary>
        ''' Parsed calculation JSON. It is Nothing when the document carries none or the text fails
        ''' to parse, and every reader then falls back to zero or blank.
        ''' </summary>
        Private ForexData As Newtonsoft.Json.Linq.JObject

        Public Sub New(document As DocumentX)
            InitializeComponent()
            SelectedDocument = document
            ' The check comes before parsing, because ParseForex and BuildPrintItems dereference
            ' the document immediately.
            If SelectedDocument Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            ' ForexData must exist before BuildPrintItems, which reads its "items" array, and
            ' before any drawing reads header values from it.
            ForexData = ParseForex(SelectedDocument)
            PrintItems = BuildPrintItems(SelectedDocument, ForexData)
            ' VB's / is floating division, so the floor yields whole pages of 22. For 0 items,
            ' Floor(-1/22) + 1 = 0, raised to 1. For 22 items, Floor(21/22) + 1 = 1. For 23 items,
            ' Floor(22/22) + 1 = 2.
            PageCount = Math.Max(1, CInt(Math.Floor((PrintItems.Count - 1) / RowsPerPage)) + 1)
            ' The three formats are created before LoadPrintControls, because that call ends with
            ' a preview render that draws cells with them.
            AlignLeft = New StringFormat With {
                    .Alignment = StringAlignment.Near,
                    .LineAlignment = StringAlignment.Center
                }
            AlignCenter = New StringFormat With {
                    .Alignment = StringAlignment.Center,
                    .LineAlignment = StringAlignment.Center
                }
            AlignRight = New StringFormat With {
                    .Alignment = StringAlignment.Far,
                    .LineAlignment = StringAlignment.Center
                }
            ' PrintDoc must be ready before LoadPrintControls, since the preview builds its event
            ' args from PrintDoc.DefaultPageSettings.
            PrintDoc = New PrintDocument With {.DocumentName = U("")}
            PrintDoc.DefaultPageSettings.PaperSize = New PaperSize("A4", PageWidth, PageHeight)
            PrintDoc.DefaultPageSettings.Landscape = False
            ' The same handler is called directly by RenderPreviewPage with a bitmap's Graphics,
            ' so it must not rely on anything a real print job supplies beyond e.Graphics.
            AddHandler PrintDoc.PrintPage, AddressOf PrintDocument_PrintPage
            LoadPrintControls()
        End Sub

        ''' <summary>
        ''' Fills the context label and the printer, page and scope dropdowns, restores the saved
        ''' printer, then wires the selection handlers and renders the first preview.
        ''' </summary>
        Private Sub LoadPrintControls()
            LoadingControls = True
            Try
                ContextTextBlock.Text = $"{U("")} {SelectedDocument.Number.GetValueOrDefault()} / {FormatDate(SelectedDocument.Document_Date)}"
                PrinterDropdown.ComboBox.Items.Clear()
                For Each printerName As String In PrinterSettings.InstalledPrinters
                    PrinterDropdown.ComboBox.Items.Add(printerName)
                Next
                If PrinterDropdown.ComboBox.Items.Count > 0 Then
                    Dim savedPrinter As Integer = 0
                    ' The saved setting is an index into the installed-printer list. A non-numeric
                    ' value leaves savedPrinter at 0.
                    Integer.TryParse(GetSetting("Magmat", "Print settings", "ForexCalculation", "0"), savedPrinter)
                    ' An index outside the current list, for example after printers are removed,
                    ' falls back to the first printer.
                    PrinterDropdown.ComboBox.SelectedIndex = If(savedPrinter >= 0 AndAlso savedPrinter < PrinterDropdown.ComboBox.Items.Count, savedPrinter, 0)
                End If

                PageDropdown.ComboBox.Items.Clear()
                For pageIndex As Integer = 1 To PageCount
                    PageDropdown.ComboBox.Items.Add($"{U("")} {pageIndex}")
                Next
                ' PageCount is at least 1, so the dropdown always has a first entry to select.
                If PageDropdown.ComboBox.Items.Count > 0 Then PageDropdown.ComboBox.SelectedIndex = 0

                PrintScopeDropdown.ComboBox.Items.Clear()
                PrintScopeDropdown.ComboBox.Items.Add(U(""))
                PrintScopeDropdown.ComboBox.Items.Add(U(""))
                ' Index 0 of the scope dropdown means "all pages" for ShouldPrintAllPages. Any
                ' other index prints only the page shown.
                PrintScopeDropdown.ComboBox.SelectedIndex = 0

                CopiesInteger.Value = 1
            Finally
                ' Cleared in Finally, so a failure while filling controls cannot leave the
                ' selection handlers permanently muted.
                LoadingControls = False
            End Try
            ' Removing before adding keeps each handler attached once if this method runs again.
            RemoveHandler PrinterDropdown.ComboBox.SelectionChanged, AddressOf PrinterDropdown_SelectionChanged
            RemoveHandler PageDropdown.ComboBox.SelectionChanged, AddressOf PageDropdown_SelectionChanged
            AddHandler PrinterDropdown.ComboBox.SelectionChanged, AddressOf PrinterDropdown_SelectionChanged
            AddHandler PageDropdown.ComboBox.SelectionChanged, AddressOf PageDropdown_SelectionChanged
            RenderPreviewPage()
        End Sub

        ''' <summary>
        ''' Draws CurrentPage, then either requests the next page or ends the job. In all-pages mode
        ''' it resets CurrentPage to 1 after the last page.
        ''' </summary>
        Private Sub PrintDocument_PrintPage(sender As Object, e As PrintPageEventArgs)
            DrawDocumentPage(e.Graphics)
            If PrintAllPages Then
                ' The increment happens after drawing: pages 1 to PageCount are each drawn once,
                ' and when CurrentPage passes PageCount the job stops.
                CurrentPage += 1
                If CurrentPage <= PageCount Then
                    e.HasMorePages = True
                Else
                    e.HasMorePages = False
                    CurrentPage = 1
                End If
            Else
                e.HasMorePages = False
            End If
        End Sub

        ''' <summary>
        ''' Renders one full page onto any Graphics: a company header, a centred title, a page
        ''' counter, four summary boxes, the table header, this page's rows and either a grand-total
        ''' footer or a continuation line.
        ''' </summary>
        Private Sub DrawDocumentPage(graphics As Graphics)
            graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
            ' The fonts are disposed when the page is finished. The 10-point font passed inline
            ' below is not in this block.
            Using titleFont As New Font("Arial", 16, System.Drawing.FontStyle.Bold), labelFont As New Font("Arial", 8, System.Drawing.FontStyle.Bold), valueFont As New Font("Arial", 8), forexFont As New Font("Calibri", 8), tableHeaderFont As New Font("Arial", 8, System.Drawing.FontStyle.Bold), tableFont As New Font("Arial", 7)
                ' Each line takes the first non-blank of several related names, so a missing link
                ' or a blank field falls through to the next candidate.
                Dim warehouseCompanyName As String = FirstText(SelectedDocument.Parent_Documents?.Parent_Connection?.Short_Name, SelectedDocument.Parent_Documents?.Parent_Connection?.Company?.Short_Name, SelectedDocument.Parent_Documents?.Parent_Connection?.Company?.Whole_Name)
                Dim warehouseCompanyAddress As String = FirstText(SelectedDocument.Parent_Documents?.Parent_Connection?.Address, SelectedDocument.Parent_Documents?.Parent_Connection?.Company?.Address)
                ' Totals are summed over all items, not just this page's rows, so every page shows
                ' the same document-wide figures in its summary boxes.
                Dim totals = PrintItems
                Dim subtotalForeign As Decimal = totals.Sum(Function(x) x.ForeignTotal)
                Dim subtotalHome As Decimal = totals.Sum(Function(x) x.HomeTotal)
                Dim subtotalCustoms As Decimal = totals.Sum(Function(x) x.Customs)
                Dim subtotalExpenses As Decimal = totals.Sum(Function(x) x.Expenses)
                Dim subtotalTax As Decimal = totals.Sum(Function(x) x.Tax)
                Dim subtotalPriceInBase As Decimal = totals.Sum(Function(x) x.PriceInBaseTotal)
                Dim subtotalPriceInTotal As Decimal = totals.Sum(Function(x) x.PriceInTotal)
                ' Read straight from the JSON root. It is 0, shown as a blank cell, when ForexData
                ' is Nothing or the field is missing or unparseable.
                Dim currencyRate As Decimal = DecimalValue(ForexData, "currency_rate")
                graphics.DrawString(warehouseCompanyName, New Font("Arial", 10, System.Drawing.FontStyle.Bold), Brushes.Black, 10, 18)
                graphics.DrawString(warehouseCompanyAddress, tableFont, Brushes.Black, 10, 34)
                Dim ecdTitle As String = $"{U("")} {U("")} {SelectedDocument.Number.GetValueOrDefault()}:"
                Dim ecdTitleSize As SizeF = graphics.MeasureString(ecdTitle, titleFont)
                ' The title is centred horizontally: the left edge is (1169 - measured width) / 2.
                graphics.DrawString(ecdTitle, titleFont, Brushes.Black, CSng((PageWidth - ecdTitleSize.Width) / 2), 26)
                graphics.DrawString($"{U("")} {CurrentPage} / {PageCount}", valueFont, Brushes.Black, 1085, 26)
                DrawGroupBox(graphics, labelFont, valueFont, 10, 66, 330, 132, U(""), New List(Of KeyValuePair(Of String, String)) From {Pair(U(""), FirstText(SelectedDocument.Client_Name)), Pair(U(""), SelectedDocument.Parent_Documents?.Parent_Connection?.Warehouse_ID?.ToString(CultureInfo.InvariantCulture)), Pair(U(""), FirstText(SelectedDocument.Document_Number)), Pair(U(""), StringValue(ForexData, "ecd_number")), Pair(U(""), FormatDate(SelectedDocument.Document_Date)), Pair(U(""), FormatDate(SelectedDocument.Document_Date))})
                DrawGroupBox(graphics, labelFont, valueFont, 354, 66, 250, 132, U(""), New List(Of KeyValuePair(Of String, String)) From {Pair(U(""), FormatAmount(subtotalForeign)), Pair(U(""), StringValue(ForexData, "currency_name")), Pair(U(""), FormatAmount(currencyRate, 4)), Pair(U(""), FormatAmount(subtotalHome))})
                ' The last value is (expenses + customs) / home total, printed to 6 decimals. It
                ' is 0, and so blank, when the home total is 0, to avoid dividing by zero. For
                ' example, 50 + 30 over 1000 gives 0.080000.
                DrawGroupBox(graphics, labelFont, valueFont, 618, 66, 250, 132, U(""), New List(Of KeyValuePair(Of String, String)) From {Pair(U(""), FormatAmount(ExpenseByHint("transport"))), Pair(U(""), FormatAmount(ExpenseByHint("sped"))), Pair(U(""), FormatAmount(totals.Sum(Function(x) x.AdditionalTotal))), Pair(U(""), FormatAmount(If(subtotalHome = 0D, 0D, (subtotalExpenses + subtotalCustoms) / subtotalHome), 6))})
                DrawGroupBox(graphics, labelFont, valueFont, 882, 66, 276, 132, U(""), New List(Of KeyValuePair(Of String, String)) From {Pair(U(""), FormatAmount(subtotalCustoms)), Pair(U(""), FormatAmount(subtotalTax)), Pair(U(""), FormatAmount(subtotalPriceInBase)), Pair(U(""), FormatAmount(subtotalPriceInTotal))})
                ' All table geometry hangs off this top edge. The header row runs from 222 to 242,
                ' and item rows start at 242.
                Dim tableTop As Integer = 222
                ' Column rectangles are contiguous from x = 10 to x = 1158, matching the 1148-wide
                ' outline drawn next.
                Dim columns As List(Of Rectangle) = BuildColumns(tableTop)
                graphics.FillRectangle(Brushes.Gainsboro, 10, tableTop, 1148, RowHeight)
                graphics.DrawRectangle(Pens.Black, 10, tableTop, 1148, RowHeight)
                DrawHeaderCell(graphics, tableHeaderFont, columns(0), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(1), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(2), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(3), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(4), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(5), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(6), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(7), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(8), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(9), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(10), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(11), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(12), U(""))
                DrawHeaderCell(graphics, tableHeaderFont, columns(13), U(""))
                ' Vertical separators are drawn at each column's left edge. The right edge at 1158
                ' is drawn separately on the following line.
                For Each rect As Rectangle In columns
                    graphics.DrawLine(Pens.Black, rect.X, tableTop, rect.X, tableTop + RowHeight)
                Next
                graphics.DrawLine(Pens.Black, 1158, tableTop, 1158, tableTop + RowHeight)
                Dim rowsOnPage As Integer = 0
                For rowIndex As Integer = 0 To RowsPerPage - 1
                    ' Maps a page row to a list index. On page 2, row 0 is item 22 and row 21 is
                    ' item 43.
                    Dim itemIndex As Integer = (CurrentPage - 1) * RowsPerPage + rowIndex
                    ' Stops early on a short last page. rowsOnPage then sizes the border and the
                    ' footer to the rows actually drawn.
                    If itemIndex > PrintItems.Count - 1 Then Exit For
                    rowsOnPage += 1
                    Dim rowY As Integer = tableTop + RowHeight + rowIndex * RowHeight
                    Dim item As ForexCalculationPrintItem = PrintItems(itemIndex)
                    Dim rect = BuildColumns(rowY)
                    ' The row number shown is the one-based position in the whole document, not
                    ' within the page.
                    DrawCell(graphics, forexFont, rect(0), (itemIndex + 1).ToString(CultureInfo.InvariantCulture), AlignRight)
                    DrawCell(graphics, forexFont, rect(1), item.Code.ToString(CultureInfo.InvariantCulture), AlignRight)
                    DrawCell(graphics, forexFont, rect(2), item.Name, AlignLeft)
                    DrawCell(graphics, forexFont, rect(3), item.Unit, AlignCenter)
                    DrawCell(graphics, forexFont, rect(4), FormatAmount(item.Quantity), AlignRight)
                    DrawCell(graphics, forexFont, rect(5), FormatAmount(item.PriceInForeign, 4), AlignRight)
                    DrawCell(graphics, forexFont, rect(6), FormatAmount(item.ForeignTotal), AlignRight)
                    DrawCell(graphics, forexFont, rect(7), FormatAmount(item.Expenses), AlignRight)
                    DrawCell(graphics, forexFont, rect(8), FormatAmount(item.CustomsRate), AlignRight)
                    DrawCell(graphics, forexFont, rect(9), FormatAmount(item.Customs), AlignRight)
                    DrawCell(graphics, forexFont, rect(10), FormatAmount(item.PriceInBaseTotal), AlignRight)
                    DrawCell(graphics, forexFont, rect(11), FormatAmount(item.TaxRate), AlignRight)
                    DrawCell(graphics, forexFont, rect(12), FormatAmount(item.Tax), AlignRight)
                    DrawCell(graphics, forexFont, rect(13), FormatAmount(item.PriceInTotal), AlignRight)
                    graphics.DrawLine(New Pen(Brushes.Silver, 0.5F), 10, rowY + RowHeight, 1158, rowY + RowHeight)
                Next
                ' The body outline is drawn after the rows, so its height matches rowsOnPage. With
                ' no items this is a zero-height rectangle.
                graphics.DrawRectangle(Pens.Black, 10, tableTop + RowHeight, 1148, rowsOnPage * RowHeight)
                For Each rect In columns
                    graphics.DrawLine(Pens.Black, rect.X, tableTop + RowHeight, rect.X, tableTop + RowHeight + rowsOnPage * RowHeight)
                Next
                graphics.DrawLine(Pens.Black, 1158, tableTop + RowHeight, 1158, tableTop + RowHeight + rowsOnPage * RowHeight)
                ' The footer sits one row below the last drawn row. A full page puts it at 222 +
                ' 20 + 440 + 20 = 702, above the signature lines at 748.
                Dim footerY As Integer = tableTop + RowHeight + rowsOnPage * RowHeight + RowHeight
                ' Only the last page carries the grand total and the two signature lines. Other
                ' pages print a continuation line naming page CurrentPage + 1.
                If CurrentPage = PageCount Then
                    graphics.DrawString(U(""), labelFont, Brushes.Black, 890, footerY)
                    graphics.DrawString(FormatAmount(subtotalPriceInTotal), labelFont, Brushes.Black, New Rectangle(1000, footerY - 4, 150, 18), AlignRight)
                    graphics.DrawLine(Pens.Black, 70, 748, 250, 748)
                    graphics.DrawLine(Pens.Black, 890, 748, 1070, 748)
                    graphics.DrawString(U(""), tableFont, Brushes.Black, New Rectangle(70, 752, 180, 18), AlignCenter)
                    graphics.DrawString(U(""), tableFont, Brushes.Black, New Rectangle(890, 752, 180, 18), AlignCenter)
                Else
                    graphics.DrawString($"{U("")} {CurrentPage + 1}", tableFont, Brushes.Black, 330, footerY)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Creates the 14 column cells for a row whose top is y. Widths are fixed, so the header
        ''' and every row line up on the same x positions.
        ''' </summary>
        Private Shared Function BuildColumns(y As Integer) As List(Of Rectangle)
            Return New List(Of Rectangle) From {
                New Rectangle(10, y, 32, RowHeight),
                New Rectangle(42, y, 55, RowHeight),
                New Rectangle(97, y, 250, RowHeight),
                New Rectangle(347, y, 45, RowHeight),
                New Rectangle(392, y, 60, RowHeight),
                New Rectangle(452, y, 76, RowHeight),
                New Rectangle(528, y, 82, RowHeight),
                New Rectangle(610, y, 78, RowHeight),
                New Rectangle(688, y, 62, RowHeight),
                New Rectangle(750, y, 78, RowHeight),
                New Rectangle(828, y, 86, RowHeight),
                New Rectangle(914, y, 52, RowHeight),
                New Rectangle(966, y, 78, RowHeight),
                New Rectangle(1044, y, 114, RowHeight)
            }
        End Function

        ''' <summary>
        ''' Draws a two-row box with a shaded label band over a value band. A blank value prints as
        ''' an empty string.
        ''' </summary>
        Private Sub DrawInfoBox(graphics As Graphics, labelFont As Font, valueFont As Font, x As Integer, y As Integer, label As String, value As String, Optional width As Integer = 180)
            graphics.FillRectangle(Brushes.Gainsboro, x, y, width, RowHeight)
            graphics.DrawRectangle(Pens.Black, x, y, width, RowHeight * 2)
            graphics.DrawLine(Pens.Black, x, y + RowHeight, x + width, y + RowHeight)
            graphics.DrawString(label, labelFont, Brushes.Black, New Rectangle(x + 4, y, width - 8, RowHeight), AlignLeft)
            graphics.DrawString(FirstText(value), valueFont, Brushes.Black, New Rectangle(x + 4, y + RowHeight, width - 8, RowHeight), AlignLeft)
        End Sub

        ''' <summary>
        ''' Draws a titled panel and lists label/value pairs under its header band. Labels are
        ''' left-aligned in the left half, and values are right-aligned in the right half.
        ''' </summary>
        Private Sub DrawGroupBox(graphics As Graphics, labelFont As Font, valueFont As Font, x As Integer, y As Integer, width As Integer, height As Integer, title As String, rows As List(Of KeyValuePair(Of String, String)))
            Using headerBrush As New SolidBrush(Color.FromArgb(225, 225, 225)), borderPen As New Pen(Color.FromArgb(80, 80, 80), 0.8F), linePen As New Pen(Color.FromArgb(210, 210, 210), 0.5F)
                graphics.FillRectangle(Brushes.White, x, y, width, height)
                ' The header band height comes from RowsPerPage, 22 units. The title rectangle and
                ' the divider line use the same height.
                graphics.FillRectangle(headerBrush, x, y, width, RowsPerPage)
                graphics.DrawRectangle(borderPen, x, y, width, height)
                graphics.DrawLine(borderPen, x, y + RowsPerPage, x + width, y + RowsPerPage)
                graphics.DrawString(title, labelFont, Brushes.Black, New Rectangle(x + 7, y, width - 14, RowsPerPage), AlignLeft)
                ' Rows close up when more are given than fit at full height, e.g. six rows in the
                ' 132-high box.
                Dim lineHeight As Integer = Math.Min(RowsPerPage, (height - 32) \ Math.Max(1, rows.Count))
                ' Labels get half the box width, so values start at the midpoint. In a 250-wide
                ' box they start 125 in.
                Dim labelWidth As Integer = CInt(width * 0.5)
                ' Rows start 28 below the top, below the 22-high header. The Exit For guard stops
                ' any row whose bottom would pass 4 above the box bottom. With six rows in a
                ' 132-high box, lineHeight is (132 - 32) \ 6 = 16, and the last row ends at y +
                ' 124, so all six rows draw.
                Dim startY As Integer = y + 28
                For index As Integer = 0 To rows.Count - 1
                    Dim rowY As Integer = startY + index * lineHeight
                    If rowY + lineHeight > y + height - 4 Then Exit For
                    If index > 0 Then
                        graphics.DrawLine(linePen, x + 7, rowY - 3, x + width - 7, rowY - 3)
                    End If
                    graphics.DrawString(rows(index).Key, labelFont, Brushes.DimGray, New Rectangle(x + 7, rowY, labelWidth - 12, lineHeight), AlignLeft)
                    graphics.DrawString(FirstText(rows(index).Value), valueFont, Brushes.Black, New Rectangle(x + labelWidth, rowY, width - labelWidth - 8, lineHeight), AlignRight)
                Next
            End Using
        End Sub

        Private Shared Function Pair(label As String, value As String) As KeyValuePair(Of String, String)
            Return New KeyValuePair(Of String, String)(label, value)
        End Function

        ''' <summary>
        ''' Inset by 2 on each side, so centred header text does not touch the column lines.
        ''' </summary>
        Private Sub DrawHeaderCell(graphics As Graphics, font As Font, rect As Rectangle, text As String)
            graphics.DrawString(text, font, Brushes.Black, New Rectangle(rect.X + 2, rect.Y, rect.Width - 4, rect.Height), AlignCenter)
        End Sub

        Private Sub DrawCell(graphics As Graphics, font As Font, rect As Rectangle, text As String, format As StringFormat)
            ' Passing text through FirstText turns Nothing into an empty string before drawing.
            graphics.DrawString(FirstText(text), font, Brushes.Black, New Rectangle(rect.X + 2, rect.Y, rect.Width - 4, rect.Height), format)
        End Sub

        ''' <summary>
        ''' Finds the first "expenses_before_customs" entry whose Name contains the hint, ignoring
        ''' case, and returns its amount. Missing data or no match returns 0, which FormatAmount
        ''' shows as blank.
        ''' </summary>
        Private Function ExpenseByHint(hint As String) As Decimal
            Dim expensesBeforeCustoms As Newtonsoft.Json.Linq.JArray = TryCast(ForexData?("expenses_before_customs"), Newtonsoft.Json.Linq.JArray)
            If expensesBeforeCustoms Is Nothing Then Return 0D
            For Each row As Newtonsoft.Json.Linq.JObject In expensesBeforeCustoms.OfType(Of Newtonsoft.Json.Linq.JObject)()
                If StringValue(row, "Name").ToLowerInvariant().Contains(hint.ToLowerInvariant()) Then
                    ' Field names are tried in order and the first non-zero one wins. A row whose
                    ' total field is 0 therefore falls back to the per-unit or plain amount
                    ' fields.
                    Return FirstDecimal(row, "Price_In_Home_Currency_Total", "Price_In_Home_Currency", "Amount_Home", "Amount", "Price")
                End If
            Next
            Return 0D
        End Function

        Private Sub PrintButton_Click(sender As Object, e As RoutedEventArgs)
            ' With no printers installed the dropdown has no selection, so the user gets a message
            ' instead of a print attempt.
            If PrinterDropdown.ComboBox.SelectedItem Is Nothing Then
                MessageBox.Show(U(""), U(""), MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If
            PrintDoc.PrinterSettings.PrinterName = PrinterDropdown.ComboBox.SelectedItem.ToString()
            ' ReadCopies clamps the value to 1 to 6, so the CShort conversion cannot overflow.
            PrintDoc.PrinterSettings.Copies = CShort(ReadCopies())
            PrintAllPages = ShouldPrintAllPages()
            ' A whole-document job must start at page 1, whatever page the preview is showing.
            If PrintAllPages Then CurrentPage = 1
            Try
                PrintDoc.Print()
            Finally
                PrintAllPages = False
                CurrentPage = PageDropdown.ComboBox.SelectedIndex + 1
            End Try
        End Sub

        Private Sub PdfButton_Click(sender As Object, e As RoutedEventArgs)
            ' Sends the job to the Windows PDF printer by name, ignoring the printer dropdown.
            ' Copies and page scope work as in PrintButton_Click.
            PrintDoc.PrinterSettings.PrinterName = "Microsoft Print to PDF"
            PrintDoc.PrinterSettings.Copies = CShort(ReadCopies())
            PrintAllPages = ShouldPrintAllPages()
            If PrintAllPages Then CurrentPage = 1
            Try
                PrintDoc.Print()
            Finally
                PrintAllPages = False
                CurrentPage = PageDropdown.ComboBox.SelectedIndex + 1
            End Try
        End Sub

        Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
            Close()
        End Sub

        Private Sub MinimizeButton_Click(sender As Object, e As RoutedEventArgs)
            WindowState = WindowState.Minimized
        End Sub

        Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            If e.ButtonState = MouseButtonState.Pressed Then DragMove()
        End Sub

        ''' <summary>
        ''' Sizes the window to the screen's work area rather than maximising it, then fits the
        ''' preview surface and redraws.
        ''' </summary>
        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            Dim workArea = SystemParameters.WorkArea
            WindowState = WindowState.Normal
            Left = workArea.Left
            Top = workArea.Top
            Width = workArea.Width
            Height = workArea.Height
            UpdatePreviewSurfaceSize()
            RenderPreviewPage()
        End Sub

        Private Sub PreviewScrollViewer_SizeChanged(sender As Object, e As SizeChangedEventArgs)
            UpdatePreviewSurfaceSize()
        End Sub

        ''' <summary>
        ''' Keeps the preview surface at least one page plus a margin in size, growing it to fill
        ''' the scroll viewer when the viewer is larger. Before the named elements exist this does
        ''' nothing.
        ''' </summary>
        Private Sub UpdatePreviewSurfaceSize()
            If PreviewSurface Is Nothing OrElse PreviewScrollViewer Is Nothing Then Return
            PreviewSurface.MinWidth = Math.Max(PageWidth + 32, PreviewScrollViewer.ActualWidth - 20)
            PreviewSurface.MinHeight = Math.Max(PageHeight + 48, PreviewScrollViewer.ActualHeight)
        End Sub

        ''' <summary>
        ''' Draws the current page into a 96-dpi bitmap through the real PrintPage handler, then
        ''' shows it as a frozen WPF image. Both state fields are saved and restored, so the
        ''' handler's page advance does not leak out.
        ''' </summary>
        Private Sub RenderPreviewPage()
            If PreviewPageImage Is Nothing Then Return
            Dim previousCurrentPage As Integer = CurrentPage
            Dim previousPrintAllPages As Boolean = PrintAllPages
            Try
                ' Clamps the page into range, so a stale CurrentPage cannot select rows past the
                ' end. Page 0 becomes 1, and page 5 of 3 becomes 3.
                CurrentPage = Math.Max(1, Math.Min(PageCount, CurrentPage))
                ' Forcing single-page mode stops the handler from advancing CurrentPage or
                ' resetting it to 1 while it draws the preview.
                PrintAllPages = False
                Using previewBitmap As New Bitmap(PageWidth, PageHeight)
                    previewBitmap.SetResolution(96, 96)
                    Using previewGraphics As Graphics = Graphics.FromImage(previewBitmap)
                        previewGraphics.Clear(Color.White)
                        Dim eventArgs As New PrintPageEventArgs(previewGraphics, New Rectangle(0, 0, PageWidth, PageHeight), New Rectangle(0, 0, PageWidth, PageHeight), PrintDoc.DefaultPageSettings)
                        PrintDocument_PrintPage(PrintDoc, eventArgs)
                    End Using
                    Using stream As New MemoryStream()
                        previewBitmap.Save(stream, ImageFormat.Png)
                        stream.Position = 0
                        Dim bitmapImage As New BitmapImage()
                        bitmapImage.BeginInit()
                        ' OnLoad decodes the PNG during EndInit, so the MemoryStream can be
                        ' disposed when the Using block ends. Freeze then makes the image
                        ' read-only.
                        bitmapImage.CacheOption = BitmapCacheOption.OnLoad
                        bitmapImage.StreamSource = stream
                        bitmapImage.EndInit()
                        bitmapImage.Freeze()
                        PreviewPageImage.Source = bitmapImage
                    End Using
                End Using
            Finally
                CurrentPage = previousCurrentPage
                PrintAllPages = previousPrintAllPages
            End Try
        End Sub

        ''' <summary>
        ''' Clamps the copies control to 1 to 6 and writes the clamped value back, so the box shows
        ''' what will actually be printed. For example, 0 becomes 1 and 9 becomes 6.
        ''' </summary>
        Private Function ReadCopies() As Integer
            Dim value As Integer = CopiesInteger.Value
            If value < 1 Then value = 1
            If value > 6 Then value = 6
            CopiesInteger.Value = value
            Return value
        End Function

        Private Function ShouldPrintAllPages() As Boolean
            ' Index 0, or no selection at all (-1), means print all pages.
            Return PrintScopeDropdown.ComboBox.SelectedIndex <= 0
        End Function

        Private Sub PrinterDropdown_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            If LoadingControls OrElse PrinterDropdown.ComboBox.SelectedIndex < 0 Then Return
            ' Stores the printer's list index, not its name, under the same key that
            ' LoadPrintControls reads back.
            SaveSetting("Magmat", "Print settings", "ForexCalculation", PrinterDropdown.ComboBox.SelectedIndex.ToString())
        End Sub

        Private Sub PageDropdown_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            If LoadingControls OrElse PageDropdown.ComboBox.SelectedIndex < 0 Then Return
            ' The dropdown's zero-based index becomes the one-based page, and the preview is
            ' redrawn to match.
            CurrentPage = PageDropdown.ComboBox.SelectedIndex + 1
            RenderPreviewPage()
        End Sub

        Private Sub CopiesInteger_PreviewKeyDown(sender As Object, e As KeyEventArgs)
            Select Case e.Key
                Case Key.Enter
                    ReadCopies()
                    ' Enter in the copies box prints directly, through the same path as the Print
                    ' button.
                    PrintButton_Click(sender, New RoutedEventArgs())
                    e.Handled = True
                Case Key.Escape
                    Close()
                    e.Handled = True
            End Select
        End Sub

        ''' <summary>
        ''' Pairs document items with calculation entries by position. Extra document items, or
        ''' entries that are not JSON objects, get all-zero amounts. Calculation entries beyond the
        ''' document's item count are ignored.
        ''' </summary>
        Private Shared Function BuildPrintItems(document As DocumentX, forex As Newtonsoft.Json.Linq.JObject) As List(Of ForexCalculationPrintItem)
            Dim result As New List(Of ForexCalculationPrintItem)()
            Dim forexItems As Newtonsoft.Json.Linq.JArray = TryCast(forex?("items"), Newtonsoft.Json.Linq.JArray)
            If forexItems Is Nothing Then forexItems = New Newtonsoft.Json.Linq.JArray()
            For index As Integer = 0 To document.Items.Count - 1
                Dim documentItem As DocumentXItem = document.Items(index)
                ' The bounds check prevents an index error when the JSON lists fewer items than
                ' the document.
                Dim forexItem As Newtonsoft.Json.Linq.JObject = If(index < forexItems.Count, TryCast(forexItems(index), Newtonsoft.Json.Linq.JObject), Nothing)
                result.Add(New ForexCalculationPrintItem With {
                    .Code = documentItem.Code,
                    .Name = documentItem.Name,
                    .Unit = documentItem.Unit,
                    .Quantity = documentItem.Quantity,
                    .PriceInForeign = DecimalValue(forexItem, "Price_In_Foreign"),
                    .ForeignTotal = DecimalValue(forexItem, "Price_In_Foreign_Total"),
                    .AdditionalTotal = DecimalValue(forexItem, "Additionally_Total"),
                    .HomeTotal = DecimalValue(forexItem, "Price_In_Home_Currency_Total"),
                    .Expenses = DecimalValue(forexItem, "Expenses"),
                    .CustomsRate = DecimalValue(forexItem, "Customs_Rate"),
                    .Customs = DecimalValue(forexItem, "Customs_Total"),
                    .PriceInBaseTotal = DecimalValue(forexItem, "Price_In_Base_Total"),
                    .TaxRate = DecimalValue(forexItem, "Tax_In"),
                    .Tax = DecimalValue(forexItem, "Tax_In_Amount_Total"),
                    .PriceInTotal = DecimalValue(forexItem, "Price_In_Total")
                    })
            Next
            Return result
        End Function

        ''' <summary>
        ''' Uses Forex_Note when it has text. Otherwise it takes everything after the first
        ''' "FOREX_CALCULATION=" marker in Note, matched case-insensitively, to the end of the note.
        ''' Blank text or invalid JSON returns Nothing rather than throwing.
        ''' </summary>
        Private Shared Function ParseForex(document As DocumentX) As Newtonsoft.Json.Linq.JObject
            Dim noteText As String = If(document.Forex_Note, "")
            If String.IsNullOrWhiteSpace(noteText) AndAlso Not String.IsNullOrWhiteSpace(document.Note) Then
                Dim markerIndex As Integer = document.Note.IndexOf("FOREX_CALCULATION=", StringComparison.OrdinalIgnoreCase)
                ' For a note such as "text FOREX_CALCULATION={...}", only "{...}" is parsed. Any
                ' trailing text after the JSON makes the parse fail, and the result is Nothing.
                If markerIndex >= 0 Then noteText = document.Note.Substring(markerIndex + "FOREX_CALCULATION=".Length)
            End If
            If String.IsNullOrWhiteSpace(noteText) Then Return Nothing
            Try
                Return Newtonsoft.Json.Linq.JObject.Parse(noteText)
            Catch
                Return Nothing
            End Try
        End Function

        Private Shared Function StringValue(token As Newtonsoft.Json.Linq.JToken, propertyName As String) As String
            ' A missing property or a Nothing token gives an empty string, so callers can call
            ' string methods on the result without null checks.
            Return If(token?(propertyName)?.ToString(), "")
        End Function

        Private Shared Function DecimalValue(token As Newtonsoft.Json.Linq.JToken, propertyName As String) As Decimal
            If token Is Nothing Then Return 0D
            ' A missing property indexes to Nothing, which the overload below turns into 0.
            Return DecimalValue(token(propertyName))
        End Function

        Private Shared Function DecimalValue(value As Object) As Decimal
            If value Is Nothing Then Return 0D
            Dim number As Decimal
            ' A JSON number is written out invariantly; its plain ToString follows the current
            ' culture, and "1,5" would read back below as 15.
            Dim text As String = If(TypeOf value Is IFormattable, DirectCast(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture), value.ToString())
            If Decimal.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, number) Then Return number
            ' The current-culture attempt is a fallback for text that only parses that way.
            ' Anything unparseable becomes 0.
            If Decimal.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, number) Then Return number
            Return 0D
        End Function

        ''' <summary>
        ''' Returns the first non-zero value among the named properties. A property that is
        ''' genuinely 0 is skipped in favour of the next name.
        ''' </summary>
        Private Shared Function FirstDecimal(token As Newtonsoft.Json.Linq.JToken, ParamArray propertyNames As String()) As Decimal
            If token Is Nothing Then Return 0D
            For Each propertyName In propertyNames
                Dim value As Decimal = DecimalValue(token(propertyName))
                If value <> 0D Then Return value
            Next
            Return 0D
        End Function

        Private Shared Function FormatAmount(value As Decimal, Optional decimals As Integer = 2) As String
            ' Zero prints as an empty cell, so zero amounts and missing data look the same on the
            ' page.
            If value = 0D Then Return ""
            ' "N" formatting uses the current culture's separators. For example, 1234.5 with 2
            ' decimals prints as "1,234.50" under en-US.
            Return value.ToString("N" & decimals.ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture)
        End Function

        Private Shared Function FormatDate(value As Date?) As String
            ' Years before 1900 are treated as no date, which also blanks default or uninitialised
            ' values. The output pattern is fixed at day.month.year.
            If Not value.HasValue OrElse value.Value.Year < 1900 Then Return ""
            Return value.Value.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Returns the first argument that is not Nothing, empty or whitespace, and an empty string
        ''' when none qualifies.
        ''' </summary>
        Private Shared Function FirstText(ParamArray values As String()) As String
            For Each value In values
                If Not String.IsNullOrWhiteSpace(value) Then Return value
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Builds a string from space-separated hexadecimal code points, one character each. For
        ''' example, "41 42" gives "AB". Repeated spaces are skipped, and a token that is not valid
        ''' hex makes Convert throw.
        ''' </summary>
        Private Shared Function U(hexValues As String) As String
            Dim result As New List(Of Char)()
            For Each hex As String In hexValues.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                result.Add(ChrW(Convert.ToInt32(hex, 16)))
            Next
            Return New String(result.ToArray())
        End Function

    End Class

End Namespace
