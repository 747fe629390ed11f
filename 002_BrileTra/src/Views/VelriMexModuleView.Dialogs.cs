/*
 * Builds and shows a modal dialog that records a payment against an unpaid invoice. A search row
 * looks up candidate invoices into a list, and fields below capture the statement number, date,
 * amount, reference and note. Post is enabled only while an invoice is selected, the statement
 * number parses as an int, a date is chosen and the amount is above zero, and every related change
 * event re-checks these. Opening the dialog starts a search without waiting for it, and Enter or
 * the search button runs it again. After Post, the inputs are checked again before the gateway
 * posts the payment and the view reloads.
 */
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Root.WinUI.Controls;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView
{
    /// <summary>
    /// Returns without posting when the dialog closes through anything other than Post.
    /// </summary>
    private async Task ShowNewPostingDialogAsync()
    {
        var searchBox = new TextBox
        {
            Header = T("Пребарај неплатена фактура", "Search unpaid invoice"),
            PlaceholderText = T("Број, датум, објект или станар", "Number, date, building or resident"),
            MinWidth = 610,
            HorizontalAlignment = HorizontalAlignment.Stretch
        };
        var searchButton = new Button
        {
            Content = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                Spacing = 7,
                Children =
                {
                    new FontIcon { Glyph = "\uE721", FontSize = 14 },
                    new TextBlock { Text = T("Вчитај", "Search") }
                }
            },
            VerticalAlignment = VerticalAlignment.Bottom
        };
        // The text box fills the star-sized first column, and the button sits in an Auto column
        // sized to its content.
        var searchRow = new Grid { ColumnSpacing = 8 };
        searchRow.ColumnDefinitions.Add(new ColumnDefinition());
        searchRow.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        searchRow.Children.Add(searchBox);
        Grid.SetColumn(searchButton, 1);
        searchRow.Children.Add(searchButton);

        var resultList = new ListView
        {
            SelectionMode = ListViewSelectionMode.Single,
            MinHeight = 54,
            MaxHeight = 210,
            BorderThickness = new Thickness(1),
            BorderBrush = ThemePalette.Brush(this, "VelriMexBorderBrush"),
            CornerRadius = new CornerRadius(8),
            Padding = new Thickness(4)
        };
        var searchStatus = new TextBlock
        {
            Text = T("Внесете критериум и притиснете Вчитај.", "Enter a search term and press Search."),
            Foreground = ThemePalette.Brush(this, "VelriMexMutedTextBrush"),
            TextWrapping = TextWrapping.Wrap
        };
        // Starts inactive and is handed, with the status text, to the shared search helper.
        var searchBusy = new ProgressRing { Width = 20, Height = 20, IsActive = false };
        var searchStatusRow = new Grid();
        searchStatusRow.ColumnDefinitions.Add(new ColumnDefinition());
        searchStatusRow.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        searchStatusRow.Children.Add(searchStatus);
        Grid.SetColumn(searchBusy, 1);
        searchStatusRow.Children.Add(searchBusy);

        var statementNumber = new TextBox
        {
            Text = "0",
            MaxLength = 10,
            InputScope = new InputScope
            {
                Names = { new InputScopeName(InputScopeNameValue.Number) }
            },
            HorizontalAlignment = HorizontalAlignment.Stretch
        };
        // Cancels any edit whose resulting text has a non-ASCII-digit, so pasting "12a" is
        // rejected whole. Clearing the field is allowed because Any is false on empty text, but an
        // empty field then fails to parse and Post stays disabled. Ten digits such as "9999999999"
        // exceed int.MaxValue, so TryParse fails and Post stays disabled.
        statementNumber.BeforeTextChanging += (_, args) =>
            args.Cancel = args.NewText.Any(character => !char.IsAsciiDigit(character));
        // Selecting all on focus lets typing replace the default "0" instead of appending to it.
        statementNumber.GotFocus += (_, _) => statementNumber.SelectAll();
        // A NaN width lets the picker stretch across its grid column.
        var statementDate = new RootDatePickerButton
        {
            Width = double.NaN,
            Height = 32,
            LanguageCode = _localization.ServerLanguageCode,
            SelectedDate = DateTimeOffset.Now,
            HorizontalAlignment = HorizontalAlignment.Stretch
        };
        var fieldGrid = new Grid { ColumnSpacing = 12 };
        fieldGrid.ColumnDefinitions.Add(new ColumnDefinition());
        fieldGrid.ColumnDefinitions.Add(new ColumnDefinition());
        var number = new StackPanel { Spacing = 5 };
        number.Children.Add(new TextBlock { Text = T("Број на извод", "Statement number") });
        number.Children.Add(statementNumber);
        var date = new StackPanel { Spacing = 5 };
        date.Children.Add(new TextBlock { Text = T("Датум на извод", "Statement date") });
        date.Children.Add(statementDate);
        fieldGrid.Children.Add(number);
        Grid.SetColumn(date, 1);
        fieldGrid.Children.Add(date);

        // An empty NumberBox reports NaN, and NaN > 0 is false, so Post stays disabled until an
        // amount is entered.
        var paymentAmount = new NumberBox
        {
            Header = T("Износ на уплата", "Payment amount"),
            Minimum = 0.01,
            SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Hidden
        };
        var paymentReference = new TextBox
        {
            Header = T("Референца на уплата", "Payment reference"),
            MaxLength = 120
        };
        var paymentNote = new TextBox
        {
            Header = T("Забелешка", "Note"),
            MaxLength = 500
        };
        var dialog = new ContentDialog
        {
            XamlRoot = XamlRoot,
            Title = T("Ново книжење", "New posting"),
            Content = new StackPanel
            {
                Spacing = 12,
                Children =
                {
                    searchRow,
                    searchStatusRow,
                    resultList,
                    fieldGrid,
                    paymentAmount,
                    paymentReference,
                    paymentNote
                }
            },
            PrimaryButtonText = T("Прокнижи", "Post"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary
        };
        // Reads the text at call time, so the dialog and the final post both see the current
        // value.
        bool TryGetPostingStatementNumber(out int statement) =>
            int.TryParse(statementNumber.Text, out statement);
        // Yields null when nothing is selected or the item is not a PostingInvoiceOption.
        PostingInvoiceOption? BuildPostPaymentPlan() =>
            resultList.SelectedItem as PostingInvoiceOption;
        // Recomputed from all four conditions on each change, so one event cannot leave the button
        // enabled from a stale state.
        void RefreshStatementNumberStatus() =>
            dialog.IsPrimaryButtonEnabled = BuildPostPaymentPlan() is not null
                && TryGetPostingStatementNumber(out _)
                && statementDate.HasSelectedDate
                && paymentAmount.Value > 0;
        async Task SearchAndShowResultsAsync()
        {
            await SearchPaymentCandidatesAsync(searchBox, searchButton, resultList,
                searchStatus, searchBusy);
            // Selecting the first result gives a usable invoice without an extra click. The
            // SelectionChanged event this raises also re-evaluates the Post button.
            if (resultList.Items.Count > 0)
                resultList.SelectedIndex = 0;
        }
        // This is async void because it is started from event handlers. The catch keeps an
        // exception in the awaited search from escaping to the UI dispatcher.
        async void SearchInvoke()
        {
            try
            {
                await RunActionAsync(SearchAndShowResultsAsync);
            }
            catch (Exception exc)
            {
                ReportBackgroundException(exc);
            }
        }
        searchButton.Click += (_, _) => SearchInvoke();
        searchBox.KeyDown += (_, args) =>
        {
            if (args.Key == Windows.System.VirtualKey.Enter)
            {
                // Marking Enter handled stops the key from being routed further once it has
                // started a search.
                args.Handled = true;
                SearchInvoke();
            }
        };
        resultList.SelectionChanged += (_, _) => RefreshStatementNumberStatus();
        statementNumber.TextChanged += (_, _) => RefreshStatementNumberStatus();
        statementDate.SelectedDateChanged += (_, _) => RefreshStatementNumberStatus();
        paymentAmount.ValueChanged += (_, _) => RefreshStatementNumberStatus();
        // The refresh runs first so Post starts disabled. The search task is discarded, so this
        // catch only sees exceptions thrown before its first await.
        dialog.Opened += (_, _) =>
        {
            RefreshStatementNumberStatus();
            try
            {
                _ = RunActionAsync(SearchAndShowResultsAsync);
            }
            catch (Exception exc)
            {
                ReportBackgroundException(exc);
            }
        };
        if (await dialog.ShowAsync() != ContentDialogResult.Primary)
            return;
        // The selection, statement number and date are read again after the dialog closes, and
        // posting is skipped silently if any is unusable.
        var plan = BuildPostPaymentPlan();
        if (plan is not null
            && TryGetPostingStatementNumber(out var statement)
            && statementDate.HasSelectedDate)
        {
            // The double amount from the NumberBox is cast to decimal, so a value like 12.5 posts
            // as 12.5m.
            await _gateway.PostPaymentAsync(_connection, plan.Invoice, statement,
                statementDate.SelectedDate.DateTime, (decimal)paymentAmount.Value,
                paymentReference.Text, paymentNote.Text);
            // Reloads the view after a successful post so the paid invoice and new posting show
            // up.
            await RefreshAsync();
        }
    }
}
