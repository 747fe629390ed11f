/*
 * Lists and edits a building's governance records in a UI built entirely in code: a kind filter, a
 * record list and an editor panel. LoadAsync reads the records through the service and the
 * building's non-archived units, which supply leases and owners, and keeps the records in _all.
 * ApplyFilter then copies the matching ones into the collection the list shows. ShowRecord builds
 * the editor on a JSON copy of a record and registers each input in _fields under a key, so
 * FocusField can find it. Save writes the inputs back into that copy, stores it and reloads.
 * Correction requests wait in _pendingCorrection until a load has finished, then run against the
 * loaded records.
 */
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Text;
using Newtonsoft.Json;
using root;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Security.Cryptography;
using Windows.Storage.Pickers;

namespace BrileTra.Views;

/// <summary>
/// The building's governance acts (managed_object_governance through BuildingGovernanceService):
/// the mutual relations agreement (Art. 11), management contracts (Art. 22–24), lease contracts,
/// meetings and decisions, each with its clauses, participants with their signatures and
/// attachments. A saved record keeps its previous versions in the history table.
/// </summary>
public sealed class BuildingGovernanceView : UserControl
{
    /// <summary>
    /// The order here sets the order of the filter and kind choices. The codes are what records
    /// store in Kind.
    /// </summary>
    private static readonly string[] Kinds = { "mutual_contract", "management_contract", "lease_contract", "meeting", "decision" };
    /// <summary>
    /// Status codes. Only "final" and "archived" change behaviour in this view, through the
    /// correction lookups.
    /// </summary>
    private static readonly string[] Statuses = { "draft", "final", "archived" };

    private readonly LocalizationService _localization;
    private readonly RootGateway _gateway;
    private readonly User_Connection _connection;
    private readonly User _user;
    private readonly Managed_Object _building;
    private readonly Window _owner;
    /// <summary>
    /// When embedded, the title, the list column and the outer padding are dropped, leaving only
    /// header text, toolbar and editor.
    /// </summary>
    private readonly bool _embedded;
    private readonly BuildingGovernanceService _service;
    private readonly ObservableCollection<BuildingGovernanceRecord> _records = new();
    /// <summary>
    /// Maps a key to the input built for it: a record property name, a clause key, "signature_"
    /// plus a row position, or "signers". It is cleared and refilled on each ShowRecord.
    /// </summary>
    private readonly Dictionary<string, Control> _fields = new();
    /// <summary>
    /// Non-archived units of the building. The lease choice and the add-owners button read them.
    /// </summary>
    private List<BuildingUnitRecord> _units = new();

    private readonly TextBlock _title = new() { Style = (Style)Application.Current.Resources["SubtitleTextBlockStyle"] };
    private readonly TextBlock _legal = new() { TextWrapping = TextWrapping.Wrap, Opacity = 0.75 };
    private readonly ComboBox _kindFilter = new() { MinWidth = 220 };
    private readonly Button _newButton = new();
    private readonly Button _refreshButton = new();
    private readonly ListView _list = new() { SelectionMode = ListViewSelectionMode.Single, MinWidth = 260 };
    private readonly StackPanel _editor = new() { Spacing = 10 };
    private readonly TextBlock _status = new() { TextWrapping = TextWrapping.Wrap };
    private readonly ProgressRing _busy = new() { Width = 20, Height = 20 };

    /// <summary>
    /// The record the editor was built from, not the working copy. After a save it is the saved
    /// copy.
    /// </summary>
    private BuildingGovernanceRecord? _current;
    /// <summary>
    /// Set after the first successful load. It lets a correction request run at once and stops
    /// Loaded from reloading again.
    /// </summary>
    private bool _loaded;
    /// <summary>
    /// Guards LoadAsync and Save against overlapping work. The toolbar buttons are disabled while
    /// it is set.
    /// </summary>
    private bool _isBusy;
    /// <summary>
    /// A correction waiting for the records and units to be loaded. It runs once and is then
    /// cleared.
    /// </summary>
    private Func<Task>? _pendingCorrection;

    /// <summary>Raised after a record was saved.</summary>
    internal event Action? DataSaved;

    public BuildingGovernanceView(LocalizationService localization, RootGateway gateway, User_Connection connection, User user,
        Managed_Object building, Window owner, bool embedded = false)
    {
        _localization = localization; _gateway = gateway; _connection = connection; _user = user; _building = building; _owner = owner; _embedded = embedded;
        _service = new BuildingGovernanceService(gateway, connection);

        _list.ItemsSource = _records;
        // Selecting the record already shown does nothing, so when ShowRecord sets the selection
        // itself the editor is not rebuilt a second time.
        _list.SelectionChanged += (_, _) => { if (_list.SelectedItem is BuildingGovernanceRecord record && !ReferenceEquals(record, _current)) ShowRecord(record); };
        _kindFilter.SelectionChanged += (_, _) => ApplyFilter();
        // Under "All kinds" a new record starts as a management agreement.
        _newButton.Click += (_, _) => ShowRecord(NewRecord(FilterKind ?? "management_contract"));
        _refreshButton.Click += async (_, _) => await LoadAsync();

        var toolbar = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
        toolbar.Children.Add(_kindFilter); toolbar.Children.Add(_newButton); toolbar.Children.Add(_refreshButton); toolbar.Children.Add(_busy);
        var header = new StackPanel { Spacing = 6, Margin = new Thickness(0, 0, 0, 8) };
        if (!embedded) header.Children.Add(_title);
        header.Children.Add(_legal); header.Children.Add(toolbar); header.Children.Add(_status);

        var body = new Grid { ColumnSpacing = 16 };
        // A zero-width first column hides the list when embedded.
        body.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(embedded ? 0 : 300) });
        body.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        var listHost = new Border { Child = _list, BorderThickness = new Thickness(1), CornerRadius = new CornerRadius(8), Padding = new Thickness(4) };
        if (embedded) listHost.Visibility = Visibility.Collapsed;
        body.Children.Add(listHost);
        var scroller = new ScrollViewer { Content = _editor, Padding = new Thickness(0, 0, 12, 0) };
        Grid.SetColumn(scroller, 1);
        body.Children.Add(scroller);

        var root = new Grid { Padding = new Thickness(embedded ? 0 : 16) };
        root.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        root.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
        root.Children.Add(header);
        Grid.SetRow(body, 1);
        root.Children.Add(body);
        Content = root;

        RefreshLanguage();
        // Loaded can fire again when the control re-enters the visual tree; only the first time
        // triggers a load.
        Loaded += async (_, _) => { if (!_loaded) await LoadAsync(); };
    }

    /// <summary>
    /// The "All kinds" item carries an empty tag, which maps to null, meaning no filter.
    /// </summary>
    private string? FilterKind => (_kindFilter.SelectedItem as ComboBoxItem)?.Tag as string is { Length: > 0 } kind ? kind : null;

    public void RefreshLanguage()
    {
        _title.Text = T("Договори, состаноци и одлуки", "Contracts, meetings and decisions");
        _legal.Text = T("Закон за домување, чл. 11 (договор за заемни односи), 22–24 (договор за управување), 66 (закуп): потврдените записи влегуваат во проверката на недостатоци.",
            "Housing Law Art. 11 (mutual relations agreement), 22–24 (management agreement), 66 (lease): final records count in the deficiency check.");
        _newButton.Content = T("Нов запис", "New record");
        _refreshButton.Content = T("Освежи", "Refresh");
        // Keeps the chosen kind while the items are rebuilt in the new language. First always
        // finds a match, because the empty tag and every kind are added again.
        var selected = FilterKind ?? "";
        _kindFilter.Items.Clear();
        _kindFilter.Items.Add(new ComboBoxItem { Content = T("Сите видови", "All kinds"), Tag = "" });
        foreach (var kind in Kinds) _kindFilter.Items.Add(new ComboBoxItem { Content = KindText(kind), Tag = kind });
        _kindFilter.SelectedItem = _kindFilter.Items.OfType<ComboBoxItem>().First(item => (string)item.Tag == selected);
        // Rebuilds the editor from the source record so labels change language. Inputs not yet
        // saved are lost.
        if (_current is not null) ShowRecord(_current);
        else ShowEmpty();
    }

    /// <summary>
    /// From the deficiency list: opens the agreement named by the target (by id, by the lease it
    /// covers, or a new one of its kind) and focuses the field the deficiency is about.
    /// </summary>
    internal void RequestDeficiencyCorrection(BuildingCorrectionTarget target)
    {
        // Kept as a closure so that it can run after a load when the records are not there yet.
        _pendingCorrection = () =>
        {
            BuildingGovernanceRecord? record = null;
            // For a lease, RecordId names the lease. It opens the non-archived lease contract
            // covering that lease, or a new contract bound to it.
            if (target.Kind == "lease_contract" && target.RecordId > 0)
                record = _records.FirstOrDefault(r => r.Kind == "lease_contract" && r.LeaseID == target.RecordId && r.Status != "archived")
                         ?? NewRecord("lease_contract", leaseId: target.RecordId);
            else if (target.RecordId > 0)
                record = _records.FirstOrDefault(r => r.ID == target.RecordId);
            // With no match by ID, it takes a non-archived record of the target kind.
            // OrderByDescending on a bool puts final records before drafts; if none exists, a new
            // record of that kind is made.
            if (record is null && target.Kind.Length > 0)
                record = _records.Where(r => r.Kind == target.Kind && r.Status != "archived").OrderByDescending(r => r.Status == "final").FirstOrDefault()
                         ?? NewRecord(target.Kind);
            // Reached only when the target names neither a matching ID nor a kind.
            record ??= NewRecord("management_contract");
            ShowRecord(record);
            FocusField(target.Field);
            return Task.CompletedTask;
        };
        // Before the first load, LoadAsync runs the pending correction once records and units are
        // in.
        if (_loaded) _ = RunPendingAsync();
    }

    /// <summary>From the readiness list: a code naming an agreement kind opens that agreement.</summary>
    public void RequestCorrectionFocus(string code)
    {
        // An unknown code opens a management agreement and focuses its number.
        var kind = Kinds.Contains(code) ? code : "management_contract";
        RequestDeficiencyCorrection(new BuildingCorrectionTarget("governance", "Number", Kind: kind));
    }

    private async Task RunPendingAsync()
    {
        // Cleared before it runs, so the correction runs only once even if another load follows.
        var pending = _pendingCorrection;
        _pendingCorrection = null;
        if (pending is not null) await pending();
    }

    private async Task LoadAsync()
    {
        if (_isBusy) return;
        SetBusy(true);
        try
        {
            var records = await _service.LoadAsync(_building.ID);
            // Archived units are left out, so their leases and owners are not offered.
            _units = (await new BuildingUnitRegistryService(_gateway, _connection, _user).LoadAsync(_building.ID)).Units.Where(u => !u.IsArchived).ToList();
            // Stored before ApplyFilter, which reads from _all.
            _all = records;
            foreach (var record in records) record.StatusDisplay = StatusText(record.Status);
            ApplyFilter();
            _loaded = true;
            _status.Text = string.Format(CultureInfo.CurrentCulture, T("Записи: {0}", "Records: {0}"), records.Count);
            // Re-shows the record being edited with the freshly loaded data if it still exists. An
            // unsaved record with ID 0 keeps its editor.
            if (_current is { ID: > 0 } shown && records.FirstOrDefault(r => r.ID == shown.ID) is { } fresh) ShowRecord(fresh);
            // Runs after records and units are both loaded, because the correction looks records
            // up and may build the lease choice.
            await RunPendingAsync();
        }
        catch (Exception ex) { _status.Text = ex.Message; }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Every loaded record, unfiltered. The list shows only the subset ApplyFilter copies out.
    /// </summary>
    private List<BuildingGovernanceRecord> _all = new();

    private void ApplyFilter()
    {
        var kind = FilterKind;
        _records.Clear();
        foreach (var record in _all.Where(r => kind is null || r.Kind == kind)) _records.Add(record);
        // Only saved records are selected; a new record with ID 0 leaves the list unselected.
        _list.SelectedItem = _current is null ? null : _records.FirstOrDefault(r => r.ID == _current.ID && r.ID > 0);
    }

    /// <summary>
    /// An unsaved draft dated today and titled with its kind name. A lease contract created from a
    /// correction comes already bound to that lease.
    /// </summary>
    private BuildingGovernanceRecord NewRecord(string kind, int? leaseId = null) => new()
    {
        ObjectID = _building.ID, Kind = kind, Status = "draft", Date = DateTime.Today, LeaseID = leaseId,
        Number = "", Title = KindText(kind)
    };

    private void ShowEmpty()
    {
        _editor.Children.Clear();
        _fields.Clear();
        _editor.Children.Add(new TextBlock { Text = T("Изберете запис или внесете нов.", "Select a record or add a new one."), Opacity = 0.7 });
    }

    /// <summary>Builds the editor for a working copy of the record; nothing changes until Save.</summary>
    private void ShowRecord(BuildingGovernanceRecord source)
    {
        // A deep copy through JSON keeps the listed record untouched until Save. ID, Version and
        // Status are then copied directly, so the copy has them whatever the serializer writes.
        var record = JsonConvert.DeserializeObject<BuildingGovernanceRecord>(JsonConvert.SerializeObject(source))!;
        record.ID = source.ID; record.Version = source.Version; record.Status = source.Status;
        _current = source;
        _editor.Children.Clear();
        _fields.Clear();

        _editor.Children.Add(new TextBlock
        {
            Text = record.ID > 0 ? $"{KindText(record.Kind)} · v{record.Version}" : T("Нов запис", "New record") + " · " + KindText(record.Kind),
            FontWeight = FontWeights.SemiBold
        });
        var kindBox = Choice("Kind", T("Вид", "Kind"), Kinds.Select(k => (k, KindText(k))), record.Kind);
        // The kind is fixed once a record has been saved.
        kindBox.IsEnabled = record.ID == 0;
        var numberBox = Text("Number", T("Број", "Number"), record.Number);
        var titleBox = Text("Title", T("Наслов", "Title"), record.Title);
        var statusBox = Choice("Status", T("Статус", "Status"), Statuses.Select(s => (s, StatusText(s))), record.Status);
        var dateBox = Date("Date", T("Датум", "Date"), record.Date);
        var startBox = Date("StartDate", T("Важи од", "Valid from"), record.StartDate);
        var endBox = Date("EndDate", T("Важи до", "Valid until"), record.EndDate);
        var placeBox = Text("Place", T("Место", "Place"), record.Place);
        var chairBox = Text("Chair", T("Претседавач", "Chair"), record.Chair);
        var recorderBox = Text("Recorder", T("Записничар", "Recorder"), record.Recorder);
        var referenceBox = Text("DocumentReference", T("Архивски број / документ", "Archive number / document"), record.DocumentReference);
        var outcomeBox = Choice("Outcome", T("Исход", "Outcome"),
            new[] { ("", T("Не е одлучено", "Not decided")), ("accepted", T("Усвоена", "Accepted")), ("rejected", T("Одбиена", "Rejected")) }, record.Outcome);
        // Outcome shows only for meetings and decisions, and the lease choice only for lease
        // contracts. Save still writes whatever the hidden boxes hold.
        outcomeBox.Visibility = record.Kind is "decision" or "meeting" ? Visibility.Visible : Visibility.Collapsed;
        var leases = _units.SelectMany(u => u.Leases.Where(l => !l.IsArchived).Select(l => (u, l))).ToList();
        // Options are keyed by the lease ID as an invariant string, with "" meaning no lease. Save
        // parses that back into LeaseID.
        var leaseBox = Choice("LeaseID", T("Закуп", "Lease"),
            new[] { ("", T("Без закуп", "No lease")) }.Concat(leases.Select(x => (x.l.ID.ToString(CultureInfo.InvariantCulture), $"{x.u.UnitNumber} · {x.l.ContractNumber}"))),
            record.LeaseID?.ToString(CultureInfo.InvariantCulture) ?? "");
        leaseBox.Visibility = record.Kind == "lease_contract" ? Visibility.Visible : Visibility.Collapsed;

        _editor.Children.Add(Row(kindBox, statusBox));
        _editor.Children.Add(Row(numberBox, titleBox));
        _editor.Children.Add(Row(dateBox, startBox, endBox));
        _editor.Children.Add(Row(placeBox, referenceBox));
        _editor.Children.Add(Row(chairBox, recorderBox));
        _editor.Children.Add(Row(outcomeBox, leaseBox));

        _editor.Children.Add(Heading(T("Одредби", "Clauses")));
        var clauseBoxes = new Dictionary<string, TextBox>();
        // The service supplies the clause keys for the kind. Save rebuilds Clauses from these
        // boxes only, so stored values under other keys are dropped.
        foreach (var key in BuildingGovernanceService.ClauseKeys(record.Kind))
        {
            var box = Text(key, ClauseText(key), record.Clauses.TryGetValue(key, out var value) ? value : "");
            box.AcceptsReturn = true; box.TextWrapping = TextWrapping.Wrap;
            clauseBoxes[key] = box;
            _editor.Children.Add(box);
        }

        _editor.Children.Add(Heading(T("Учесници и потписници", "Participants and signatories")));
        var participantsPanel = new StackPanel { Spacing = 6 };
        _editor.Children.Add(participantsPanel);
        var participantRows = new List<(GovernanceParticipant Participant, CheckBox Present, CalendarDatePicker Signed, TextBox Signature)>();
        void AddParticipantRow(GovernanceParticipant participant)
        {
            // The signature field key uses the row's position when the row was added.
            var index = participantRows.Count;
            // The share is shown only when it is positive, with two decimals.
            var present = new CheckBox { Content = participant.Name + (participant.Share > 0 ? $" · {participant.Share:N2} %" : ""), IsChecked = participant.Present, MinWidth = 240 };
            var signed = new CalendarDatePicker { PlaceholderText = T("Потпишано на", "Signed on"), Date = participant.SignedDate };
            var signature = new TextBox { PlaceholderText = T("Доказ за потпис", "Signature evidence"), Text = participant.SignatureReference, MinWidth = 200 };
            var remove = new Button { Content = "✕" };
            var row = Row(present, signed, signature, remove);
            // Removal matches by participant reference, so only this row's entry is dropped.
            remove.Click += (_, _) => { participantsPanel.Children.Remove(row); participantRows.RemoveAll(x => ReferenceEquals(x.Participant, participant)); };
            _fields["signature_" + index] = signature;
            participantRows.Add((participant, present, signed, signature));
            participantsPanel.Children.Add(row);
        }
        foreach (var participant in record.Participants) AddParticipantRow(participant);
        var addOwners = new Button { Content = T("Додај сопственици од регистарот", "Add owners from the registry") };
        addOwners.Click += (_, _) =>
        {
            // Walks the owner parties of every non-archived unit. Owners whose PartyID is already
            // a participant are skipped, so pressing the button twice adds nobody new.
            foreach (var (unit, owner) in _units.SelectMany(u => u.Parties.Where(p => !p.IsArchived && p.Role == BuildingUnitPartyRoles.Owner).Select(p => (u, p))))
                if (participantRows.All(x => x.Participant.PartyID != owner.ID))
                    AddParticipantRow(new GovernanceParticipant
                    {
                        PartyID = owner.ID, Name = $"{owner.DisplayName} ({unit.UnitNumber})",
                        Share = Math.Round((unit.OwnershipShare ?? 0m) * (owner.SharePercent ?? 100m) / 100m, 4), Present = true, Capacity = "owner"
                    });
        };
        var otherName = new TextBox { PlaceholderText = T("Друг учесник (име)", "Other participant (name)"), MinWidth = 240 };
        var addOther = new Button { Content = T("Додај", "Add") };
        addOther.Click += (_, _) =>
        {
            if (string.IsNullOrWhiteSpace(otherName.Text)) return;
            AddParticipantRow(new GovernanceParticipant { Name = otherName.Text.Trim(), Present = true, Capacity = "other" });
            otherName.Text = "";
        };
        // A deficiency about signers focuses the button that adds owners.
        _fields["signers"] = addOwners;
        _editor.Children.Add(Row(addOwners, otherName, addOther));

        _editor.Children.Add(Heading(T("Прилози", "Attachments")));
        // The working list of attachments. Removals and additions reach the record only on Save.
        var attachments = record.Attachments.ToList();
        var attachmentList = new StackPanel { Spacing = 4 };
        void RenderAttachments()
        {
            attachmentList.Children.Clear();
            foreach (var attachment in attachments.ToList())
            {
                var remove = new Button { Content = "✕" };
                remove.Click += (_, _) => { attachments.Remove(attachment); RenderAttachments(); };
                attachmentList.Children.Add(Row(new TextBlock { Text = attachment.Name, VerticalAlignment = VerticalAlignment.Center }, remove));
            }
        }
        RenderAttachments();
        var attach = new Button { Content = T("Приложи датотека", "Attach file") };
        attach.Click += async (_, _) =>
        {
            try
            {
                var picker = new FileOpenPicker { SuggestedStartLocation = PickerLocationId.DocumentsLibrary };
                foreach (var extension in new[] { ".pdf", ".jpg", ".jpeg", ".png" }) picker.FileTypeFilter.Add(extension);
                WinRT.Interop.InitializeWithWindow.Initialize(picker, WinRT.Interop.WindowNative.GetWindowHandle(_owner));
                var file = await picker.PickSingleFileAsync();
                if (file is null) return;
                // The whole file is read into memory. The record keeps its SHA-256 as hex and its
                // content as Base64.
                var bytes = File.ReadAllBytes(file.Path);
                attachments.Add(new GovernanceAttachment { Name = file.Name, Sha256 = Convert.ToHexString(SHA256.HashData(bytes)), ContentBase64 = Convert.ToBase64String(bytes) });
                RenderAttachments();
            }
            catch (Exception ex) { _status.Text = ex.Message; }
        };
        _editor.Children.Add(attachmentList);
        _editor.Children.Add(attach);

        var save = new Button { Content = T("Зачувај", "Save"), Style = (Style)Application.Current.Resources["AccentButtonStyle"] };
        var history = new Button { Content = T("Историја", "History"), IsEnabled = record.ID > 0 };
        _editor.Children.Add(Row(save, history));

        save.Click += async (_, _) =>
        {
            if (_isBusy) return;
            // Every input is copied into the working copy only at this point.
            record.Kind = Selected(kindBox) ?? record.Kind;
            // No status selected falls back to a draft.
            record.Status = Selected(statusBox) ?? "draft";
            record.Number = numberBox.Text.Trim();
            record.Title = titleBox.Text.Trim();
            record.Date = dateBox.Date?.Date; record.StartDate = startBox.Date?.Date; record.EndDate = endBox.Date?.Date;
            record.Place = placeBox.Text.Trim(); record.Chair = chairBox.Text.Trim(); record.Recorder = recorderBox.Text.Trim();
            record.DocumentReference = referenceBox.Text.Trim();
            record.Outcome = Selected(outcomeBox) ?? "";
            // The "No lease" option, an empty tag, fails to parse and gives null.
            record.LeaseID = int.TryParse(Selected(leaseBox), NumberStyles.Integer, CultureInfo.InvariantCulture, out var leaseId) ? leaseId : null;
            record.Clauses = clauseBoxes.ToDictionary(x => x.Key, x => x.Value.Text.Trim());
            // Writes each row's presence, date and signature evidence into its participant object.
            // Removed rows are left out of the list.
            record.Participants = participantRows.Select(x =>
            {
                x.Participant.Present = x.Present.IsChecked == true;
                x.Participant.SignedDate = x.Signed.Date?.Date;
                x.Participant.SignatureReference = x.Signature.Text.Trim();
                return x.Participant;
            }).ToList();
            // Participants added by name carry a share of 0, so only present owners add to
            // PresentShare.
            record.PresentShare = record.Participants.Where(p => p.Present).Sum(p => p.Share);
            record.Attachments = attachments;
            SetBusy(true);
            try
            {
                await _service.SaveAsync(record);
                _status.Text = T("Записот е зачуван.", "The record was saved.");
                // The saved copy becomes the shown record. When it carries a positive ID,
                // LoadAsync re-shows the fresh row for it.
                _current = record;
                DataSaved?.Invoke();
            }
            catch (Exception ex) { _status.Text = ex.Message; SetBusy(false); return; }
            // Busy is cleared first because LoadAsync returns at once while busy.
            SetBusy(false);
            await LoadAsync();
        };
        history.Click += async (_, _) =>
        {
            try
            {
                var versions = await _service.HistoryAsync(_building.ID, record.ID);
                var panel = new StackPanel { Spacing = 4 };
                foreach (var version in versions) panel.Children.Add(new TextBlock { Text = $"v{version.Version} · {StatusText(version.Status)} · {version.Number} — {version.Title}" });
                if (versions.Count == 0) panel.Children.Add(new TextBlock { Text = T("Нема претходни верзии.", "No earlier versions.") });
                await new ContentDialog { XamlRoot = XamlRoot, Title = T("Историја", "History"), Content = panel, CloseButtonText = T("Затвори", "Close") }.ShowAsync();
            }
            catch (Exception ex) { _status.Text = ex.Message; }
        };
        // For an unsaved record, choosing another kind rebuilds the editor on a fresh record of
        // that kind, so inputs already typed are lost. A saved record's kind box is disabled.
        kindBox.SelectionChanged += (_, _) =>
        {
            if (record.ID != 0 || Selected(kindBox) is not { } kind || kind == record.Kind) return;
            ShowRecord(NewRecord(kind));
        };
        // Keeps the list selection in line with the editor. An unsaved record clears it.
        _list.SelectedItem = _records.FirstOrDefault(r => r.ID == source.ID && r.ID > 0);
    }

    /// <summary>Focuses the editor field a deficiency names: a property, a clause key or a signature row.</summary>
    private void FocusField(string field)
    {
        // Maps deficiency field names to editor keys. "evidence" goes to Place when a date is
        // already set and to Date otherwise, and any other name is used as the key itself.
        var key = field switch
        {
            "" or "number" or "Number" => "Number",
            "evidence" => _fields.TryGetValue("Date", out var date) && date is CalendarDatePicker { Date: not null } ? "Place" : "Date",
            "period" => "EndDate",
            "notary" => "notary",
            _ => field
        };
        // A key with no registered control falls back to the number field.
        if (_fields.TryGetValue(key, out var control)) HousingCorrectionFocus.Focus(control);
        else if (_fields.TryGetValue("Number", out var number)) HousingCorrectionFocus.Focus(number);
    }

    private TextBox Text(string key, string header, string value)
    {
        // Registers the box under its key, replacing any control registered earlier with the same
        // key.
        var box = new TextBox { Header = header, Text = value ?? "", MinWidth = 220 };
        _fields[key] = box;
        return box;
    }

    private CalendarDatePicker Date(string key, string header, DateTime? value)
    {
        var box = new CalendarDatePicker { Header = header, Date = value, MinWidth = 170 };
        _fields[key] = box;
        return box;
    }

    private ComboBox Choice(string key, string header, IEnumerable<(string Code, string Label)> options, string selected)
    {
        var box = new ComboBox { Header = header, MinWidth = 220 };
        foreach (var (code, label) in options) box.Items.Add(new ComboBoxItem { Content = label, Tag = code });
        // An unmatched or null selected code falls back to the first option.
        box.SelectedItem = box.Items.OfType<ComboBoxItem>().FirstOrDefault(item => (string)item.Tag == (selected ?? "")) ?? box.Items.FirstOrDefault();
        _fields[key] = box;
        return box;
    }

    private static string? Selected(ComboBox box) => (box.SelectedItem as ComboBoxItem)?.Tag as string;

    private static StackPanel Row(params FrameworkElement[] children)
    {
        var row = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 12 };
        foreach (var child in children) row.Children.Add(child);
        return row;
    }

    private static TextBlock Heading(string text) => new() { Text = text, FontWeight = FontWeights.SemiBold, Margin = new Thickness(0, 8, 0, 0) };

    /// <summary>
    /// Save is not disabled here; its handler checks _isBusy instead.
    /// </summary>
    private void SetBusy(bool busy)
    {
        _isBusy = busy;
        _busy.IsActive = busy;
        _newButton.IsEnabled = _refreshButton.IsEnabled = !busy;
    }

    private string KindText(string kind) => kind switch
    {
        "mutual_contract" => T("Договор за заемни односи", "Mutual relations agreement"),
        "management_contract" => T("Договор за управување", "Management agreement"),
        "lease_contract" => T("Договор за закуп", "Lease contract"),
        "meeting" => T("Состанок", "Meeting"),
        "decision" => T("Одлука", "Decision"),
        _ => kind
    };

    private string StatusText(string status) => status switch
    {
        "draft" => T("Нацрт", "Draft"),
        "final" => T("Потврден", "Final"),
        "archived" => T("Архивиран", "Archived"),
        _ => status
    };

    /// <summary>
    /// Keys such as "article11_3" show the text after the 10-character prefix, giving "Article 11,
    /// item 3".
    /// </summary>
    private string ClauseText(string key) => key switch
    {
        "parties" => T("Страни", "Parties"),
        "building" => T("Зграда", "Building"),
        "services" => T("Услуги", "Services"),
        "fee_and_due" => T("Надомест и рок на плаќање", "Fee and due date"),
        "rights" => T("Права и обврски", "Rights and obligations"),
        "termination" => T("Раскинување", "Termination"),
        "mutual_document" => T("Договор за заемни односи", "Mutual relations agreement"),
        "premises" => T("Простор", "Premises"),
        "rent_and_due" => T("Закупнина и рок", "Rent and due date"),
        "costs" => T("Трошоци", "Costs"),
        "use_and_maintenance" => T("Користење и одржување", "Use and maintenance"),
        "notary" => T("Нотарска заверка", "Notarization"),
        "agenda" => T("Дневен ред", "Agenda"),
        "minutes" => T("Записник", "Minutes"),
        "invitation_delivery" => T("Доставена покана", "Invitation delivery"),
        "proposal" => T("Предлог", "Proposal"),
        "reason" => T("Образложение", "Reason"),
        "implementation" => T("Спроведување", "Implementation"),
        "deadline" => T("Рок", "Deadline"),
        _ when key.StartsWith("article11_", StringComparison.Ordinal) => T("Член 11, точка ", "Article 11, item ") + key[10..],
        _ => key
    };

    private string T(string mk, string en) => _localization.Translate(mk, en);
}
