/*
 * Posts a payment against the selected invoice and prints a certificate of a resident's unpaid
 * invoices in the building. Both work from TotalAndPaidAsync, which totals an invoice from the
 * cached building invoice items and sums its payments that are not archived. Posting reloads the
 * invoice before the dialog opens and again after it closes. It then writes the payment through
 * the gateway, re-reads the building fund and reloads the invoice list. The certificate keeps only
 * invoices with a positive remaining amount and hands the text lines to the print service.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Input;
using Microsoft.UI.Text;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
using Windows.ApplicationModel.DataTransfer;
using Windows.Foundation;
using Windows.Graphics.Printing;
using Windows.System;
using Windows.UI;
using BrileTra.Infrastructure;

namespace BrileTra.Views
{
	public sealed partial class BuildingWindow
	{
		private async Task PostSelectedInvoiceAsync()
		{
			// A null reload ends posting here with no dialog shown.
			JObject? invoice = await ReloadInvoiceForPostingAsync(_selectedInvoice);
			if (invoice == null)
			{
				return;
			}

			// Overpayment is clamped to zero, so a fully paid invoice stops at the check below.
			(decimal invoiceAmount, decimal paid) = await TotalAndPaidAsync(invoice);
			decimal remainingAmount = Math.Max(0, invoiceAmount - paid);
			if (remainingAmount <= 0)
			{
				await ShowMessageAsync(T("Износот на фактурата не е валиден.", "The invoice amount is not valid."));
				return;
			}

			NumberBox statementNumber = new()
			{
				Header = T("Број на извод", "Statement number"),
				Value = 0,
				Minimum = 0,
				Maximum = int.MaxValue,
				SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Hidden,
				HorizontalAlignment = HorizontalAlignment.Stretch
			};
			CalendarDatePicker statementDate = new()
			{
				Header = T("Датум на извод", "Statement date"),
				Date = DateTimeOffset.Now,
				HorizontalAlignment = HorizontalAlignment.Stretch
			};
			// The amount is bounded by what is left, so the default pays the invoice in full:
			// total 375.50 with 100.00 paid gives a default and maximum of 275.50.
			NumberBox paymentAmount = new()
			{
				Header = T("Износ на уплата", "Payment amount"),
				Value = (double)remainingAmount,
				Minimum = 0.01,
				Maximum = (double)remainingAmount,
				SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Hidden
			};
			TextBox paymentReferences = new()
			{
				Header = T("Референца на уплата", "Payment reference"),
				MaxLength = 120
			};
			TextBox notes = new()
			{
				Header = T("Забелешка", "Note"),
				MaxLength = 500
			};
			Resident? resident = _residents.FirstOrDefault(item => item.ID == Integer(invoice, "client_id"));
			TextBlock summaryText = new()
			{
				Text =
					$"{T("Фактура", "Invoice")}: {Integer(invoice, "number")}\n" +
					$"{T("Станар", "Resident")}: {resident?.Display_Name ?? string.Empty}\n" +
					$"{T("Вкупно", "Total")}: {invoiceAmount:N2}\n" +
					$"{T("Платено", "Paid")}: {paid:N2}\n" +
					$"{T("Преостанува", "Remaining")}: {remainingAmount:N2}",
				TextWrapping = TextWrapping.Wrap
			};
			Border postingSummary = new()
			{
				Padding = new Thickness(12, 10, 12, 10),
				CornerRadius = new CornerRadius(8),
				Background = Services.ThemePalette.Brush(WindowRoot, "VelriMexSurfaceRaisedBrush"),
				Child = summaryText
			};
			StackPanel dialogPanel = new()
			{
				Spacing = 12,
				MinWidth = 360,
				Children =
				{
					postingSummary,
					statementNumber,
					statementDate,
					paymentAmount,
					paymentReferences,
					notes
				}
			};
			ContentDialog dialog = new()
			{
				XamlRoot = WindowRoot.XamlRoot,
				Title = T("Прокнижи фактура", "Post selected invoice"),
				Content = dialogPanel,
				PrimaryButtonText = T("Зачувај", "Save"),
				CloseButtonText = T("Откажи", "Cancel"),
				DefaultButton = ContentDialogButton.Primary
			};
			// The summary shows the already paid sum plus the entered amount rounded to two
			// places, and counts a non-positive or NaN entry as zero. With 100.00 paid and 50.004
			// entered, it shows Paid 150.00 and Remaining 225.50 on a 375.50 total.
			void RecalculatePostingSummary()
			{
				decimal plannedAmount = paymentAmount.Value > 0
					? Math.Round((decimal)paymentAmount.Value, 2)
					: 0;
				decimal paidAmount = paid + plannedAmount;
				decimal remaining = Math.Max(0, invoiceAmount - paidAmount);
				summaryText.Text =
					$"{T("Фактура", "Invoice")}: {Integer(invoice, "number")}\n" +
					$"{T("Станар", "Resident")}: {resident?.Display_Name ?? string.Empty}\n" +
					$"{T("Вкупно", "Total")}: {invoiceAmount:N2}\n" +
					$"{T("Платено", "Paid")}: {paidAmount:N2}\n" +
					$"{T("Преостанува", "Remaining")}: {remaining:N2}";
			}
			statementNumber.ValueChanged += (_, _) => RecalculatePostingSummary();
			statementDate.DateChanged += (_, _) => RecalculatePostingSummary();
			paymentAmount.ValueChanged += (_, _) => RecalculatePostingSummary();
			dialog.Opened += (_, _) => RecalculatePostingSummary();
			// Fills the summary once before the dialog is shown, so it never shows the unrounded
			// starting text.
			RecalculatePostingSummary();
			ContentDialogResult dialogResult = await dialog.ShowAsync();
			// Comparisons with NaN are always false, so NaN needs its own check. The whole-number
			// and range checks keep the checked cast below from throwing. Cancelling or any failed
			// check discards the input without a message.
			if (dialogResult != ContentDialogResult.Primary ||
				statementNumber.Value < 0 ||
				double.IsNaN(statementNumber.Value) ||
				statementNumber.Value > int.MaxValue ||
				statementNumber.Value != Math.Truncate(statementNumber.Value) ||
				double.IsNaN(paymentAmount.Value) ||
				statementDate.Date == null)
			{
				return;
			}

			// Reloads after the dialog so the payment is written against the current invoice row
			// rather than the one read before the user edited the fields.
			invoice = await ReloadInvoiceForPostingAsync(invoice);
			if (invoice == null)
			{
				return;
			}

			// The picked date is passed as a DateTime, so its offset is dropped.
			await _gateway.PostPaymentAsync(_connection, invoice, checked((int)statementNumber.Value), ((DateTimeOffset)statementDate.Date).DateTime, (decimal)paymentAmount.Value, paymentReferences.Text, notes.Text);
			// The fund is re-read after the payment is written, and the invoice list is reloaded
			// after that.
			_building.Fund = await ReadCurrentFundBalanceAsync();
			await LoadInvoicesAsync();
		}

		/// <summary>
		/// The invoice total, the sum of quantity × price_out over the cached building invoice items
		/// with its uid (2 × 150.00 + 1 × 75.50 gives 375.50), and the sum of its payments that are
		/// not archived.
		/// </summary>
		private async Task<(decimal Total, decimal Paid)> TotalAndPaidAsync(JObject invoice)
		{
			int uid = Integer(invoice, "uid");
			decimal total = _buildingInvoiceItems.Where(item => Integer(item, "uid") == uid).Sum(item => Decimal(item, "quantity") * Decimal(item, "price_out"));
			// Runs one gateway query for each call. Payments whose archived value is null or 0
			// count as paid.
			IReadOnlyList<JObject> payments = await _gateway.ReadRowsAsync(_connection, "managed_object_payments", $"uid={uid} and (archived is null or archived = 0)");
			return (total, payments.Sum(payment => Decimal(payment, "amount")));
		}

		/// <summary>
		/// Builds and prints a list of the chosen resident's invoices that still have an amount to
		/// pay, with their total.
		/// </summary>
		private async Task PrintCertificateAsync()
		{
			// A selected invoice's client_id takes precedence over the selected resident. Zero
			// means neither is available.
			int residentId = _selectedInvoice != null
				? Integer(_selectedInvoice, "client_id")
				: SelectedResident()?.ID ?? 0;
			if (residentId <= 0)
			{
				await ShowMessageAsync(T("Изберете станар или фактура.", "Select a resident or invoice."));
				return;
			}

			Resident? resident = _residents.FirstOrDefault(item => item.ID == residentId);
			// coalesce keeps invoices with a null status. Rows come back ordered by date and then
			// number, and the certificate lines keep that order.
			IReadOnlyList<JObject> invoices = await _gateway.ReadRowsAsync(
				_connection,
				"outgoing_invoices",
				$"subject_id={_building.ID} and client_id={residentId} and coalesce(status,'') not in ('archived','cancelled')",
				"date,number",
				"");

			// Invoices with nothing left to pay are left out of the certificate and out of its total.
			List<(JObject Invoice, decimal Remaining)> unpaid = new();
			// Each invoice costs one payments query through TotalAndPaidAsync.
			foreach (JObject invoice in invoices)
			{
				(decimal total, decimal paid) = await TotalAndPaidAsync(invoice);
				decimal remaining = Math.Max(0, total - paid);
				if (remaining > 0)
				{
					unpaid.Add((invoice, remaining));
				}
			}

			// If the resident is not in the cached list, the party line falls back to the numeric
			// id.
			List<string> lines = new()
			{
				$"{T("Зграда", "Building")}: {_building.Name}",
				$"{T("Лице", "Party")}: {resident?.Display_Name ?? residentId.ToString(CultureInfo.InvariantCulture)}",
				$"{T("Датум", "Date")}: {DateTime.Today:d}",
				T("Правен основ: Закон за домување, член 34.", "Legal basis: Housing Law, Article 34."),
				string.Empty
			};
			lines.AddRange(unpaid.Select(item =>
				$"{T("Фактура", "Invoice")} {Integer(item.Invoice, "number")} {Text(item.Invoice, "date", "start_date")}  {item.Remaining:N2}"));
			lines.Add(string.Empty);
			// The total adds only the clamped remaining amounts, so an overpaid invoice cannot
			// lower it.
			lines.Add($"{T("Вкупен неплатен износ", "Total unpaid amount")}: {unpaid.Sum(item => item.Remaining):N2}");
			// The connection's short name is passed along with the title and the lines.
			Services.VelriMexPrintService.PrintList(
				T("Потврда за неплатени обврски", "Certificate of unpaid obligations"),
				lines,
				_connection.Short_Name);
		}
	}
}
