/*
 * Hosts a dialog window that adds or edits one invoice line for the invoice and resident shown at
 * its top. The constructor fills the item list and number boxes, captures their starting values
 * and localizes the labels. Enter moves focus from quantity to price to VAT, and Enter on VAT
 * saves. Saving checks the inputs, passes an EditorValue to the caller's async callback and closes
 * only if that task completes without throwing.
 */
using BrileTra.Services;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Input;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices.WindowsRuntime;
using System.Threading.Tasks;
using Windows.Foundation;
using Windows.Foundation.Collections;
using Windows.System;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Data;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using WinRT;

namespace BrileTra.Views;

public sealed partial class InvoiceItemEditorWindow : Window
 {
 /// <summary>
 /// Tax is the item's default VAT percentage; in add mode, picking the item copies it into the VAT
 /// box.
 /// </summary>
 public sealed record ItemOption(int Id, string Name, decimal Tax);
 /// <summary>
 /// Built both for the save callback and for change detection; as a record it compares by its four
 /// values.
 /// </summary>
 public sealed record EditorValue(int ArticleId, decimal Quantity, decimal Price, decimal Tax);
 public sealed record InvoiceContext(int Number, DateTime Date, bool IsPaid, decimal Total,
 string ResidentName, string Apartment, decimal Area,
 string BuildingName, string BuildingAddress);

 private readonly LocalizationService _localization = new();
 private readonly IReadOnlyList<ItemOption> _items;
 private readonly InvoiceContext _context;
 /// <summary>
 /// Awaited by SaveAsync; if it throws, its message is shown and the window stays open for another
 /// try.
 /// </summary>
 private readonly Func<EditorValue, System.Threading.Tasks.Task> _saveAsync;
 private readonly bool _isEdit;
 private readonly EditorValue? _initialValue;

 public InvoiceItemEditorWindow(
 TranslateX.LanguageX language,
 InvoiceContext context,
 IReadOnlyList<ItemOption> items,
 EditorValue? initialValue,
 Func<EditorValue, System.Threading.Tasks.Task> saveAsync)
 {
 _context = context;
 _items = items;
 _saveAsync = saveAsync;
 // Edit mode is chosen only by a non-null initial value; it locks the item choice and keeps the
 // stored VAT.
 _isEdit = initialValue is not null;
 _localization.SetLanguage(language);

 InitializeComponent();
 // dwmapi exists on Windows only.
 if (OperatingSystem.IsWindows()) ApplyWindowsTitleBarTheme();
 var iconPath = System.IO.Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
 if (System.IO.File.Exists(iconPath))
 {
 AppWindow.SetIcon(iconPath);
 }
 AppWindow.Resize(new Windows.Graphics.SizeInt32(680,520));
 CenterWindow();

 ItemBox.ItemsSource = _items;
 ItemBox.IsEnabled = !_isEdit;
 if (initialValue is not null)
 {
 ItemBox.SelectedItem = _items.FirstOrDefault(item => item.Id == initialValue.ArticleId);
 QuantityBox.Value = (double)initialValue.Quantity;
 PriceBox.Value = (double)initialValue.Price;
 TaxBox.Value = (double)initialValue.Tax;
 }
 else
 {
 // In add mode the first item is preselected when any exist, and its VAT fills the tax box.
 ItemBox.SelectedIndex = _items.Count >0 ?0 : -1;
 QuantityBox.Value =1;
 PriceBox.Value =0;
 TaxBox.Value = (double?)(ItemBox.SelectedItem as ItemOption)?.Tax ??0;
 }

 // Captured after every box is filled, so HasChanges compares against exactly what the user first
 // saw, in both modes.
 _initialValue = CurrentValue();
 ApplyLanguage();
 UpdateAmount();
 }

 private async void SaveButton_Click(object sender, RoutedEventArgs e)
 {
 await SaveAsync();
 }

 private async Task SaveAsync()
 {
 // Checks run in order and only the first failure is shown, so an empty item list reports the item
 // message even if the numbers are also wrong.
 if (ItemBox.SelectedItem is not ItemOption item)
 {
 SetStatus(T("Изберете ставка.", "Select an item."));
 return;
 }

 if (double.IsNaN(QuantityBox.Value) || QuantityBox.Value <=0)
 {
 SetStatus(T("Количината мора да биде поголема од нула.", "Quantity must be greater than zero."));
 return;
 }

 if (double.IsNaN(PriceBox.Value) || PriceBox.Value <0)
 {
 SetStatus(T("Внесете валидна цена.", "Enter a valid price."));
 return;
 }

 if (double.IsNaN(TaxBox.Value) || TaxBox.Value <0 || TaxBox.Value >100)
 {
 SetStatus(T("ДДВ мора да биде меѓу 0 и 100.", "VAT must be between 0 and 100."));
 return;
 }

 // Both buttons stay off while the callback runs, which also makes Enter on the VAT box ignore
 // repeats until the save ends.
 SaveButton.IsEnabled = false;
 CancelButton.IsEnabled = false;
 StatusText.Text = string.Empty;
 try
 {
 await _saveAsync(new EditorValue(
 item.Id,
 Convert.ToDecimal(QuantityBox.Value, CultureInfo.InvariantCulture),
 Convert.ToDecimal(PriceBox.Value, CultureInfo.InvariantCulture),
 Convert.ToDecimal(TaxBox.Value, CultureInfo.InvariantCulture)));
 Close();
 }
 catch (Exception ex)
 {
 SetStatus(ex.Message);
 SaveButton.IsEnabled = true;
 CancelButton.IsEnabled = true;
 }
 }

 private void CancelButton_Click(object sender, RoutedEventArgs e)
 {
 Close();
 }

 private void WindowRoot_Loaded(object sender, RoutedEventArgs e)
 {
 FocusAndSelect(QuantityBox);
 }

 private void WindowRoot_KeyDown(object sender, KeyRoutedEventArgs e)
 {
 if (e.Key != VirtualKey.Escape)
 {
 return;
 }

 e.Handled = true;
 Close();
 }

 private void FocusAndSelect(NumberBox box)
 {
 box.Focus(FocusState.Programmatic);
 // Selecting the text is queued on the dispatcher so it runs after the focus change has been
 // processed.
 DispatcherQueue.TryEnqueue(() => FindChildTextBox(box)?.SelectAll());
 }

 /// <summary>
 /// Depth-first search of the visual tree that returns the first TextBox found, or null when the
 /// control's template has none.
 /// </summary>
 private static TextBox? FindChildTextBox(DependencyObject parent)
 {
 var count = Microsoft.UI.Xaml.Media.VisualTreeHelper.GetChildrenCount(parent);
 for (int i =0; i < count; i++)
 {
 var child = Microsoft.UI.Xaml.Media.VisualTreeHelper.GetChild(parent, i);
 if (child is TextBox textBox)
 {
 return textBox;
 }

 var match = FindChildTextBox(child);
 if (match is not null)
 {
 return match;
 }
 }

 return null;
 }

 private void QuantityBox_KeyDown(object sender, KeyRoutedEventArgs e)
 {
 if (e.Key != VirtualKey.Enter)
 {
 return;
 }

 e.Handled = true;
 FocusAndSelect(PriceBox);
 }

 private void PriceBox_KeyDown(object sender, KeyRoutedEventArgs e)
 {
 if (e.Key != VirtualKey.Enter)
 {
 return;
 }

 e.Handled = true;
 FocusAndSelect(TaxBox);
 }

 private async void TaxBox_KeyDown(object sender, KeyRoutedEventArgs e)
 {
 if (e.Key != VirtualKey.Enter)
 {
 return;
 }

 e.Handled = true;

 // While a save is running the Save button is off, and Enter waits for that save too.
 if (!SaveButton.IsEnabled)
 {
 return;
 }

 // Enter with unchanged values closes without calling the save callback, so the line is left as it
 // was.
 if (!HasChanges())
 {
 Close();
 return;
 }

 await SaveAsync();
 }

 private void ValueBox_ValueChanged(NumberBox sender, NumberBoxValueChangedEventArgs args)
 {
 UpdateAmount();
 }

 private void ItemBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
 {
 // In edit mode the item cannot change, and returning here keeps a stored VAT from being replaced
 // by the item's default.
 if (_isEdit)
 {
 return;
 }

 if (ItemBox.SelectedItem is ItemOption item)
 {
 TaxBox.Value = (double)item.Tax;
 }
 }

 private EditorValue CurrentValue()
 {
 var item = ItemBox.SelectedItem as ItemOption;
 // NaN values, shown by an emptied NumberBox, read as 0 and a missing selection as Id 0, so
 // comparing values never fails on a blank box.
 return new EditorValue(
 item?.Id ??0,
 double.IsNaN(QuantityBox.Value) ?0m : Convert.ToDecimal(QuantityBox.Value, CultureInfo.InvariantCulture),
 double.IsNaN(PriceBox.Value) ?0m : Convert.ToDecimal(PriceBox.Value, CultureInfo.InvariantCulture),
 double.IsNaN(TaxBox.Value) ?0m : Convert.ToDecimal(TaxBox.Value, CultureInfo.InvariantCulture));
 }

 private bool HasChanges()
 {
 var current = CurrentValue();
 return _initialValue is null || current != _initialValue;
 }

 private void UpdateAmount()
 {
 // Value changes can arrive before the named text element is connected, and this guard keeps them
 // from touching a null element.
 if (AmountText is null)
 {
 return;
 }

 var quantity = double.IsNaN(QuantityBox.Value) ?0 : QuantityBox.Value;
 var price = double.IsNaN(PriceBox.Value) ?0 : PriceBox.Value;
 // Shows the net amount without VAT; quantity 2 and price 12.5 display as 25.00 under the "N2"
 // format in the current culture.
 var amount = quantity * price;
 AmountText.Text = $"{T("Износ", "Amount")}: {amount.ToString("N2", CultureInfo.CurrentCulture)}";
 }

 private void ApplyLanguage()
 {
 WindowRoot.FlowDirection = _localization.IsRightToLeft
 ? FlowDirection.RightToLeft
 : FlowDirection.LeftToRight;
 Title = _isEdit
 ? T("Промени ставка", "Edit invoice item")
 : T("Додај ставка", "Add invoice item");

 InvoiceSummaryText.Text = $"{T("Фактура", "Invoice")} #{_context.Number}";
 InvoiceDetailsText.Text =
 $"{T("Датум", "Date")}: {_context.Date:dd.MM.yyyy}   •   " +
 $"{T("Статус", "Status")}: {(_context.IsPaid ? T("Платена", "Paid") : T("Неплатена", "Unpaid"))}\n" +
 $"{T("Вкупно", "Total")}: {_context.Total.ToString("N2", CultureInfo.CurrentCulture)}";

 ResidentSummaryText.Text = _context.ResidentName;
 ResidentDetailsText.Text =
 $"{T("Стан", "Apartment")}: {_context.Apartment}   •   " +
 $"m²: {_context.Area.ToString("N2", CultureInfo.CurrentCulture)}\n" +
 $"{T("Зграда", "Building")}: {_context.BuildingName}" +
 (string.IsNullOrWhiteSpace(_context.BuildingAddress) ? string.Empty : $" — {_context.BuildingAddress}");

 ItemBox.Header = T("Ставка", "Item");
 QuantityBox.Header = T("Количина", "Quantity");
 PriceBox.Header = T("Цена", "Price");
 TaxBox.Header = T("ДДВ (%)", "VAT (%)");
 // Cancel is looked up by key in the localization service, unlike the other labels, which pass
 // both language texts to T.
 CancelButton.Content = _localization.Text("Cancel");
 SaveButton.Content = T("Зачувај", "Save");

 UpdateAmount();
 }

 private void SetStatus(string? text)
 {
 StatusText.Text = text ?? string.Empty;
 // Every status message uses the error brush, and null text clears the line.
 StatusText.Foreground = ThemePalette.Brush(WindowRoot, "VelriMexErrorBrush");
 }

 private string T(string macedonian, string english)
 {
 return _localization.Translate(macedonian, english);
 }

 private const int DwmwaUseImmersiveDarkMode =20;
 private const int DwmwaUseImmersiveDarkModeLegacy =19;

 [DllImport("dwmapi.dll")]
 private static extern int DwmSetWindowAttribute(nint windowHandle, int attribute, ref int value, int valueSize);

 private void ApplyWindowsTitleBarTheme()
 {
 var settings = new Windows.UI.ViewManagement.UISettings();
 var color = settings.GetColorValue(Windows.UI.ViewManagement.UIColorType.Background);
 var darkTitleBar =
 (color.R + color.G + color.B) <382 ?
1 :
0;
 var hwnd = WinRT.Interop.WindowNative.GetWindowHandle(this);
 // A nonzero result from the first attribute id triggers one retry with the other id; the retry's
 // result is not checked.
 if (DwmSetWindowAttribute(hwnd, DwmwaUseImmersiveDarkMode, ref darkTitleBar, sizeof(int)) !=0)
 {
 DwmSetWindowAttribute(hwnd, DwmwaUseImmersiveDarkModeLegacy, ref darkTitleBar, sizeof(int));
 }
 }

 private void CenterWindow()
 {
 DisplayArea? displayArea;
 // Uno's hosts have no display areas; the window then stays where the system put it.
 try { displayArea = DisplayArea.GetFromWindowId(AppWindow.Id, DisplayAreaFallback.Primary); }
 catch (NotImplementedException) { return; }
 if (displayArea is null)
 {
 return;
 }

 var workArea = displayArea.WorkArea;
 // Centers within the work area; a 1920-wide area at X 0 and the 680-wide window give x = 620, and
 // a window wider than the area is aligned to its left edge by the Math.Max clamp.
 var x = workArea.X + Math.Max(0, (workArea.Width - AppWindow.Size.Width) /2);
 var y = workArea.Y + Math.Max(0, (workArea.Height - AppWindow.Size.Height) /2);
 AppWindow.Move(new Windows.Graphics.PointInt32(x, y));
 }
}
