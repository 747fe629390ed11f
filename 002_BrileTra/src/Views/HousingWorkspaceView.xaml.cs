/*
 * Rearranges settings editors that are already built into grouped layouts, and builds a bank
 * ledger editor for one building. ArrangeSettings finds a panel's field controls by their string
 * Tag. It either cuts the panel down to the fields of one inline correction target, or rebuilds it
 * into titled groups and keeps the recurring section at the end. ArrangeRecurringSettings lays out
 * recurring-item fields the same way. BuildLedger collects receipt, payout and reversal input into
 * one JSON object, fills it from the controls through Read before each save, sends the chosen
 * command through the gateway and then reloads.
 */
namespace BrileTra.Views
{
    public sealed partial class HousingWorkspaceView : Microsoft.UI.Xaml.Controls.UserControl
    {
        /// <summary>
        /// Expects the panel's children to exist already, each field tagged with its key, and
        /// recurringStart to be the index where the recurring-item controls begin.
        /// </summary>
        private void ArrangeSettings(Microsoft.UI.Xaml.Controls.StackPanel panel, int recurringStart)
        {
            // In inline mode only the fields tied to the correction target stay on screen,
            // followed by the save button.
            if (_inline && _inlineTarget is { } target)
            {
                // Some targets edit several fields together, for example "license" shows number,
                // validity and reference; any other target shows just the field of that name.
                var keys = target.Field switch
                {
                    "license" => new[] { "manager_license_number", "manager_license_until", "manager_license_reference" },
                    "privacy" => new[] { "retention_years", "data_basis" },
                    "payment_due_days" => new[] { "payment_due_days", "payment_due_clause" },
                    _ => new[] { target.Field }
                };
                // Keys with no entry in _correctionFields are skipped, so a target with no
                // matching field leaves only the save button.
                var controls = keys.Where(_correctionFields.ContainsKey).Select(key => _correctionFields[key]).ToList();
                // The last button is taken as the save button, and it is captured before the panel
                // is cleared.
                var save = panel.Children.OfType<Microsoft.UI.Xaml.Controls.Button>().LastOrDefault();
                // An element can belong to only one panel at a time, so each control is detached
                // from its current parent before it is added here.
                foreach (var field in controls)
                    if (field.Parent is Microsoft.UI.Xaml.Controls.Panel current) current.Children.Remove(field);
                panel.Children.Clear();
                foreach (var field in controls) panel.Children.Add(field);
                if (save != null) panel.Children.Add(save);
                return;
            }
            // ToDictionary throws if two children share a tag, and each fields[...] lookup below
            // throws if its key is absent, so every named key must be present exactly once.
            var fields = panel.Children.OfType<Microsoft.UI.Xaml.FrameworkElement>()
                .Where(field => field.Tag is string).ToDictionary(field => (string)field.Tag!);
            // Children from recurringStart onward are saved before clearing and appended unchanged
            // after the groups.
            var tail = panel.Children.Skip(recurringStart).ToList();
            panel.Children.Clear();
            panel.MaxWidth = 1160;
            panel.Spacing = 16;
            Heading(panel, "Подесувања на зградата", "Building settings");
            var agreementBox = new Microsoft.UI.Xaml.Controls.StackPanel { Spacing = 8 };
            var contracts = (Microsoft.UI.Xaml.Controls.ComboBox)fields["management_contract_id"];
            // Only enabled items whose Tag converts to a positive integer count as selectable
            // agreements. An item tagged 0 or a disabled item brings up the "no final agreement"
            // hint.
            Detail(agreementBox, !contracts.Items.OfType<Microsoft.UI.Xaml.Controls.ComboBoxItem>().Any(x => x.IsEnabled && System.Convert.ToInt32(x.Tag) > 0)
                ? T("Нема потврден договор за управување. Внесете го и потврдете го во „Договори, собири и одлуки“, па изберете го тука.", "No final management agreement. Enter and finalize it in Agreements, meetings and decisions, then select it here.")
                : T("Изберете потврден договор за оваа зграда.", "Select a final agreement for this building."));
            var agreementButtons = new Microsoft.UI.Xaml.Controls.StackPanel { Orientation = Microsoft.UI.Xaml.Controls.Orientation.Horizontal, Spacing = 8 };
            agreementBox.Children.Add(agreementButtons);
            Button(agreementButtons, "Освежи договори", "Refresh agreements", refreshAgreements);
            Button(agreementButtons, "Внеси / уреди договор", "Add / edit agreement", addAgreement);
            // Fetches the building_update data again and replaces the contract combo's options
            // with its agreement_choices; both buttons and the contract editor call it.
            async System.Threading.Tasks.Task refreshAgreements()
            {
                var data = await _gateway.HousingAsync(_connection, "building_update", _building.ID);
                SetCodeOptions((Microsoft.UI.Xaml.Controls.ComboBox)fields["management_contract_id"], A(data, "agreement_choices"), true);
            }
            // Appends a contract editor to the settings panel, bound to a new JObject with id 0
            // and version 1, and sets valid_from to the first day of the current month (a date in
            // mid-month becomes the first of that month).
            async System.Threading.Tasks.Task addAgreement()
            {
                var data = await _gateway.HousingAsync(_connection, "building_update", _building.ID);
                var today = DateTime.Today;
                var edit = new Newtonsoft.Json.Linq.JObject
                {
                    ["managed_object_id"] = _building.ID, ["id"] = 0, ["contract_kind"] = "management",
                    ["version"] = 1, ["valid_from"] = new DateTime(today.Year, today.Month, 1)
                };
                Codes(panel, edit, "contract_kind", "Врста", "Kind", new[] { ("management", "Договор за управување", "Management agreement") });
                Codes(panel, edit, "review_period", "Преиспитување", "Review period", new[] { ("yearly", "Годишно", "Yearly"), ("five_years", "Во рок од 5 години", "Within five years"), ("one_year_then_five", "Во 1 година, потоа во рок од 5", "In one year, then within five") });
                Number(panel, edit, "review_days_before_expiry", "Дена до истек", "Days before expiry", 365M);
                Codes(panel, edit, "expiry_kind", "Важност", "Validity", new[] { ("definite", "На определено време", "Definite"), ("indefinite", "На неопределено време", "Indefinite") });
                Text(panel, edit, "normative_basis", "Правна основа / автоматско продолжување", "Legal basis / automatic continuation", true);
                Text(panel, edit, "attachment_path", "Внесен договор", "Entered agreement", true);
                Codes(panel, edit, "attachment_media_type", "Тип на привезок", "Attachment type", new[] { ("", "Нема / исходен текст", "None / source text"), ("image/jpeg", "JPG", "JPG"), ("image/jpg", "JPG", "JPG"), ("image/png", "PNG", "PNG"), ("image/gif", "GIF", "GIF"), ("image/webp", "WebP", "WebP"), ("application/pdf", "PDF", "PDF") });
                // A hint is shown when the fetched data holds at most one agreement choice.
                if (A(data, "agreement_choices").Count <= 1)
                    Detail(panel, T("Нема внесен договор. Внесете го тука, па потоа изберете го во Подесувањата.", "No entered agreement. Enter it here, then select it in Settings."));
                Button(panel, "Внеси договор", "Enter agreement", async () =>
                {
                    // Read copies the current control values into edit before anything is checked
                    // or sent.
                    Read();
                    // When edit holds a management_start value, it replaces the default
                    // valid_from.
                    if (edit.Value<string>("management_start") != null)
                        edit["valid_from"] = Dt(edit, "management_start");
                    // After saving, the agreement options are refreshed and the whole view is
                    // reloaded, so the new contract can be selected.
                    await _gateway.HousingAsync(_connection, "contract_save", _building.ID, edit);
                    await refreshAgreements();
                    await Load();
                });
                // The options are also refreshed as soon as the editor opens.
                await refreshAgreements();
            }
            // The number paired with each field is passed to SettingsRow as its width; -1 is used
            // for fields without a fixed size.
            panel.Children.Add(SettingsGroup("Издавач на фактура", "Invoice issuer",
                SettingsRow((fields["issuer_name"],-1), (fields["issuer_address"],-1), (fields["issuer_tax_number"],220))));
            panel.Children.Add(SettingsGroup("Договор и рок за плаќање", "Agreement and payment term",
                SettingsRow((fields["management_contract_id"],-1)),
                agreementBox,
                SettingsRow((fields["payment_due_days"],200),(fields["payment_due_clause"],-1))));

            panel.Children.Add(SettingsGroup("Податоци за зградата", "Building details",
                SettingsRow((fields["construction_year"],220),(fields["construction_kind"],-1)),
                SettingsRow((fields["reconstruction_kind"],220),(fields["reconstruction_year"],200),(fields["reconstruction_reference"],-1))));

            panel.Children.Add(SettingsGroup("Резервен фонд", "Reserve fund",
                SettingsRow((fields["reserve_rate"],330)),
                SettingsRow((fields["reserve_decision_id"],-1),(fields["reserve_plan_id"],-1))));
            panel.Children.Add(SettingsGroup("Лиценца на управителот", "Manager license",
                SettingsRow((fields["manager_license_number"],230),(fields["manager_license_until"],210),(fields["manager_license_reference"],-1))));
            panel.Children.Add(SettingsGroup("Чување и заштита на податоци", "Data retention and privacy",
                SettingsRow((fields["retention_years"],220),(fields["data_basis"],-1))));
            // The recurring section saved earlier goes back at the bottom, in its original order.
            foreach (var child in tail) panel.Children.Add(child);
        }
        /// <summary>
        /// Rebuilds a recurring-item editor as four rows of paired fields. Every button is kept, in
        /// its original order, after the rows; other children not named here are dropped. Each
        /// named key must exist, or F throws.
        /// </summary>
        private void ArrangeRecurringSettings(Microsoft.UI.Xaml.Controls.StackPanel panel)
        {
            var fields = panel.Children.OfType<Microsoft.UI.Xaml.FrameworkElement>()
                .Where(field => field.Tag is string).ToDictionary(field => (string)field.Tag!);
            Microsoft.UI.Xaml.FrameworkElement F(string key) => fields[key];
            var save = panel.Children.OfType<Microsoft.UI.Xaml.Controls.Button>().ToList();
            panel.Children.Clear();
            panel.Spacing = 12;
            panel.Children.Add(SettingsRow((F("name"), -1), (F("amount"), 260)));
            panel.Children.Add(SettingsRow((F("standard_item_id"), -1), (F("fund_kind"), -1)));
            panel.Children.Add(SettingsRow((F("allocation_method"), -1), (F("entrance_id"), -1)));
            panel.Children.Add(SettingsRow((F("agreement_id"), -1), (F("agreement_clause"), -1)));
            foreach (var button in save) panel.Children.Add(button);
        }
        /// <summary>
        /// Builds one form for four ledger actions. The selected action decides which inputs the
        /// server uses, and every input is written into the shared data object.
        /// </summary>
        private void BuildLedger()
        {
            var panel = ScrollEditor();
            Heading(panel, "Уплати и исплати по фонд", "Receipts and payouts by fund");
            // request_id gets a fresh GUID here and again only after a successful save, so a retry
            // after a failed save sends the same id.
            var data = new Newtonsoft.Json.Linq.JObject { ["date"] = System.DateTime.Today, ["fund_kind"] = "regular", ["request_id"] = System.Guid.NewGuid().ToString() };
            var action = new Microsoft.UI.Xaml.Controls.ComboBox { Header = T("Постапка", "Action") };
            foreach (var item in new[] { ("payment", "Уплата по фактура", "Invoice receipt"), ("payout", "Исплата по влезен документ", "Incoming document payout"), ("reverse_payment", "Сторнирање уплата", "Reverse receipt"), ("reverse_payout", "Сторнирање исплата", "Reverse payout") })
                action.Items.Add(new Microsoft.UI.Xaml.Controls.ComboBoxItem { Content = T(item.Item2, item.Item3), Tag = item.Item1 });
            // The action combo and, further down, the ledger combo are also kept in fields so that
            // other members of the class can reach them.
            _correctionLedgerAction = action;
            action.SelectedIndex = 0;
            panel.Children.Add(action);
            DateBox(panel, data, "date", "Датум на банкарската промена", "Bank transaction date");
            Number(panel, data, "amount", "Износ MKD", "Amount MKD", 0);
            Codes(panel, data, "fund_kind", "Сметка / фонд", "Account / fund", new[] { ("regular", "Редовна сметка", "Regular account"), ("reserve", "Резервна сметка", "Reserve account") });
            Text(panel, data, "reference", "Единствена банкарска референца", "Unique bank transaction reference");
            Number(panel, data, "statement_number", "Број на извод", "Statement number", 0);
            var invoiceChoice = new Microsoft.UI.Xaml.Controls.ComboBox { Header = T("Фактура за уплатата", "Invoice for receipt"), HorizontalAlignment = Microsoft.UI.Xaml.HorizontalAlignment.Stretch };
            panel.Children.Add(invoiceChoice);
            // Only issued invoice snapshots are offered, and each item's Tag carries the
            // invoice_uid sent with the receipt.
            foreach (var x in Rows("snapshots").Where(x => S(x, "status") == "issued"))
                invoiceChoice.Items.Add(new Microsoft.UI.Xaml.Controls.ComboBoxItem { Content = $"{T("Фактура", "Invoice")} {I(x, "number")} · {Dt(x, "period_from"):MM/yyyy} · {T("Дел", "Unit")} {S(x, "unit_number")} · {S(x, "recipient_name")}", Tag = I(x, "invoice_uid") });
            // This reader runs during Read; with no invoice selected it writes 0 to invoice_uid.
            _readers.Add(() => data["invoice_uid"] = System.Convert.ToInt32((invoiceChoice.SelectedItem as Microsoft.UI.Xaml.Controls.ComboBoxItem)?.Tag ?? 0));
            Lookup(panel, data, "document_id", "Влезен документ за исплатата", "Source document for payout", "managed_object_incoming_documents", x => S(x, "status") == "active");
            Text(panel, data, "purpose", "Намена на исплатата", "Payout purpose");
            Codes(panel, data, "reserve_purpose", "Законска намена на резервниот фонд", "Statutory reserve purpose", new[] { ("planned_maintenance", "Одржување според план", "Planned maintenance"), ("urgent_maintenance", "Нужно одржување", "Urgent maintenance") });
            Lookup(panel, data, "decision_id", "Усвоена одлука", "Accepted decision", "managed_object_governance", x => S(x, "kind") == "decision" && S(x, "status") == "final");
            Lookup(panel, data, "plan_id", "Потврден план за одржување", "Final maintenance plan", "housing_records", x => S(x, "kind") == "maintenance_plan" && S(x, "status") == "final");
            Text(panel, data, "legal_evidence", "Доказ за законската намена", "Statutory purpose evidence", true);
            Text(panel, data, "note", "Забелешка", "Note", true);
            var ledgerChoice = new Microsoft.UI.Xaml.Controls.ComboBox { Header = T("Запис за сторнирање", "Record to reverse"), HorizontalAlignment = Microsoft.UI.Xaml.HorizontalAlignment.Stretch };
            _correctionLedgerChoice = ledgerChoice;
            panel.Children.Add(ledgerChoice);
            Text(panel, data, "reason", "Причина за сторнирање", "Reversal reason", true);
            Button(panel, "Превчитај уплати и исплати", "Load receipts and payouts", async () =>
            {
                // Reloads the reversible records: the list is cleared, then non-archived payments
                // and payouts are added, each tagged with a (kind, id) tuple used by the save
                // handler.
                var ledger = await _gateway.HousingAsync(_connection, "ledger", _building.ID); ledgerChoice.Items.Clear();
                foreach (var kind in new[] { "payments", "payouts" })
                    foreach (var x in A(ledger, kind).OfType<Newtonsoft.Json.Linq.JObject>().Where(x => I(x, "archived") == 0))
                        ledgerChoice.Items.Add(new Microsoft.UI.Xaml.Controls.ComboBoxItem { Content = $"{(kind == "payments" ? T("Уплата", "Receipt") : T("Исплата", "Payout"))} · {S(x, "date")} · {D(x, "amount"):N2} · {S(x, "payment_reference")}{S(x, "document_number")}", Tag = (kind, I(x, "id")) });
            });
            Button(panel, "Зачувај банкарска промена", "Save bank transaction", async () =>
            {
                Read();
                // With no action selected, the command falls back to "payment".
                var command = System.Convert.ToString((action.SelectedItem as Microsoft.UI.Xaml.Controls.ComboBoxItem)?.Tag) ?? "payment";
                if (command.StartsWith("reverse_"))
                {
                    // A reversal needs a loaded and selected ledger record; otherwise the save
                    // stops with a message before anything is sent.
                    if (ledgerChoice.SelectedItem is not Microsoft.UI.Xaml.Controls.ComboBoxItem selected || selected.Tag is not ValueTuple<string, int> target)
                        throw new System.InvalidOperationException(T("Изберете запис за сторнирање.", "Select a record to reverse."));
                    // The action must match the record kind; for example, reverse_payment on a
                    // "payouts" record compares true with false and throws.
                    if ((command == "reverse_payment") != (target.Item1 == "payments")) throw new System.InvalidOperationException(T("Изберете соодветна постапка за избраниот запис.", "Choose the action matching the selected record."));
                    // The reversed record's id is sent in data alongside the other inputs.
                    data["id"] = target.Item2;
                }
                // The command string from the action combo's Tag is passed to the gateway as the
                // operation name.
                await _gateway.HousingAsync(_connection, command, _building.ID, data);
                DataSaved?.Invoke();
                // A new request_id is issued only after the save succeeds, and then the view is
                // reloaded.
                data["request_id"] = System.Guid.NewGuid().ToString(); await Load();
            });
        }
    }
}
