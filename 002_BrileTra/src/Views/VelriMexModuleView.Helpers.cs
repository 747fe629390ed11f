using System.Globalization;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI.Xaml.Input;
using root;

namespace BrileTra.Views;

/// <summary>
/// Small members the module's partial files call and no file declared: dialog timing, the shared
/// building form entry point, a building value update, payment-candidate search and status
/// helpers.
/// </summary>
public sealed partial class VelriMexModuleView
{
    /// <summary>What an empty card value shows.</summary>
    private const string EmptyValue = "—";

    /// <summary>
    /// The building form (address, number, floors, year, country and city from the catalogue,
    /// contact). Static, because building windows open it for their own building too; the form
    /// itself is ShowBuildingDialogAsync, built on a section-less module instance for its texts.
    /// Null when cancelled or when the catalogue cannot be loaded.
    /// </summary>
    internal static Task<BuildingFieldsResult?> ShowBuildingFieldsAsync(XamlRoot? xamlRoot, LocalizationService localization,
        RootGateway gateway, User_Connection connection, Managed_Object? building, Func<string, bool, Task> reportStatus)
        => new VelriMexModuleView(localization, connection, string.Empty)
            .ShowBuildingDialogAsync(gateway, xamlRoot!, connection, localization, reportStatus, building);

    /// <summary>Takes away an error mark left on a form field.</summary>
    private static void ClearError(Control field) => field.ClearValue(Control.BorderBrushProperty);

    /// <summary>
    /// Focuses the first field of the building form that still needs a value (address, country,
    /// construction year, contact, phone), or the address when all are filled.
    /// </summary>
    private static void SelectFirstCreateDialogInput(TextBox address, ComboBox country, TextBox constructionYear, TextBox contactPerson, TextBox phone)
    {
        Control target = string.IsNullOrWhiteSpace(address.Text) ? address
            : country.SelectedItem is null ? country
            : string.IsNullOrWhiteSpace(constructionYear.Text) ? constructionYear
            : string.IsNullOrWhiteSpace(contactPerson.Text) ? contactPerson
            : string.IsNullOrWhiteSpace(phone.Text) ? phone
            : address;
        target.Focus(FocusState.Programmatic);
        if (target is TextBox text) text.SelectAll();
    }

    private static void FocusAndSelect(TextBox field)
    {
        field.Focus(FocusState.Programmatic);
        field.SelectAll();
    }

    /// <summary>"Missing: a, b. c." — the missing field names, then the invalid-value messages.</summary>
    private string MissingAndInvalidText(List<string> missing, List<string> invalid)
        => string.Join(" ", new[] { missing.Count == 0 ? null : T("Недостасува: ", "Missing: ") + string.Join(", ", missing) + "." }
            .Concat(invalid.Select(item => item + ".")).Where(item => item is not null));

    /// <summary>
    /// Closes a dialog from a key handler one UI tick later, after the key event has finished; the
    /// caller marks the close as a submit, and the fields keep what was typed.
    /// </summary>
    private Task SubmitDialogOnNextUiTickAsync(ContentDialog dialog, TextBox[] fields)
        => DispatcherQueue.EnqueueAsync(() =>
        {
            dialog.Hide();
            return Task.CompletedTask;
        });

    /// <summary>Runs an action on the UI queue after the current event has finished.</summary>
    private Task RunUiAsync(Action action)
        => DispatcherQueue.EnqueueAsync(() =>
        {
            action();
            return Task.CompletedTask;
        });

    /// <summary>
    /// Runs work started inside an open dialog: a failure is shown on the status line instead of
    /// leaving the dialog.
    /// </summary>
    private async Task RunActionAsync(Func<Task> action)
    {
        try { await action(); }
        catch (Exception exception) { ReportBackgroundException(exception); }
    }

    private void ReportBackgroundException(Exception exception) => SetStatus(exception.GetBaseException().Message, true);

    private async Task ShowInfoAsync(string message)
        => await new ContentDialog { XamlRoot = XamlRoot, Title = "VelriMex 2", Content = message, CloseButtonText = T("Во ред", "OK"), DefaultButton = ContentDialogButton.Close }.ShowAsync();

    /// <summary>
    /// Finds unpaid invoices for the posting dialog's search text and lists them (each a
    /// PostingInvoiceOption); the button is disabled and the ring turns while it runs.
    /// </summary>
    private async Task SearchPaymentCandidatesAsync(TextBox searchBox, Button searchButton, ListView resultList, TextBlock searchStatus, ProgressRing searchBusy)
    {
        var text = searchBox.Text.Trim();
        resultList.Items.Clear();
        if (text.Length == 0)
        {
            searchStatus.Text = T("Внесете број на фактура, датум, објект или станар.", "Enter an invoice number, date, building or resident.");
            return;
        }
        searchBusy.IsActive = true;
        searchButton.IsEnabled = false;
        searchStatus.Text = T("Се пребарува...", "Searching...");
        try
        {
            var options = await SearchPostingInvoicesAsync(text);
            foreach (var option in options) resultList.Items.Add(option);
            searchStatus.Text = options.Count == 0
                ? T("Не е пронајдена неплатена фактура.", "No unpaid invoice was found.")
                : F("Пронајдени резултати: {0} (најмногу 50)", "Results found: {0} (maximum 50)", options.Count);
        }
        finally
        {
            searchBusy.IsActive = false;
            searchButton.IsEnabled = true;
        }
    }

    /// <summary>
    /// Saves one value of a building (a column of managed_objects); a refused or failed save comes
    /// back as an unsuccessful result rather than an exception.
    /// </summary>
    private async Task<Data_Out> UpdateBuildingValueAsync(Managed_Object building, string column, object? value)
    {
        try { return await _gateway.UpdateAsync(_connection, "managed_objects", building.ID, new Dictionary<string, object?> { [column] = value }); }
        catch (Exception exception) { return new Data_Out { Success = false, Message = exception.Message }; }
    }

    /// <summary>Catalogue names sort by their text, ignoring case in the UI culture.</summary>
    private static string CatalogNameSort(string? name) => (name ?? string.Empty).Trim().ToUpper(CultureInfo.CurrentCulture);

    /// <summary>Countries and cities are shown by catalogue order, then by name.</summary>
    private static (int, string) CountryDisplaySort(Root_Country country) => (country.Sort_Order, CatalogNameSort(country.Name));

    private (int, string) CityDisplaySort(Root_City city) => (city.Sort_Order, CatalogNameSort(_localization.CityName(city)));

    /// <summary>The number part of a statement reference such as "IZ-0042" (42); 0 when there is none.</summary>
    private static int ExtractStatementNumber(string? reference)
        => int.TryParse(new string((reference ?? string.Empty).Reverse().SkipWhile(character => !char.IsAsciiDigit(character))
            .TakeWhile(char.IsAsciiDigit).Reverse().ToArray()), NumberStyles.None, CultureInfo.InvariantCulture, out var number) ? number : 0;
}

public sealed partial class VelriMexModuleView
{
    private sealed partial class BuildingDialogState
    {
        /// <summary>Shows a validation message under the building form and focuses the field at fault.</summary>
        internal void ShowValidationError(string message, Control target)
        {
            validationMessage.Text = message;
            validationMessage.Visibility = Visibility.Visible;
            target.Focus(FocusState.Programmatic);
        }
    }
}
