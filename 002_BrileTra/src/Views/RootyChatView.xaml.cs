/*
 * Runs a chat panel that sends the user's questions to a chat service and shows the replies as a
 * list of message bubbles, rebuilt from the stored history after every change. A reply may carry
 * arguments, which the executor turns into a result. A result can hold paged rows, links that open
 * other windows, receipts, and a pending financial operation that the user confirms before it is
 * committed or reconciled. One busy flag and one cancellation source per request gate every
 * action. Stop, unloading and closing the owner window cancel the request, and closing the owner
 * also closes the windows opened from links.
 */
using Microsoft.UI;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Input;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BrileTra.Infrastructure;
using BrileTra.Services;
using root;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Windows.System;
using Windows.UI.Core;

namespace BrileTra.Views;

public sealed partial class RootyChatView : UserControl
{
    /// <summary>
    /// Set only while the approval dialog is open, so a second click cannot open another dialog;
    /// the panel stays enabled during that stage.
    /// </summary>
    private bool _confirming;
    private readonly LocalizationService _localization;
    private readonly RootyChatService _service;
    private readonly RootyOperationExecutor _executor;
    private readonly User_Connection _connection;
    private readonly Window _owner;
    private readonly Action<RootyLink> _openBilling;
    /// <summary>
    /// Set when the owner window closes; code resuming after an await checks it before it touches
    /// the history or the UI.
    /// </summary>
    private bool _closed;
    /// <summary>
    /// Holds the cancellation source for the request in flight and is null when idle; Stop,
    /// Unloaded and owner close all cancel it.
    /// </summary>
    private CancellationTokenSource? _request;
    private bool _busy;
    /// <summary>
    /// A key for L that gives the status text once a request ends; null shows an empty status.
    /// </summary>
    private string? _statusKey;
    /// <summary>
    /// The last question whose send did not succeed; it stops a retry from adding a duplicate user
    /// message and puts the text back into the box.
    /// </summary>
    private string? _retryQuestion;
    /// <summary>
    /// The current page of each result's rows; a missing entry means page 0, and New clears all of
    /// them.
    /// </summary>
    private readonly Dictionary<RootyResult, int> _pages = [];
    /// <summary>
    /// Windows opened from links; each one removes itself when it closes, and the rest are closed
    /// along with the owner.
    /// </summary>
    private readonly HashSet<Window> _children = [];
    /// <summary>
    /// The conversation is sent in full on every question and redrawn in full by Render.
    /// </summary>
    private readonly List<RootyMessage> _history = [];

    /// <summary>
    /// Takes a Macedonian text and an English fallback and lets the localization service choose
    /// between them.
    /// </summary>
    string T(string mk, string en) => _localization.Translate(mk, en);

    /// <summary>
    /// Adds a result's parts to the panel in this order: legal basis, links, paged rows, a confirm
    /// button and receipts; every action button is disabled while a request runs.
    /// </summary>
    void RenderResult(StackPanel panel, RootyResult result)
    {
        if (result.LegalBasis.Length > 0)
            panel.Children.Add(new Border
            {
                Padding = new Thickness(10), CornerRadius = new CornerRadius(6),
                Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"),
                Child = new TextBlock { Text = T("Правна основа во изворниот извештај: ", "Legal basis in the source report: ") + result.LegalBasis, TextWrapping = TextWrapping.Wrap, FontSize = 12 }
            });
        foreach (var (label, target) in result.Links)
        {
            var button = new Button { Content = label, IsEnabled = !_busy };
            button.Click += async (_, _) => await OpenAsync(target);
            panel.Children.Add(button);
        }
        // Rows are shown 25 at a time; with 60 rows on page 2, Skip(50) leaves rows 51–60.
        if (result.Rows.Count > 0)
        {
            var page = _pages.GetValueOrDefault(result);
            var grid = new StackPanel { Spacing = 4 };
            // Roster queries change the header, drop the invoice number and month from each row,
            // and show Period as a date in place of the amounts; a missing operation value reads
            // as null, so the row is not treated as roster.
            bool rosterSheet = ((JToken)result.Query).Value<string>("operation") is "roster_counts"
                or "missing_holders";
            grid.Children.Add(new TextBlock
            {
                Text = rosterSheet
                    ? T("Зграда / стан · Примател · Датум на важност",
                        "Building / unit · Recipient · Validity date")
                    : T("Зграда / стан · Примател · Фактура / месец · Задолжено / уплатено / долг",
                        "Building / unit · Recipient · Invoice / month · Charged / received / debt"),
                FontSize = 12, TextWrapping = TextWrapping.Wrap
            });
            foreach (var row in result.Rows.Skip(page * 25).Take(25))
            {
                var line = new Grid { ColumnSpacing = 12, Padding = new Thickness(0, 8, 0, 8) };
                line.ColumnDefinitions.Add(new ColumnDefinition());
                line.ColumnDefinitions.Add(new ColumnDefinition());
                line.ColumnDefinitions.Add(new ColumnDefinition());
                var location = new Button { Content = row.Building + " / " + row.Unit, HorizontalAlignment = HorizontalAlignment.Stretch, IsEnabled = !_busy };
                // The building/unit button opens the units window with this row's unit selected.
                location.Click += async (_, _) => await OpenAsync(new("units", row.BuildingId, row.UnitId));
                line.Children.Add(location);
                var detail = new TextBlock
                {
                    Text = row.Person + (rosterSheet ? "" : $"\n#{row.Number} · {row.Period:MM/yyyy}"),
                    TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true,
                    VerticalAlignment = VerticalAlignment.Center
                };
                Grid.SetColumn(detail, 1); line.Children.Add(detail);
                var money = new StackPanel { Spacing = 3 };
                money.Children.Add(new TextBlock
                {
                    Text = rosterSheet ? row.Period.ToString("dd.MM.yyyy") :
                        $"{row.Charged:N2} / {row.Received:N2} / {row.Outstanding:N2} MKD",
                    TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true
                });
                // The per-fund debt line appears only when the query names the regular or the
                // reserve fund, and RootyFinance.Amount computes it for that fund.
                if (((JToken)result.Query).Value<string>("fund") is "regular" or "reserve")
                    money.Children.Add(new TextBlock
                    {
                        Text = T("Долг за избраниот фонд", "Debt for selected fund") +
                            $": {RootyFinance.Amount(row, ((JToken)result.Query).Value<string>("fund")):N2} MKD",
                        TextWrapping = TextWrapping.Wrap
                    });
                // A row links to an invoice only when its InvoiceUid is positive.
                if (row.InvoiceUid > 0)
                {
                    var button = new Button { Content = T("Отвори фактура", "Open invoice"), IsEnabled = !_busy };
                    button.Click += async (_, _) => await OpenAsync(new("invoice", row.BuildingId, row.UnitId, row.InvoiceUid));
                    money.Children.Add(button);
                }
                Grid.SetColumn(money, 2); line.Children.Add(money);
                grid.Children.Add(line);
            }
            panel.Children.Add(new ScrollViewer { Content = grid, MaxHeight = 400, HorizontalContentAlignment = HorizontalAlignment.Stretch });
            var nav = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
            var previous = new Button { Content = T("Претходни", "Previous"), IsEnabled = page > 0 && !_busy };
            // Next stays enabled while a later row exists; with 60 rows on page 2, 75 < 60 is
            // false, so Next is disabled and the label reads 51–60 / 60.
            var next = new Button { Content = T("Следни", "Next"), IsEnabled = (page + 1) * 25 < result.Rows.Count && !_busy };
            // The handlers use the page in force when this was drawn, store the neighbouring page,
            // and redraw the whole view.
            previous.Click += (_, _) => { _pages[result] = page - 1; Render(); };
            next.Click += (_, _) => { _pages[result] = page + 1; Render(); };
            nav.Children.Add(previous);
            nav.Children.Add(new TextBlock { Text = $"{page * 25 + 1}–{Math.Min((page + 1) * 25, result.Rows.Count)} / {result.Rows.Count}", VerticalAlignment = VerticalAlignment.Center });
            nav.Children.Add(next);
            panel.Children.Add(nav);
        }
        if (result.Pending is { } pending)
        {
            // A sent operation that is not completed offers to check its outcome instead of asking
            // for approval again; a completed one leaves the button disabled.
            var confirm = new Button { Content = pending.Sent && !pending.Completed ? T("Провери исход", "Check outcome") : T("Прегледај и потврди", "Review and confirm"), IsEnabled = !_busy && !pending.Completed };
            confirm.Click += async (_, _) => await ConfirmAsync(result);
            panel.Children.Add(confirm);
        }
        if (result.Receipts.Count > 0)
        {
            var payments = new StackPanel { Spacing = 6 };
            payments.Children.Add(new TextBlock { Text = T("Заведени уплати", "Recorded receipts"), FontWeight = FontWeights.SemiBold });
            // Receipts are listed newest first.
            foreach (var receipt in result.Receipts.OrderByDescending(r => r.Date))
                payments.Children.Add(new TextBlock
                {
                    Text = $"{receipt.Date:dd.MM.yyyy} · {receipt.Amount:N2} MKD · {receipt.Reference}",
                    TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true
                });
            panel.Children.Add(new ScrollViewer { Content = payments, MaxHeight = 240 });
        }
    }

    /// <summary>
    /// Works in two stages: the approval dialog is guarded by _confirming, and the commit or
    /// reconcile call is guarded by _busy with its own cancellation source.
    /// </summary>
    async Task ConfirmAsync(RootyResult result)
    {
        // Nothing happens while busy, while another dialog is open, or when the result has no
        // pending operation or that operation is already completed.
        if (_busy || _confirming || result.Pending is not { Completed: false } pending) return;
        _confirming = true;
        try
        {
            // An operation that was already sent skips the dialog and goes straight to
            // reconciling.
            if (!pending.Sent)
            {
                var approved = await new ContentDialog
                {
                    XamlRoot = XamlRoot, Title = T("Потврда на финансиска постапка", "Confirm financial operation"),
                    Content = new TextBlock { Text = pending.Description, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true },
                    PrimaryButtonText = T("Потврди", "Confirm"), CloseButtonText = T("Откажи", "Cancel"),
                    DefaultButton = ContentDialogButton.Close
                }.ShowAsync();
                // The operation does not run if the user cancels, or if the owner closed or the
                // view unloaded while the dialog was open.
                if (approved != ContentDialogResult.Primary || _closed || !IsLoaded) return;
            }
        }
        catch (Exception)
        {
            // If the dialog fails, only the status text changes; the finally block still clears
            // _confirming.
            StatusText.Text = L("failed");
            return;
        }
        finally
        {
            _confirming = false;
        }
        // Busy is set before Render, so the redrawn result buttons all come out disabled during
        // the call.
        _busy = true;
        _request = new CancellationTokenSource();
        SetBusy(); Render();
        try
        {
            // A sent operation is reconciled and an unsent one is committed; the returned text
            // becomes an assistant message.
            var message = pending.Sent
                ? await _executor.ReconcileAsync(pending, _request.Token)
                : await _executor.CommitAsync(pending, _request.Token);
            if (!_closed) _history.Add(new RootyMessage("assistant", message));
        }
        catch (Exception ex)
        {
            // An InvalidOperationException shows its own message. Any other failure, cancellation
            // included, tells the user that the outcome is unconfirmed and should be checked.
            if (!_closed) _history.Add(new RootyMessage("assistant", ex is InvalidOperationException ? ex.Message : T("Исходот не е потврден. Употребете „Провери исход“ пред друга промена.", "Outcome is unconfirmed. Use Check outcome before another change.")));
        }
        finally
        {
            _busy = false;
            _request.Dispose(); _request = null;
            SetBusy();
            if (!_closed) Render();
        }
    }

    /// <summary>
    /// Chooses a window for the link's section, except billing_selection, which goes to the
    /// callback passed to the constructor; links are ignored while busy or after the owner closed.
    /// </summary>
    async Task OpenAsync(RootyLink target)
    {
        if (_busy || _closed) return;
        try
        {
            if (target.Section == "billing_selection")
            {
                _openBilling(target);
                return;
            }
            var building = _executor.Building(target.BuildingId);
            // Each child window gets a new gateway and its own LocalizationService set to the
            // current language.
            var gateway = new RootGateway();
            var language = new LocalizationService();
            language.SetLanguage(_localization.CurrentLanguage);
            Window child;
            if (target.Section == "invoice")
            {
                var headers = await gateway.ReadRowsAsync(_connection, "outgoing_invoices",
                    $"subject_id={building.ID} and uid={target.InvoiceUid}");
                // Exactly one header must match; otherwise the thrown exception is caught below
                // and shown as a failed status.
                if (headers.Count != 1) throw new InvalidOperationException(T("Фактурата не е пронајдена.", "Invoice not found."));
                // Archived items are left out, and a null archived value counts as not archived.
                var items = await gateway.ReadRowsAsync(_connection, "outgoing_invoice_items",
                    $"uid={target.InvoiceUid} and coalesce(archived,0)=0");
                // The print session is built on the thread pool; the owner may close meanwhile, so
                // _closed is checked again before a window is created.
                var print = await Task.Run(() => VelriMexPrintService.CreateInvoiceSession(headers[0], items, null, building, _connection));
                if (_closed) return;
                child = new InvoicePrintWindow(language, print);
            }
            else if (target.Section == "units")
            {
                var units = new BuildingUnitsWindow(language, gateway, _connection.User, _connection, building);
                // A unit is preselected only when the link carries a positive UnitId.
                if (target.UnitId > 0) units.SelectUnitById(target.UnitId);
                child = units;
            }
            else if (target.Section is "building" or "invoices" or "fund")
            {
                var workspace = new BuildingWorkspaceWindow(language, gateway, _connection.User, _connection, building);
                // invoices opens the Invoices section, fund opens Fund, and building opens
                // Structure.
                workspace.NavigateToSection(target.Section == "invoices" ? "Invoices" :
                    target.Section == "fund" ? "Fund" : "Structure");
                child = workspace;
            }
            else child = new HousingOperationsWindow(language, gateway, _connection, building, target.Section);
            _children.Add(child);
            child.Closed += (_, _) => _children.Remove(child);
            child.Activate();
        }
        catch (Exception)
        {
            // Errors only set the status text directly; _statusKey is left alone, so the next
            // SetBusy or RefreshTexts replaces this text.
            StatusText.Text = L("failed");
        }
    }

    internal RootyChatView(LocalizationService localization, User_Connection connection, Window owner,
        Action<RootyLink> openBilling)
    {
        _localization = localization; _connection = connection; _owner = owner;
        _openBilling = openBilling;
        _service = new RootyChatService(connection.User);
        _executor = new RootyOperationExecutor(connection, localization);
        InitializeComponent();
        RefreshTexts();
        // Brushes are looked up when elements are built, so a theme change needs a full redraw.
        ActualThemeChanged += (_, _) => Render();
        // Unloading cancels the request but does not set _closed, so the finally blocks still
        // update the UI.
        Unloaded += (_, _) => _request?.Cancel();
        owner.Closed += (_, _) =>
        {
            _closed = true;
            _request?.Cancel();
            // Closing a child raises its Closed handler, which removes it from _children, so the
            // loop runs over a copy.
            foreach (var child in _children.ToArray()) child.Close();
        };
    }

    /// <summary>
    /// Looks up a keyed text through RootyText for the current language.
    /// </summary>
    string L(string key) => RootyText.Get(_localization, key);

    /// <summary>
    /// Reapplies flow direction and every keyed text, including the status, then redraws the
    /// messages; New and each finished send also call it.
    /// </summary>
    public void RefreshTexts()
    {
        FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        TitleText.Text = L("title");
        SubtitleText.Text = L("subtitle");
        NewButton.Content = L("new"); SendButton.Content = L("send");
        StopButton.Content = L("stop"); QuestionBox.PlaceholderText = L("placeholder");
        PrivacyText.Text = L("privacy");
        AutomationProperties.SetName(QuestionBox, L("placeholder"));
        StatusText.Text = _busy ? L("thinking") : _statusKey is null ? "" : L(_statusKey);
        Render();
    }

    void New_Click(object sender, RoutedEventArgs e)
    {
        // New is refused while busy, or while any operation was sent but not completed, so its
        // outcome can still be checked; SetBusy disables the button in the same cases.
        if (_busy || _history.Any(m => m.Result?.Pending is { Sent: true, Completed: false })) return;
        _history.Clear(); _pages.Clear();
        _executor.ResetConversation();
        _retryQuestion = null;
        QuestionBox.Text = ""; _statusKey = null; RefreshTexts();
        QuestionBox.Focus(FocusState.Programmatic);
    }
    async void Send_Click(object sender, RoutedEventArgs e) => await SendAsync();
    void Stop_Click(object sender, RoutedEventArgs e) => _request?.Cancel();

    async void Form_PreviewKeyDown(object sender, KeyRoutedEventArgs e)
    {
        // Enter sends the question; with Shift held down, the key is left to the text box.
        if (e.Key != VirtualKey.Enter || InputKeyboardSource.GetKeyStateForCurrentThread(VirtualKey.Shift)
            .HasFlag(CoreVirtualKeyStates.Down)) return;
        // Marking the key handled keeps the Enter from also reaching the text box.
        e.Handled = true;
        await SendAsync();
    }

    async Task SendAsync()
    {
        var question = QuestionBox.Text.Trim();
        if (_busy || question.Length == 0) return;
        // The token is copied now, because _request is disposed and set to null in finally.
        _request = new CancellationTokenSource(); var token = _request.Token; _busy = true; _statusKey = null;
        // A retry does not add a second user message. For example, "X" fails and is put back into
        // the box; on the next Send, _retryQuestion is "X" and the last message is still the
        // user's, so the history is sent again unchanged.
        if (_retryQuestion != question || _history.LastOrDefault()?.Role != "user")
            _history.Add(new("user", question));
        _retryQuestion = question;
        QuestionBox.Text = "";
        SetBusy(); Render();
        try
        {
            // The executor's context is gathered first, then the whole history is sent with the
            // server language code.
            var context = await _executor.ContextAsync(token);
            var reply = await _service.AskAsync(_history, _localization.ServerLanguageCode, context, token);
            // When the reply carries arguments, the executor runs them and the result's summary
            // becomes the message; otherwise the plain answer is used, or an empty string if both
            // are null.
            var result = reply.Arguments != null ? await _executor.ExecuteAsync(reply.Arguments, token) : null;
            // A Stop that arrives after execution still discards the reply and reports the send as
            // cancelled.
            token.ThrowIfCancellationRequested();
            if (_closed) return;
            _history.Add(new("assistant", result?.Summary ?? reply.Answer ?? "", result));
            // A successful send clears the retry, so the question is not put back into the box.
            _retryQuestion = null;
        }
        catch (OperationCanceledException) { _statusKey = token.IsCancellationRequested ? "cancelled" : "failed"; }
        catch (RootyException ex) { _statusKey = ex.Message; }
        catch (InvalidOperationException ex)
        {
            // The message is added both as the reply text and as a result summary, so it appears
            // in the conversation.
            _history.Add(new("assistant", ex.Message, new()
            {
                Summary = ex.Message
            }));
            _statusKey = "failed";
        }
        catch (Exception) { _statusKey = "failed"; }
        finally
        {
            _busy = false; _request.Dispose(); _request = null;
            // The question goes back into the box only if the send did not succeed and the user
            // has not typed anything new.
            if (_retryQuestion != null && string.IsNullOrEmpty(QuestionBox.Text))
                QuestionBox.Text = question;
            // After the owner closed, no controls are touched; focus returns only if the view is
            // still loaded.
            if (!_closed) { SetBusy(); RefreshTexts(); if (IsLoaded) QuestionBox.Focus(FocusState.Programmatic); }
        }
    }

    void SetBusy()
    {
        SendButton.IsEnabled = QuestionBox.IsEnabled = !_busy;
        // Uses the same rule as New_Click, so the button is never enabled when a click would do
        // nothing.
        NewButton.IsEnabled = !_busy && !_history.Any(m => m.Result?.Pending is { Sent: true, Completed: false });
        StopButton.IsEnabled = _busy;
        ThinkingRing.Visibility = _busy ? Visibility.Visible : Visibility.Collapsed;
        ThinkingRing.IsActive = _busy;
        StatusText.Text = _busy ? L("thinking") : _statusKey is null ? "" : L(_statusKey);
    }

    void Render()
    {
        MessagesPanel.Children.Clear();
        // The legal panel shows the legal basis of the latest message that has one.
        var legal = _history.LastOrDefault(m => m.Result?.LegalBasis.Length > 0)?.Result?.LegalBasis;
        LegalPanel.Visibility = string.IsNullOrEmpty(legal) ? Visibility.Collapsed : Visibility.Visible;
        LegalText.Text = string.IsNullOrEmpty(legal) ? "" : T("Правна основа во изворниот извештај: ", "Legal basis in the source report: ") + legal;
        if (_history.Count == 0)
        {
            MessagesPanel.Children.Add(new TextBlock
            {
                Text = L("welcome"), TextWrapping = TextWrapping.Wrap,
                IsTextSelectionEnabled = true, FontSize = 17, Margin = new Thickness(4, 10, 4, 10)
            });
            // An empty history shows only the welcome text.
            return;
        }
        foreach (var message in _history)
        {
            var user = message.Role == "user";
            var content = new StackPanel { Spacing = 6, MaxWidth = 760 };
            content.Children.Add(new TextBlock
            {
                Text = L(user ? "you" : "rooty"),
                FontSize = 12, Foreground = ThemePalette.Brush(this, "VelriMexMutedTextBrush")
            });
            content.Children.Add(new TextBlock
            {
                Text = message.Content, TextWrapping = TextWrapping.Wrap,
                IsTextSelectionEnabled = true, FontSize = 15
            });
            if (message.Result is { } result) RenderResult(content, result);
            // User messages are aligned right and assistant messages left, each with its own
            // background brush.
            MessagesPanel.Children.Add(new Border
            {
                Child = content, Padding = new Thickness(16, 12, 16, 12), CornerRadius = new CornerRadius(14),
                HorizontalAlignment = user ? HorizontalAlignment.Right : HorizontalAlignment.Left,
                Background = ThemePalette.Brush(this, user ? "VelriMexSubtleAccentBrush" : "VelriMexSurfaceRaisedBrush"),
                BorderBrush = ThemePalette.Brush(this, "VelriMexBorderBrush"), BorderThickness = new Thickness(1)
            });
        }
        // The scroll to the bottom is queued, so it runs after the rebuilt list is laid out and
        // ScrollableHeight covers the new messages.
        DispatcherQueue.TryEnqueue(() =>
        {
            if (IsLoaded) MessagesScroll.ChangeView(null, MessagesScroll.ScrollableHeight, null);
        });
    }
}
