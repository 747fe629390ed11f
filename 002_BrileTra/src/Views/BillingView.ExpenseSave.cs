/*
 * Validates an expense dialog and saves it through the gateway's "save_document" call. It either
 * builds a new one-item, one-allocation document or patches a deep clone of an existing one.
 * ExpenseSave carries the document being saved and the building's recurring item ids. It also
 * holds the cached filter that picks which allocation lines of a detailed existing document
 * receive the chosen item id. EntrancePersonalItems keeps one entrance's personal-item state: add
 * and delete are allowed only while its invoice list is empty, and its filters test membership in
 * unitIds.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using BrileTra.Services;

namespace BrileTra.Views
{
	public sealed partial class BillingView : UserControl
	{
		private sealed partial class ExpenseEditor
		{
			/// <summary>
			/// Setting Cancel and taking a deferral keeps the dialog open while the awaits run.
			/// Only a completed save sets Cancel back to false, so every validation return or
			/// exception leaves the dialog open with error text.
			/// </summary>
			internal async void OnSaveClick(ContentDialog sender, ContentDialogButtonClickEventArgs args)
			{
				args.Cancel = true;
				var deferral = args.GetDeferral();
				try
				{
					try
					{
						var save = new ExpenseSave { expenseEditor = this };
						// The supplier must be an int, the due date may not precede the document
						// date, and the document date may not be after today. Amount and tax (0 to
						// 100) are checked only when detailedSource is false.
						if (!(supplier.SelectedValue is int supplierId)
							|| string.IsNullOrWhiteSpace(description.Text)
							|| string.IsNullOrWhiteSpace(number.Text)
							|| !date.Date.HasValue
							|| !due.Date.HasValue
							|| due.Date.Value.Date < date.Date.Value.Date
							|| date.Date.Value.Date > DateTime.Today
							|| !(detailedSource || double.IsFinite(amount.Value) && amount.Value > 0d && double.IsFinite(tax.Value) && tax.Value >= 0d && tax.Value <= 100d))
						{
							error.Text = view.T("Изберете добавувач. Внесете опис, број, валидни датуми, позитивен износ и ДДВ.", "Select a supplier. Enter a description, number, valid dates, positive amount and VAT.");
							return;
						}
						// The controls are disabled before the early return below, which relies on
						// the finally block to enable them again.
						dialog.IsPrimaryButtonEnabled = false;
						dialog.IsSecondaryButtonEnabled = false;
						dialog.IsEnabled = false;
						// An amount is rounded to cents away from zero, so 0.004 passes the
						// positive check above but becomes 0.00 and is rejected here, while 0.005
						// becomes 0.01.
						var roundedAmount = Math.Round((decimal)amount.Value, 2, MidpointRounding.AwayFromZero);
						if (!detailedSource && roundedAmount <= 0m)
						{
							error.Text = view.T("Внесете износ од најмалку 0,01 MKD.", "Enter an amount of at least MKD 0.01.");
							return;
						}
						if (detailedSource)
						{
							foreach (var readItem in itemReaders) readItem();
						}
						// Without a standard item, a one-off item id is fetched; the same null
						// test marks the new document billing_one_off.
						var itemId = standardItemId ?? await view.EnsureOneOffItemAsync();
						// The allocation spans the whole month starting at period, e.g. 1 March
						// gives 1 April minus one day, 31 March. A missing personalUnitId becomes
						// unit_id 0.
						var allocation = new JObject
						{
							["period_from"] = period,
							["period_to"] = period.AddMonths(1).AddDays(-1d),
							["amount"] = roundedAmount,
							["entrance_id"] = entranceId,
							["standard_item_id"] = itemId,
							["unit_id"] = personalUnitId.GetValueOrDefault(),
							["allocation_method"] = EntranceAllocationDefaults.Method(view._allocationDefaults, buildingId, entranceId),
							["fund_kind"] = "regular"
						};
						save.document = new JObject
						{
							["document_kind"] = "expense",
							["status"] = "active",
							["billing_one_off"] = !standardItemId.HasValue,
							["supplier_id"] = supplierId,
							["document_number"] = number.Text.Trim(),
							["document_date"] = date.Date.Value.Date,
							["due_date"] = due.Date.Value.Date,
							["currency"] = "MKD",
							["description"] = description.Text.Trim(),
							["attachment_reference"] = reference.Text.Trim(),
							["attachments"] = new JArray(),
							["items"] = new JArray(new JObject
							{
								["name"] = description.Text.Trim(),
								["quantity"] = 1,
								["unit"] = view.T("усл.", "service"),
								["unit_price"] = roundedAmount,
								["price_basis"] = "gross",
								["tax_percent"] = (decimal)tax.Value,
								["allocations"] = new JArray(allocation)
							})
						};
						// When editing, the fresh document is discarded. The original is
						// deep-cloned so a failed save leaves it unchanged, and only the header
						// fields are overwritten, keeping status and billing_one_off from the
						// original.
						if (original != null)
						{
							save.document = (JObject)original.DeepClone();
							save.document["supplier_id"] = supplierId;
							save.document["document_number"] = number.Text.Trim();
							save.document["document_date"] = date.Date.Value.Date;
							save.document["due_date"] = due.Date.Value.Date;
							save.document["description"] = description.Text.Trim();
							save.document["attachment_reference"] = reference.Text.Trim();
							if (detailedSource)
							{
								// Items come from a deep clone of originalItems, so edits to the
								// clone never reach the stored list.
								save.document["items"] = originalItems.DeepClone();
								// recurringIds must be filled before the allocation filter below
								// runs, because IsReplaceableAllocation reads it.
								save.recurringIds = view._standardItemMaps
									.Where(buildingMapFilter ??= map => BillingView.I(map, "object_id") == buildingId)
									.Select(map => BillingView.I(map, "item_id"))
									.ToHashSet();
								// Allocations of every item are flattened; an item without an
								// allocations array contributes none.
								var allocations = ((JArray)save.document["items"]).OfType<JObject>()
									.SelectMany(item => (item["allocations"] as JArray ?? new JArray()).OfType<JObject>());
								foreach (var line in allocations.Where(save.allocationFilter ??= save.IsReplaceableAllocation))
									line["standard_item_id"] = itemId;
								// Documents flagged billing_legacy_expense also carry the item id
								// at document level.
								if (save.document.Value<bool?>("billing_legacy_expense").GetValueOrDefault())
									save.document["standard_item_id"] = itemId;
							}
							else
							{
								// The non-detailed path edits only the first item and its first
								// allocation. If either is missing, the cast or index throws and
								// the message appears in the error text.
								var item = (JObject)((JArray)save.document["items"])[0];
								var firstAllocation = (JObject)((JArray)item["allocations"])[0];
								item["name"] = description.Text.Trim();
								item["unit_price"] = roundedAmount;
								item["tax_percent"] = (decimal)tax.Value;
								firstAllocation["amount"] = roundedAmount;
								firstAllocation["standard_item_id"] = itemId;
							}
						}
						var response = await view._gateway.HousingAsync(view._connection, "save_document", buildingId, new JObject { ["document"] = save.document });
						// The returned id and the saved flag are set only after the gateway call
						// succeeds.
						savedDocumentId = BillingView.I(response, "id");
						saved = true;
						args.Cancel = false;
					}
					catch (Exception exception)
					{
						error.Text = exception.Message;
					}
				}
				finally
				{
					// Runs on every path, including the validation returns, so the dialog is
					// always re-enabled and the deferral released.
					dialog.IsEnabled = true;
					dialog.IsPrimaryButtonEnabled = true;
					dialog.IsSecondaryButtonEnabled = true;
					deferral.Complete();
				}
			}
		}

		private sealed class ExpenseSave
		{
			public JObject document;
			public HashSet<int> recurringIds;
			public ExpenseEditor expenseEditor;
			public Func<JObject, bool> allocationFilter;

			/// <summary>
			/// A line qualifies when its entrance is 0 or the editor's entrance and its period is
			/// exactly the editor's month. For period 1 March that means from 1 March to 31 March.
			/// Its item must also not be a recurring building item, unless the document is one-off,
			/// in which case any item id is replaced.
			/// </summary>
			internal bool IsReplaceableAllocation(JObject line)
			{
				if (BillingView.I(line, "entrance_id") != 0 && BillingView.I(line, "entrance_id") != expenseEditor.entranceId) return false;
				var from = line.Value<DateTime?>("period_from")?.Date;
				if (!(from.HasValue && from.Value == expenseEditor.period.Date)) return false;
				var to = line.Value<DateTime?>("period_to")?.Date;
				if (!(to.HasValue && to.Value == expenseEditor.period.AddMonths(1).AddDays(-1d).Date)) return false;
				return document.Value<bool?>("billing_one_off").GetValueOrDefault() || !recurringIds.Contains(BillingView.I(line, "standard_item_id"));
			}
		}

		private sealed partial class EntrancePersonalItems
		{
			public JObject entrance;
			public string personKey;
			public HashSet<int> entranceUnitIds;
			public Microsoft.UI.Xaml.Controls.Button add;
			public BillingView view;
			public System.Collections.Generic.HashSet<int> unitIds;
			public System.Collections.Generic.IReadOnlyList<Newtonsoft.Json.Linq.JObject> invoices;
			public bool personalActionRunning;
			public Microsoft.UI.Xaml.Controls.ListView personalList;
			public Microsoft.UI.Xaml.Controls.Button delete;
			public System.Func<KeyValuePair<int, decimal>, bool> personalAmountFilter;
			public System.Func<BillingView.PersonalExpense, bool> unitExpenseFilter;
			public System.Func<KeyValuePair<int, decimal>, bool> unitTotalFilter;
			public System.Func<KeyValuePair<int, decimal>, bool> secondUnitTotalFilter;
			public System.Func<KeyValuePair<int, decimal>, bool> thirdUnitTotalFilter;

			/// <summary>
			/// A unit belongs to this entrance when both its object_id and its entrance_id match
			/// the entrance's object_id and id.
			/// </summary>
			internal bool IsEntranceUnit(Newtonsoft.Json.Linq.JObject unit) => BillingView.I(unit, "object_id") == BillingView.I(entrance, "object_id") && BillingView.I(unit, "entrance_id") == BillingView.I(entrance, "id");
			/// <summary>
			/// A party matches when its billing unit key equals personKey and its unit_id is one of
			/// entranceUnitIds.
			/// </summary>
			internal bool IsEntranceParty(Newtonsoft.Json.Linq.JObject party) => BillingView.BillingUnitKey(party) == personKey && entranceUnitIds.Contains(BillingView.I(party, "unit_id"));

			internal async void OnAddPersonalItem(object a, RoutedEventArgs b)
			{
				add.IsEnabled = false;
				try
				{
					// The add button stays disabled during the save, and a failure is shown in a
					// separate dialog instead of being rethrown.
					await view.AddPersonalItemAsync(entrance, unitIds);
				}
				catch (Exception exception)
				{
					await new ContentDialog { XamlRoot = view.XamlRoot, Title = view.T("Ставката не е зачувана", "Item not saved"), Content = exception.Message, CloseButtonText = view.T("Затвори", "Close") }.ShowAsync();
				}
				finally { add.IsEnabled = invoices.Count == 0; }
			}

			/// <summary>
			/// Delete is offered only with no running action, no invoices and a selected row.
			/// </summary>
			internal void OnPersonalSelectionChanged(object a, Microsoft.UI.Xaml.Controls.SelectionChangedEventArgs b) => delete.IsEnabled = !personalActionRunning && invoices.Count == 0 && personalList.SelectedItem != null;

			internal async void OnDeletePersonalItem(object a, RoutedEventArgs b) => await ChangePersonalItemAsync(true);

			/// <summary>
			/// A line counts only if it is personal and has a non-zero amount for at least one of
			/// the units; the predicate is built once and cached.
			/// </summary>
			internal bool HasPersonalAmount(BillingView.DraftInvoiceLine line) => line.Personal && line.UnitAmounts.Any(personalAmountFilter ??= pair => unitIds.Contains(pair.Key) && pair.Value != 0);

			internal bool IsNonZeroUnitAmount(KeyValuePair<int, decimal> pair) => unitIds.Contains(pair.Key) && pair.Value != 0;

			internal bool IsUnitExpense(BillingView.PersonalExpense expense) => unitIds.Contains(expense.UnitId);

			/// <summary>
			/// Sums the line's amounts for this entrance's units, e.g. amounts {1:10, 2:5, 3:7}
			/// with unitIds {1,3} give 17. SecondUnitTotal and ThirdUnitTotal compute the same sum,
			/// each with its own cached filter.
			/// </summary>
			internal decimal UnitTotal(BillingView.DraftInvoiceLine line) => line.UnitAmounts.Where(unitTotalFilter ??= pair => unitIds.Contains(pair.Key)).Sum(pair => pair.Value);

			internal bool IsUnitAmount(KeyValuePair<int, decimal> pair) => unitIds.Contains(pair.Key);

			internal bool IsUnitExpenseForTotals(BillingView.PersonalExpense expense) => unitIds.Contains(expense.UnitId);

			internal decimal SecondUnitTotal(BillingView.DraftInvoiceLine line) => line.UnitAmounts.Where(secondUnitTotalFilter ??= pair => unitIds.Contains(pair.Key)).Sum(pair => pair.Value);

			internal bool IsSecondUnitAmount(KeyValuePair<int, decimal> pair) => unitIds.Contains(pair.Key);

			internal decimal ThirdUnitTotal(BillingView.DraftInvoiceLine line) => line.UnitAmounts.Where(thirdUnitTotalFilter ??= pair => unitIds.Contains(pair.Key)).Sum(pair => pair.Value);

			internal bool IsThirdUnitAmount(KeyValuePair<int, decimal> pair) => unitIds.Contains(pair.Key);
		}
	}
}
