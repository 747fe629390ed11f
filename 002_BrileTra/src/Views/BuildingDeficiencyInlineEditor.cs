/*
 * Builds a small correction form inside a deficiency card and chooses what to show from the
 * correction target's section and field. The governance, settings, records, cost, document and
 * payout sections get an existing workspace view, embedded lazily in an Expander. Every other
 * section awaits the audit snapshot and builds a focused form for the building row, bank accounts,
 * a unit, its parties, leases, invoice holder or technical details. Each form is an InlineFields
 * panel: every field helper adds a control and a reader delegate. Save loads a fresh record, runs
 * the readers over it in order, validates, writes through the gateway or registry service, and
 * then calls the saved callback.
 */
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using root;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace BrileTra.Views;

/// <summary>Inside-card correction editor: the first form marks the broken field and saves it without opening the normal full registry form.</summary>
internal sealed class BuildingDeficiencyInlineEditor : Microsoft.UI.Xaml.Controls.UserControl
{
	private readonly LocalizationService _localization;
	private readonly RootGateway _gateway;
	private readonly User_Connection _connection;
	private readonly Managed_Object _building;
	private readonly User _user;
	private readonly Window _owner;
	private readonly BuildingDeficiency _issue;
	/// <summary>
	/// Supplies the audit snapshot; it is awaited only for sections that are not delegated to an
	/// embedded workspace view.
	/// </summary>
	private readonly Func<Task<BuildingAuditSnapshot>> _snapshot;
	/// <summary>
	/// Runs after every successful inline save, and it is also attached to the DataSaved event of
	/// each embedded view.
	/// </summary>
	private readonly Action _saved;
	/// <summary>
	/// Root panel of the control; the builders append their forms here, and initialization and
	/// error handling clear it.
	/// </summary>
	private readonly StackPanel _body = new() { Spacing = 8 };
	/// <summary>
	/// Guards against a second build when Loaded fires again, for example after the control
	/// re-enters the visual tree; the Retry button resets it.
	/// </summary>
	private bool _initialized;
	/// <summary>
	/// Every label is passed as a Macedonian and English pair to the localization service.
	/// </summary>
	private string T(string mk, string en) => _localization.Translate(mk, en);
	/// <summary>
	/// Creates a new registry service on each access, so no state carries over between registry
	/// calls made here.
	/// </summary>
	private BuildingUnitRegistryService Registry => new(_gateway, _connection, _user);

	internal BuildingDeficiencyInlineEditor(LocalizationService localization, RootGateway gateway, User_Connection connection, Managed_Object building,
		User user, Window owner, BuildingDeficiency issue, Func<Task<BuildingAuditSnapshot>> snapshot, Action saved)
	{
		_localization = localization; _gateway = gateway; _connection = connection; _building = building; _user = user; _owner = owner; _issue = issue; _snapshot = snapshot; _saved = saved;
		Content = _body;
		// Building waits for Loaded; InitializeAsync catches its own exceptions, so this async
		// lambda does not let failures escape.
		Loaded += async (_, _) => await InitializeAsync();
	}

	private async Task InitializeAsync()
	{
		// The flag is set before the first await, so a second Loaded arriving mid-build returns
		// here instead of building the form twice.
		if (_initialized) return;
		_initialized = true;
		_body.Children.Add(new TextBlock { Text = T("Подготовка на внес…", "Preparing editor…") });
		try
		{
			var target = BuildingCorrectionTarget.From(_issue);
			// The placeholder is removed right after the target is resolved, so each branch below
			// starts from an empty panel.
			_body.Children.Clear();
			// These sections edit data owned by other workspace views, so the card hosts that view
			// rather than its own fields.
			if (target.Section is "governance" or "settings" or "records" or "cost" or "document" or "payout")
			{
				// Header choice: governance, records and settings each have their own text, while
				// cost, document and payout all fall through to "Edit record".
				var header = target.Section == "governance" ? T("Внеси / уреди договор", "Enter / edit agreement")
					: target.Section == "records" ? T("Внеси / уреди запис", "Enter / edit record")
					: target.Section == "settings" ? T("Внеси подесувања", "Enter settings") : T("Уреди евиденција", "Edit record");
				var expander = new Expander { Header = header, HorizontalAlignment = HorizontalAlignment.Stretch,
					HorizontalContentAlignment = HorizontalAlignment.Stretch };
				// Together with the check below, this builds the embedded view only on the first
				// expand; later expands keep showing the same instance.
				var created = false;
				expander.Expanding += (_, _) =>
				{
					if (created) return; created = true;
					// Governance corrections use the governance view, which receives the full
					// target so it can focus the deficient item.
					if (target.Section == "governance") { var governance = new BuildingGovernanceView(_localization, _gateway, _connection, _user, _building, _owner, true); governance.DataSaved += _saved; governance.RequestDeficiencyCorrection(target); expander.Content = governance; return; }
					// Maps the section to a workspace page: settings→settings, payout→ledger, cost
					// or document→expense, and anything else here (records)→records.
					var page = target.Section == "settings" ? "settings" : target.Section == "payout" ? "ledger"
						: target.Section is "cost" or "document" ? "expense" : "records";
					var view = new HousingWorkspaceView(_localization, _gateway, _connection, _building, _owner, page, null, true);
					view.DataSaved += _saved; view.RequestDeficiencyCorrection(target); expander.Content = view;
				};
				_body.Children.Add(expander);
				return;
			}
			// The snapshot is loaded only after the delegated sections have returned, so those
			// sections never wait for it.
			var snapshot = await _snapshot();
			if (target.Section == "building") { BuildBuilding(snapshot, target); return; }
			if (target.Section == "accounts") { BuildAccounts(snapshot, target); return; }
			// All unit records of this building as held in the snapshot; later lookups and option
			// lists come from this list.
			var units = snapshot.Registry(_building.ID);
			// A share deficiency with no unit id concerns the whole building, so each special unit
			// gets its own expander and form. The target is copied with that unit's id through
			// `with`.
			if (target.Field == "share" && target.UnitId == 0)
			{
				foreach (var u in units.Where(u => u.LegalPartKind == "special"))
				{
					var expander = new Expander { Header = u.UnitNumber, HorizontalContentAlignment = HorizontalAlignment.Stretch };
					var host = new StackPanel { Spacing = 8 };
					BuildUnit(snapshot, units, u, target with { UnitId = u.ID }, host);
					expander.Content = host; _body.Children.Add(expander);
				}
				return;
			}
			// A unit id of zero or less means a new unit, bound to this building. Otherwise the
			// unit must exist exactly once in the snapshot, and SingleOrDefault throws if the id
			// appears twice.
			var unit = target.UnitId <= 0 ? new BuildingUnitRecord { ObjectID = _building.ID }
				: units.SingleOrDefault(u => u.ID == target.UnitId);
			if (unit is null) throw new InvalidOperationException(T("Делот повеќе не постои. Освежете.", "The part no longer exists. Refresh."));
			// Order matters: section tests run before field tests. For example, section
			// "technical" with field "owners" opens the technical form, while any other section
			// with field "owners" opens the party form.
			if (target.Section == "technical") { BuildTechnical(unit, target); return; }
			if (target.Section == "party" || target.Field is "owners" or "owner_shares") { BuildParty(unit, target); return; }
			if (target.Section == "lease" || target.Field == "lease") { BuildLease(unit, target); return; }
			// Field "holder" edits the invoice holder rather than the unit record itself.
			if (target.Field == "holder") { BuildHolder(unit); return; }
			// Every remaining combination goes to the general unit form, placed directly in the
			// root panel.
			BuildUnit(snapshot, units, unit, target, _body);
		}
		catch (Exception ex)
		{
			// On any failure the partial form is discarded and the innermost exception's message
			// is shown with a Retry button.
			_body.Children.Clear();
			_body.Children.Add(new TextBlock { Text = ex.GetBaseException().Message, TextWrapping = TextWrapping.Wrap });
			var retry = new Button { Content = T("Повтори", "Retry") };
			// Retry clears the guard and the panel, then runs the whole initialization again,
			// including a new snapshot request.
			retry.Click += async (_, _) => { _initialized = false; _body.Children.Clear(); await InitializeAsync(); };
			_body.Children.Add(retry);
		}
	}

	/// <summary>
	/// Every form panel shares the translator and the saved callback; TRecord is the record type
	/// that the readers write into.
	/// </summary>
	private InlineFields<TRecord> Fields<TRecord>() where TRecord : class => new(T, _saved);

	/// <summary>
	/// Reloads the registry from the server so edits apply to the current, non-archived unit rather
	/// than to the snapshot copy. An archived or deleted unit produces a refresh message.
	/// </summary>
	private async Task<BuildingUnitRecord> CurrentUnit(int id) =>
		(await Registry.LoadAsync(_building.ID)).Units.SingleOrDefault(u => u.ID == id && !u.IsArchived)
			?? throw new InvalidOperationException(T("Делот повеќе не е активен. Освежете.", "The part is no longer active. Refresh."));

	/// <summary>
	/// Reads one row scoped to this building. For managed_objects the id itself must equal the
	/// building id; for other tables object_id must match. A missing row becomes a refresh message.
	/// </summary>
	private async Task<JObject> CurrentRow(string table, int id) =>
		(await _gateway.ReadRowsAsync(_connection, table, $"id = {id} and {(table == "managed_objects" ? "id" : "object_id")} = {_building.ID}")).SingleOrDefault()
			?? throw new InvalidOperationException(T("Записот повеќе не постои. Освежете.", "The record no longer exists. Refresh."));

	/// <summary>
	/// Edits columns of the building's own managed_objects row. Only the columns rendered for the
	/// target field are written back.
	/// </summary>
	private void BuildBuilding(BuildingAuditSnapshot data, BuildingCorrectionTarget target)
	{
		// Single throws if the snapshot lacks this building's row; the throw is caught by
		// InitializeAsync and shown with Retry.
		var row = data.Buildings.Single(r => BuildingAuditSnapshot.Int(r, "id") == _building.ID);
		var p = Fields<JObject>();
		_body.Children.Add(p);
		// Collects the column names that were rendered; the save writes exactly these keys, plus
		// name for address corrections.
		var keys = new List<string>();
		// These local helpers register a key and bind a control whose reader writes the edited
		// value into the JSON row under that key.
		void Text(string key, string mk, string en) { keys.Add(key); p.Text(T(mk, en), BuildingAuditSnapshot.Text(row, key), (r, v) => r[key] = v); }
		void Date(string key, string mk, string en) { keys.Add(key); p.Date(T(mk, en), BuildingAuditSnapshot.Date(row, key), (r, v) => r[key] = v); }
		void Choice(string key, string mk, string en, params (string, string, string)[] options) { keys.Add(key); p.Choice(T(mk, en), BuildingAuditSnapshot.Text(row, key), options, (r, v) => r[key] = v); }
		switch (target.Field)
		{
			// An address deficiency shows street, number and city together, because the save
			// requires all three.
			case "address": Text("address", "Улица / адреса", "Street / address"); Text("number", "Број", "Number"); Text("city", "Град", "City"); break;
			case "construction_year":
				keys.Add("construction_year");
				// The year is required and limited to the range from 1800 to the current calendar
				// year.
				p.Number(T("Година на изградба", "Construction year"), BuildingAuditSnapshot.Num(row, "construction_year"),
					1800, DateTime.Today.Year, (r, v) => r["construction_year"] = v, required: true); break;
			case "municipality":
				Choice("municipal_register_status", "Статус на доставување", "Submission status", ("not_submitted", "Не е доставено", "Not submitted"), ("submitted", "Доставено", "Submitted"), ("accepted", "Прифатено", "Accepted"));
				Date("municipal_submission_date", "Датум на доставување", "Submission date"); Text("municipal_register_reference", "Општинска / архивска референца", "Municipal / archive reference"); break;
			case "management_mode":
				Choice("management_mode", "Начин на управување", "Management mode", ("manager", "Управител", "Manager"), ("owners_association", "Заедница на сопственици", "Owners association"), ("temporary_self_management", "Привремено самоуправување", "Temporary self-management"));
				Text("manager_register_reference", "Регистарски доказ", "Registration evidence"); break;
			// Any other field shows only the manager register reference.
			default: Text("manager_register_reference", "Референца за управителот", "Manager register reference"); break;
		}
		// The save starts from the freshly read server row, so columns that are not rendered keep
		// their current server values in the copy held here.
		p.Save(() => CurrentRow("managed_objects", _building.ID),
			async fresh =>
			{
				// For an address correction, keys holds only address, number and city; any empty
				// one rejects the save.
				if (target.Field == "address" && keys.Any(k => BuildingAuditSnapshot.Text(fresh, k).Length == 0))
					throw new InvalidOperationException(T("Внесете целосна адреса, број и град.", "Enter address, number and city."));
				// A status of submitted or accepted needs a submission date no later than today
				// and a non-empty reference. For example, "accepted" with tomorrow's date is
				// rejected before any write.
				if (target.Field == "municipality" && BuildingAuditSnapshot.Text(fresh, "municipal_register_status") is "submitted" or "accepted"
					&& (BuildingAuditSnapshot.Date(fresh, "municipal_submission_date") is not { } submittedOn || submittedOn > DateTime.Today
						|| BuildingAuditSnapshot.Text(fresh, "municipal_register_reference").Length == 0))
					throw new InvalidOperationException(T("Внесете вистински датум и доказ за доставувањето.", "Enter the actual date and submission evidence."));
				// Converts each edited JSON token into a plain value for the gateway; a missing
				// key becomes null.
				var values = keys.ToDictionary(k => k, k => fresh[k]?.ToObject<object>());
				// The building's name is set to the corrected street address.
				if (target.Field == "address") values["name"] = BuildingAuditSnapshot.Text(fresh, "address");
				await _gateway.UpdateAsync(_connection, "managed_objects", _building.ID, values);
				if (target.Field == "municipality")
				{
					// Verify the exact server state before accepting the correction. Never display the entered date/status/reference
					// as though the write were definitely successful when read-back did not confirm that accepted state.
					var updated = await CurrentRow("managed_objects", _building.ID);
					if (BuildingAuditSnapshot.Text(updated, "municipal_register_status") != BuildingAuditSnapshot.Text(fresh, "municipal_register_status")
						|| BuildingAuditSnapshot.Date(updated, "municipal_submission_date") != BuildingAuditSnapshot.Date(fresh, "municipal_submission_date")
						|| BuildingAuditSnapshot.Text(updated, "municipal_register_reference") != BuildingAuditSnapshot.Text(fresh, "municipal_register_reference"))
						throw new InvalidOperationException(T("Серверот го прифати барањето, но повторното читање не ги потврди статусот, датумот и референцата. Освежете пред повторно зачувување.", "The server accepted the request, but read-back did not confirm the status, date and reference. Refresh before saving again."));
					// After a confirmed read-back, the server's row becomes the source for the
					// in-memory building below.
					fresh = updated;
				}
				// Copies the values into the shared building object so other views using it show
				// them. Outside the municipality case, these come from the edited row, not a
				// read-back.
				_building.Address = BuildingAuditSnapshot.Text(fresh, "address"); _building.Number = BuildingAuditSnapshot.Text(fresh, "number"); _building.City = BuildingAuditSnapshot.Text(fresh, "city");
				_building.Name = BuildingAuditSnapshot.Text(fresh, "name");
				_building.Construction_Year = BuildingAuditSnapshot.Int(fresh, "construction_year");
				_building.Manager_Register_Reference = BuildingAuditSnapshot.Text(fresh, "manager_register_reference"); _building.Management_Mode = BuildingAuditSnapshot.Text(fresh, "management_mode");
				_building.Municipal_Register_Status = BuildingAuditSnapshot.Text(fresh, "municipal_register_status"); _building.Municipal_Submission_Date = BuildingAuditSnapshot.Date(fresh, "municipal_submission_date");
				_building.Municipal_Register_Reference = BuildingAuditSnapshot.Text(fresh, "municipal_register_reference");
			});
		// A construction-year conflict also offers the same year in settings through a lazily
		// created settings view; the Content check builds it only once.
		if (_issue.Key == "construction_conflict")
		{
			p.Info(T("Усогласете ја и годината во подесувањата:", "Also align the year in settings:"));
			var settings = new Expander { Header = T("Година во подесувањата", "Year in settings"), HorizontalContentAlignment = HorizontalAlignment.Stretch };
			settings.Expanding += (_, _) =>
			{
				if (settings.Content is not null) return;
				var view = new HousingWorkspaceView(_localization, _gateway, _connection, _building, _owner, "settings", null, true);
				view.DataSaved += _saved; view.RequestDeficiencyCorrection(new BuildingCorrectionTarget("settings", "construction_year", 0, 0, ""));
				settings.Content = view;
			};
			p.Children.Add(settings);
		}
	}

	/// <summary>
	/// Builds the general unit form. The fields are chosen by the target field, and a new unit
	/// always gets the classification, numbering and area fields.
	/// </summary>
	private void BuildUnit(BuildingAuditSnapshot data, List<BuildingUnitRecord> units, BuildingUnitRecord unit, BuildingCorrectionTarget target, Panel host)
	{
		var p = Fields<BuildingUnitRecord>();
		host.Children.Add(p);
		var field = target.Field;
		var isNew = unit.ID == 0;
		// Numbering and classification share one group of fields, since number, category, type,
		// location and parent describe the same placement.
		if (isNew || field is "classification" or "numbering")
		{
			p.Text(T("Број / ознака", "Number / label"), unit.UnitNumber, (u, v) => u.UnitNumber = v);
			p.Choice(T("Правна категорија", "Legal category"), unit.LegalPartKind, new[] { ("special", "Посебен дел", "Special unit"), ("accessory", "Спореден дел", "Accessory part"), ("common", "Заеднички дел", "Common part"), ("special_common", "Посебен заеднички дел", "Special common part") }, (u, v) => u.LegalPartKind = v);
			p.Choice(T("Вид на дел", "Part type"), unit.UnitType, new[] { ("apartment", "Стан", "Apartment"), ("business", "Деловен простор", "Business premises"), ("garage", "Гаража", "Garage"),
				("independent_room", "Самостојна соба", "Independent room"), ("accessory_space", "Спореден простор", "Accessory space"), ("common_space", "Заедничка просторија", "Common space"),
				("structural_element", "Конструктивен елемент", "Structural element"), ("common_installation", "Заедничка инсталација", "Common installation"), ("common_land", "Заедничко земјиште", "Common land"), ("other", "Друго", "Other") }, (u, v) => u.UnitType = v);
			// Only active entrances and floors are offered; the "—" entry leaves the value null.
			p.Select(T("Влез", "Entrance"), unit.EntranceID, data.Rows("managed_object_entrances", _building.ID).Where(BuildingAuditSnapshot.Active).Select(r => (BuildingAuditSnapshot.Int(r, "id"), BuildingAuditSnapshot.Text(r, "name"))), (u, v) => u.EntranceID = v);
			p.Select(T("Кат", "Floor"), unit.FloorID, data.Rows("managed_object_floors", _building.ID).Where(BuildingAuditSnapshot.Active).Select(r => (BuildingAuditSnapshot.Int(r, "id"), BuildingAuditSnapshot.Text(r, "floor_number"))), (u, v) => u.FloorID = v);
			// This reader runs after the entrance and floor readers added above, so u.EntranceID
			// and u.FloorID are already set. A floor whose entrance_id differs from the chosen
			// entrance is rejected. The text names are then filled from the snapshot rows.
			p.AddRead(u =>
			{
				var floor = data.Rows("managed_object_floors", _building.ID).SingleOrDefault(r => BuildingAuditSnapshot.Int(r, "id") == u.FloorID);
				if (floor is not null && floor.Value<int?>("entrance_id") != u.EntranceID) throw new InvalidOperationException(T("Катот мора да е од избраниот влез.", "The floor must belong to the selected entrance."));
				u.Entrance = BuildingAuditSnapshot.Text(data.Rows("managed_object_entrances", _building.ID).FirstOrDefault(r => BuildingAuditSnapshot.Int(r, "id") == u.EntranceID), "name");
				u.Floor = floor is null ? "" : BuildingAuditSnapshot.Text(floor, "floor_number");
			});
			// The position is optional; the value must lie between 1 and 1000.
			p.Number(T("Редослед од лево на катот", "Position from the left on the floor"), unit.PositionFromLeft, 1, 1000, (u, v) => u.PositionFromLeft = (int?)v, required: false);
			// Only special units other than this one are offered as parent, so a unit cannot name
			// itself.
			p.Select(T("Поврзан посебен дел (за спореден дел)", "Parent unit (for accessory parts)"), unit.ParentUnitID,
				units.Where(u => u.LegalPartKind == "special" && u.ID != unit.ID).Select(u => (u.ID, u.UnitNumber)),
				(u, v) => u.ParentUnitID = v);
		}
		if (isNew || field == "area")
			p.Number(T("Површина (m²)", "Area (m²)"), unit.AreaM2, 0.0001, 1000000, (u, v) => u.AreaM2 = v, required: !isNew);
		if (field is "share" or "share_source")
		{
			p.Choice(T("Основа за удел", "Share basis"), unit.OwnershipShareMethod, new[] { ("article_17_area", "Автоматски по површина (чл. 17)", "Automatic by area (Art. 17)"), ("mutual_relations_agreement", "Договор за заемни односи", "Mutual agreement"), ("court_area", "Судска одлука — површина", "Court decision — area"), ("court_volume", "Судска одлука — волумен", "Court decision — volume"), ("official_document", "Официјален документ", "Official document") }, (u, v) => u.OwnershipShareMethod = v);
			// The share is optional and lies between 0.000001 and 100 percent.
			p.Number(T("Сопственички удел (%)", "Ownership share (%)"), unit.OwnershipShare, 0.000001, 100, (u, v) => u.OwnershipShare = v, required: false);
			p.Text(T("Документ за утврден удел", "Share evidence"), unit.OwnershipShareSource, (u, v) => u.OwnershipShareSource = v); p.Check(T("Потврден / заклучен удел", "Confirmed / locked share"), unit.OwnershipShareLocked, (u, v) => u.OwnershipShareLocked = v);
			p.Info(T("Автоматскиот удел се пресметува од површините на сите посебни делови.", "Automatic shares are calculated from all special-unit areas."));
		}
		if (field == "cadastre") { p.Text(T("Катастарска општина", "Cadastral municipality"), unit.CadastralMunicipality, (u, v) => u.CadastralMunicipality = v); p.Text(T("Катастарска парцела", "Cadastral parcel"), unit.CadastralParcel, (u, v) => u.CadastralParcel = v); p.Text(T("Имотен лист", "Title deed"), unit.TitleDeedNumber, (u, v) => u.TitleDeedNumber = v); }
		if (field == "assessment") { p.Choice(T("Стручна оцена", "Expert assessment"), unit.ComplianceStatus, new[] { ("unverified", "Непроверено", "Unverified"), ("compliant", "Усогласено", "Compliant"), ("non_compliant", "Неусогласено", "Non-compliant") }, (u, v) => u.ComplianceStatus = v); p.Text(T("Документ од проверката", "Verification evidence"), unit.VerificationSource, (u, v) => u.VerificationSource = v); p.Text(T("Проверувач", "Assessor"), unit.VerifiedBy, (u, v) => u.VerifiedBy = v); p.Date(T("Датум на проверка", "Verification date"), unit.VerifiedTime, (u, v) => u.VerifiedTime = v); }
		if (field == "beneficiaries")
		{
			var choices = new List<CheckBox>();
			// Each other special unit gets a checkbox whose Tag holds its id. The reader rebuilds
			// the beneficiary list from the checked boxes, replacing the old list.
			foreach (var candidate in units.Where(u => u.LegalPartKind == "special" && u.ID != unit.ID))
			{
				var cb = new CheckBox { Content = candidate.UnitNumber, Tag = candidate.ID, IsChecked = unit.BeneficiaryUnitIDs.Contains(candidate.ID) };
				p.Children.Add(cb); choices.Add(cb);
			}
			p.AddRead(u => u.BeneficiaryUnitIDs = choices.Where(b => b.IsChecked == true).Select(b => (int)b.Tag).ToList());
		}
		// A new unit uses the in-memory instance as its record, and the save is one-shot so a
		// second click cannot insert a duplicate. An existing unit is reloaded first.
		p.Save(() => isNew ? Task.FromResult(unit) : CurrentUnit(unit.ID), async fresh =>
		{
			// The id of the record decides between insert and update.
			if (fresh.ID == 0) await Registry.InsertUnitAsync(fresh);
			else await Registry.UpdateUnitAsync(fresh);
		}, isNew);
	}

	/// <summary>
	/// With a record id, only that party is edited; otherwise one form is built per current,
	/// non-archived owner. If none exists, one blank owner record is offered for creation.
	/// </summary>
	private void BuildParty(BuildingUnitRecord unit, BuildingCorrectionTarget target)
	{
		var parties = target.RecordId > 0 ? unit.Parties.Where(p => p.ID == target.RecordId).ToList()
			: unit.Parties.Where(p => !p.IsArchived && p.Role == "owner" && BuildingRecordValidity.Current(p, DateTime.Today)).ToList();
		// A specific record id must match exactly one party, otherwise the form is not built and
		// the refresh message appears.
		if (target.RecordId > 0 && parties.Count != 1) throw new InvalidOperationException(T("Лицето повеќе не постои. Освежете.", "The person no longer exists. Refresh."));
		if (parties.Count == 0) parties.Add(new BuildingUnitPartyRecord { UnitID = unit.ID, Role = "owner" });
		foreach (var party in parties)
		{
			var p = Fields<BuildingUnitPartyRecord>();
			_body.Children.Add(p);
			var isNew = party.ID == 0;
			// When several owner forms are stacked, each is labelled with that person's display
			// name.
			if (parties.Count > 1) p.Info(party.DisplayName);
			if (isNew || target.Field == "name")
			{
				p.Choice(T("Тип на лице", "Person type"), party.PartyType, new[] { ("individual", "Физичко лице", "Individual"), ("company", "Правно лице", "Company") }, (r, v) => r.PartyType = v);
				p.Text(T("Име", "First name"), party.Name, (r, v) => r.Name = v);
				p.Text(T("Презиме", "Last name"), party.Surname, (r, v) => r.Surname = v);
				p.Text(T("Назив на правно лице", "Company name"), party.CompanyName, (r, v) => r.CompanyName = v);
			}
			// The share within the unit is required and must lie between 0.0001 and 100 percent.
			if (isNew || target.Field is "owner_shares" or "share") p.Number(T("Удел во делот (%)", "Share within unit (%)"), party.SharePercent, 0.0001, 100, (r, v) => r.SharePercent = v, required: true);
			if (isNew || target.Field == "evidence") { p.Text(T("Доказ за сопственост / полномошно", "Ownership / authority evidence"), party.EvidenceDocumentReference, (r, v) => r.EvidenceDocumentReference = v); p.Date(T("Датум на документот", "Document date"), party.EvidenceDocumentDate, (r, v) => r.EvidenceDocumentDate = v); }
			// Validity dates are asked only when a party is created; corrections keep the stored
			// dates.
			if (isNew) { p.Date(T("Важи од", "Valid from"), party.ValidFrom, (r, v) => r.ValidFrom = v); p.Date(T("Важи до", "Valid until"), party.ValidTo, (r, v) => r.ValidTo = v); }
			// Municipality corrections add the shared submission fields, bound to this party's
			// submission properties.
			if (target.Field == "municipality") Submission(p, party.MunicipalSubmissionStatus, party.MunicipalSubmissionDate, party.MunicipalSubmissionReference, (r, v) => r.MunicipalSubmissionStatus = v, (r, v) => r.MunicipalSubmissionDate = v, (r, v) => r.MunicipalSubmissionReference = v);
			// An existing party is re-read from a freshly loaded unit. Single throws if it was
			// archived meanwhile, and that message shows in the save status.
			p.Save(async () => isNew ? party : (await CurrentUnit(unit.ID)).Parties.Single(r => r.ID == party.ID && !r.IsArchived),
				async fresh =>
				{
					// `is not > 0` rejects a null share as well as zero or negative ones.
					if ((isNew || target.Field is "owner_shares" or "share") && fresh.Role == "owner" && fresh.SharePercent is not > 0)
						throw new InvalidOperationException(T("Внесете позитивен удел на сопственикот.", "Enter a positive owner share."));
					// Owners and authorized representatives need evidence; the error text states
					// the rule as a documentary reference dated no later than today.
					if ((isNew || target.Field == "evidence") && fresh.Role is "owner" or "authorized_representative" && !BuildingRecordValidity.Evidence(fresh, DateTime.Today))
						throw new InvalidOperationException(T("Внесете документарен доказ со датум најдоцна денес.", "Enter documentary evidence dated no later than today."));
					await Registry.SavePartyAsync(_building.ID, fresh);
				}, isNew);
		}
	}

	/// <summary>
	/// With a record id, that non-archived lease is edited; otherwise the first lease current today
	/// is used, or a new one is created when none is.
	/// </summary>
	private void BuildLease(BuildingUnitRecord unit, BuildingCorrectionTarget target)
	{
		var lease = target.RecordId > 0 ? unit.Leases.SingleOrDefault(l => l.ID == target.RecordId && !l.IsArchived) : unit.Leases.FirstOrDefault(l => !l.IsArchived && BuildingRecordValidity.Current(l, DateTime.Today));
		if (target.RecordId > 0 && lease is null) throw new InvalidOperationException(T("Закупот повеќе не постои. Освежете.", "The lease no longer exists. Refresh."));
		lease ??= new BuildingUnitLeaseRecord { UnitID = unit.ID };
		var isNew = lease.ID == 0;
		var p = Fields<BuildingUnitLeaseRecord>();
		_body.Children.Add(p);
		if (isNew || target.Field == "lease")
		{
			// Only non-archived tenants of this unit are offered; choosing "—" stores tenant id 0.
			p.Select(T("Закупец", "Tenant"), lease.TenantPartyID, unit.Parties.Where(r => !r.IsArchived && r.Role == "tenant").Select(r => (r.ID, r.DisplayName)), (r, v) => r.TenantPartyID = v ?? 0);
			p.Text(T("Број на договор", "Agreement number"), lease.ContractNumber, (r, v) => r.ContractNumber = v);
			p.Date(T("Почеток на закуп", "Lease start"), lease.StartDate, (r, v) => r.StartDate = v);
			p.Date(T("Крај (незадолжително)", "End (optional)"), lease.EndDate, (r, v) => r.EndDate = v);
		}
		// The document reference is shown for both reference and general lease corrections.
		if (isNew || target.Field is "reference" or "lease") p.Text(T("Документ / архивски број", "Document / archive reference"), lease.DocumentReference, (r, v) => r.DocumentReference = v);
		if (target.Field == "municipality")
			Submission(p, lease.MunicipalSubmissionStatus, lease.MunicipalSubmissionDate, lease.MunicipalSubmissionReference,
				(r, v) => r.MunicipalSubmissionStatus = v, (r, v) => r.MunicipalSubmissionDate = v, (r, v) => r.MunicipalSubmissionReference = v);
		// An existing lease is re-read from the freshly loaded unit before the readers apply the
		// edits.
		p.Save(async () => isNew ? lease : (await CurrentUnit(unit.ID)).Leases.Single(r => r.ID == lease.ID && !r.IsArchived),
			async fresh => await Registry.SaveLeaseAsync(_building.ID, fresh), isNew);
		// Without an active tenant the lease cannot name one, so a tenant form is added below the
		// lease form.
		if (!unit.Parties.Any(r => !r.IsArchived && r.Role == "tenant"))
		{
			p.Info(T("Внесете закупец пред да го зачувате закупот.", "Enter a tenant before saving the lease."));
			var initialTenant = Fields<BuildingUnitPartyRecord>();
			var person = new BuildingUnitPartyRecord { UnitID = unit.ID, Role = "tenant" };
			initialTenant.Text(T("Име на закупец", "Tenant first name"), "", (r, v) => r.Name = v);
			initialTenant.Text(T("Презиме", "Last name"), "", (r, v) => r.Surname = v);
			initialTenant.Date(T("Важи од", "Valid from"), null, (r, v) => r.ValidFrom = v);
			// Saving the tenant clears the card and rebuilds the lease form from a reloaded unit,
			// so the new tenant appears in the selector. It is one-shot to avoid duplicate
			// tenants.
			initialTenant.Save(() => Task.FromResult(person), async r =>
			{
				await Registry.SavePartyAsync(_building.ID, r);
				_body.Children.Clear();
				BuildLease(await CurrentUnit(unit.ID), target);
			}, oneShot: true);
			_body.Children.Add(initialTenant);
		}
	}

	/// <summary>
	/// Adds municipal submission fields. Each reader also stores its value in the captured locals,
	/// so the validator added last sees the values just read. For example, "submitted" with an
	/// empty reference is rejected before saving; pending and not_required skip the check.
	/// </summary>
	private void Submission<TRecord>(InlineFields<TRecord> p, string? status, DateTime? date, string? reference,
		Action<TRecord, string> setStatus, Action<TRecord, DateTime?> setDate, Action<TRecord, string> setReference) where TRecord : class
	{
		p.Choice(T("Доставување до општина", "Municipal submission"), status, new[] { ("pending", "Се чека", "Pending"), ("submitted", "Доставено", "Submitted"), ("not_required", "Не е потребно", "Not required") },
			(r, v) => { status = v; setStatus(r, v); });
		p.Date(T("Датум на доставување", "Submission date"), date, (r, v) => { date = v; setDate(r, v); });
		p.Text(T("Општинска / архивска референца", "Municipal / archive reference"), reference, (r, v) => { reference = v; setReference(r, v); });
		p.AddRead(_ =>
		{
			if (status == "submitted" && !BuildingRecordValidity.Submission(status, date, reference))
				throw new InvalidOperationException(T("Внесете датум на доставување најдоцна денес и општинска / архивска референца.", "Enter a submission date no later than today and a municipal / archive reference."));
		});
	}

	/// <summary>
	/// Changes the unit's invoice holder. The selected person and start date are kept in locals
	/// rather than in the unit record, and the save lambda reads them after the readers have run.
	/// </summary>
	private void BuildHolder(BuildingUnitRecord unit)
	{
		var p = Fields<BuildingUnitRecord>();
		_body.Children.Add(p);
		int? selected = null;
		DateTime? start = null;
		// Only non-archived owners and tenants can become the holder.
		p.Select(T("Носител на фактура", "Invoice holder"), null, unit.Parties.Where(r => !r.IsArchived && r.Role is "owner" or "tenant").Select(r => (r.ID, r.DisplayName)), (a, v) => selected = v);
		p.Date(T("Носител од", "Holder from"), null, (a, v) => start = v);
		p.Save(async () => await CurrentUnit(unit.ID),
			async fresh =>
			{
				// A null selection matches no party, so leaving "—" selected produces the
				// select-person message.
				var person = fresh.Parties.SingleOrDefault(r => r.ID == selected && !r.IsArchived) ?? throw new InvalidOperationException(T("Изберете лице и почетен датум.", "Select a person and start date."));
				if (start is null) throw new InvalidOperationException(T("Изберете лице и почетен датум.", "Select a person and start date."));
				// The change is validated first and then applied from the chosen start date.
				await Registry.ValidateInvoiceHolderChangeAsync(_building.ID, fresh, person, start.Value);
				await Registry.SetInvoiceHolderAsync(_building.ID, fresh, person, effectiveFrom: start.Value);
			}, false);
	}

	/// <summary>
	/// Edits the unit's technical details JSON. The detail record type here only names the outer
	/// panel; the saving panel inside works on a JSON object.
	/// </summary>
	private void BuildTechnical(BuildingUnitRecord unit, BuildingCorrectionTarget target)
	{
		var p = Fields<BuildingUnitDetailRecord>();
		_body.Children.Add(p);
		JObject details;
		// Blank stored details start as an empty object; unparseable JSON also starts empty, with
		// a warning to re-enter the data.
		try { details = string.IsNullOrWhiteSpace(unit.TechnicalDetailsJson) ? new() : JObject.Parse(unit.TechnicalDetailsJson); }
		catch (Newtonsoft.Json.JsonException) { details = new(); p.Info(T("Постојните технички податоци се нечитливи. Внесете ги повторно од стручниот документ.", "Existing technical data is unreadable. Re-enter it from the expert document.")); }
		// The field definitions come from the unit type, so different part types show different
		// technical fields.
		var fields = BuildingWorkspaceWindow.DetailFieldsFor(unit.UnitType);
		var host = new Expander
		{
			Header = T("Технички податоци за делот", "Technical data for this part"),
			HorizontalContentAlignment = HorizontalAlignment.Stretch,
			IsExpanded = target.Field.Length > 0,
		};
		var fieldsPanel = Fields<JObject>();
		host.Content = fieldsPanel;
		p.Children.Add(host);
		// Ordering by the boolean puts the targeted field first; the stable sort keeps the rest in
		// their defined order.
		foreach (var field in fields.OrderByDescending(d => d.Key == target.Field))
		{
			var key = field.Key;
			var label = T(field.MacedonianLabel, field.EnglishLabel);
			if (field.Kind == BuildingWorkspaceWindow.DetailFieldKind.Toggle)
			{
				// Toggle values stored as JSON booleans show as yes or no, other values as their
				// text, and a blank value as unverified. A save writes the chosen key back as a
				// string.
				var value = details[key]?.Type == JTokenType.Boolean ? details.Value<bool>(key) ? "yes" : "no" : BuildingAuditSnapshot.Text(details, key);
				if (string.IsNullOrWhiteSpace(value)) value = "unverified";
				fieldsPanel.Choice(label, value,
					new[] { ("unverified", "Непроверено", "Unverified"), ("yes", "Исполнето", "Compliant"), ("no", "Не е исполнето", "Not compliant") },
					(r, v) => r[key] = v);
			}
			else if (field.Kind == BuildingWorkspaceWindow.DetailFieldKind.Number)
				fieldsPanel.Number(label, details.Value<decimal?>(key), field.Minimum, field.Maximum,
					(r, v) => r[key] = v.HasValue ? new JValue(v.Value) : JValue.CreateNull(), false);
			else fieldsPanel.Text(label, BuildingAuditSnapshot.Text(details, key), (r, v) => r[key] = v);
		}
		// The save starts from the stored details, so keys not rendered here are kept; stored JSON
		// that cannot be parsed starts from an empty object.
		fieldsPanel.Save(async () =>
		{
			var stored = await Registry.LoadDetailAsync(_building.ID, unit.ID);
			if (stored is null) return new JObject();
			try { return JObject.Parse(stored.DetailsJson); }
			catch (Newtonsoft.Json.JsonException) { return new JObject(); }
		}, async fresh =>
		{
			// Loads the detail record again to update it, or creates one bound to this building,
			// unit and unit type.
			var detail = await Registry.LoadDetailAsync(_building.ID, unit.ID) ?? new BuildingUnitDetailRecord { ObjectID = _building.ID, UnitID = unit.ID, UnitType = unit.UnitType };
			detail.DetailsJson = fresh.ToString(Newtonsoft.Json.Formatting.None);
			await Registry.SaveDetailAsync(detail);
		}, false);
	}

	/// <summary>
	/// Edits the bank account for the target's purpose. With no active match a new one is entered;
	/// with one match it is edited directly; with several, the user must pick one before any fields
	/// appear.
	/// </summary>
	private void BuildAccounts(BuildingAuditSnapshot data, BuildingCorrectionTarget target)
	{
		var matches = data.Rows("managed_object_bank_accounts", _building.ID).Where(r => BuildingAuditSnapshot.Active(r) && BuildingAuditSnapshot.Text(r, "purpose") == target.Kind).ToList();
		var p = Fields<JObject>();
		_body.Children.Add(p);
		var existing = matches.Count == 1 ? matches[0] : new JObject();
		ComboBox? choice = null;
		if (matches.Count > 1)
		{
			choice = new ComboBox { Header = T("Сметка за уредување", "Account to edit"), HorizontalAlignment = HorizontalAlignment.Stretch };
			foreach (var row in matches) choice.Items.Add(new ComboBoxItem { Content = $"{BuildingAuditSnapshot.Text(row, "bank")} · {BuildingAuditSnapshot.Text(row, "account")}", Tag = row });
			choice.SelectionChanged += (_, _) => { if (choice.SelectedItem is ComboBoxItem { Tag: JObject row }) BindAccount(row); };
			p.Children.Add(choice);
		}
		if (matches.Count <= 1) BindAccount(existing);
		else p.Info(T("Изберете конкретна сметка; архивирајте само реално неважечка дупликат-сметка.", "Select a specific account; archive only an actually invalid duplicate account."));
		// Ends the method; BindAccount below is a local function, used by the initial bind and by
		// the account selector.
		return;
		// Binds the account form to one JSON account row; an id of 0 means an insert.
		void BindAccount(JObject account)
		{
			// Rebuild the editable surface when the user switches accounts; otherwise an archived
			// or changed identity from the previous JSON object could remain hidden under the new save.
			foreach (var child in p.Children.Where(c => c != choice).ToList()) p.Children.Remove(child);
			var fields = Fields<JObject>();
			p.Children.Add(fields);
			var id = BuildingAuditSnapshot.Int(account, "id");
			fields.Text(T("Банка", "Bank"), BuildingAuditSnapshot.Text(account, "bank"), (r, v) => r["bank"] = v);
			fields.Text(T("Жиро сметка", "Bank account"), BuildingAuditSnapshot.Text(account, "account"), (r, v) => r["account"] = v);
			fields.Date(T("Важи од", "Valid from"), BuildingAuditSnapshot.Date(account, "valid_from"), (r, v) => r["valid_from"] = v);
			fields.Date(T("Важи до", "Valid until"), BuildingAuditSnapshot.Date(account, "valid_to"), (r, v) => r["valid_to"] = v);
			// An empty stored status is treated as ok, so the required choice starts on Active.
			fields.Choice(T("Статус", "Status"), BuildingAuditSnapshot.Text(account, "status").Length > 0 ? BuildingAuditSnapshot.Text(account, "status") : "ok", [("ok", "Активна", "Active"), ("archived", "Архивирана", "Archived")], (r, v) => r["status"] = v);
			// An existing account is re-read under this building before editing; a new one starts
			// from an empty object. Inserts are one-shot to prevent duplicates.
			fields.Save(() => id > 0 ? CurrentRow("managed_object_bank_accounts", id) : Task.FromResult(new JObject()), async fresh =>
			{
				if (BuildingAuditSnapshot.Text(fresh, "bank").Length == 0 || BuildingAuditSnapshot.Text(fresh, "account").Length == 0)
					throw new InvalidOperationException(T("Внесете банка и жиро сметка.", "Enter bank and bank account."));
				var from = BuildingAuditSnapshot.Date(fresh, "valid_from"); var to = BuildingAuditSnapshot.Date(fresh, "valid_to");
				// Both dates are optional, but when both are present the end may not precede the
				// start.
				if (from is not null && to is not null && from > to) throw new InvalidOperationException(T("Крајот не може да е пред почетокот.", "End cannot precede start."));
				// The written columns are listed explicitly: the purpose comes from the target,
				// not from the form, and the updating user and time are recorded.
				var record = new Dictionary<string, object?>
				{
					["object_id"] = _building.ID, ["bank"] = BuildingAuditSnapshot.Text(fresh, "bank"), ["account"] = BuildingAuditSnapshot.Text(fresh, "account"),
					["purpose"] = target.Kind, ["status"] = BuildingAuditSnapshot.Text(fresh, "status"), ["valid_from"] = BuildingAuditSnapshot.Date(fresh, "valid_from"),
					["valid_to"] = BuildingAuditSnapshot.Date(fresh, "valid_to"), ["updated_user_id"] = _user.ID, ["updated_time"] = DateTime.Now
				};
				if (id > 0) await _gateway.UpdateAsync(_connection, "managed_object_bank_accounts", id, record);
				else { record["is_foreign"] = 0; await _gateway.InsertAsync(_connection, "managed_object_bank_accounts", record); }
			}, id == 0);
		}
	}

	/// <summary>
	/// Panel that pairs each control with a reader delegate. Save fetches a record, runs the
	/// readers in the order they were added, then saves. A later reader added with AddRead can rely
	/// on values written by the readers before it, and any reader exception stops the save.
	/// </summary>
	private sealed class InlineFields<TRecord> : StackPanel where TRecord : class
	{
		private readonly Func<string, string, string> _translate;
		private readonly Action _saved;
		private readonly List<Action<TRecord>> _read = new();
		internal InlineFields(Func<string, string, string> translate, Action saved) { _translate = translate; _saved = saved; Spacing = 8; HorizontalAlignment = HorizontalAlignment.Stretch; }
		internal void AddRead(Action<TRecord> read) => _read.Add(read);
		internal void Info(string text) => Children.Add(new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap });
		internal void Text(string label, string value, Action<TRecord, string> set)
		{
			var box = new TextBox { Header = label, Text = value, HorizontalAlignment = HorizontalAlignment.Stretch };
			// Text values are trimmed when read.
			Children.Add(box); _read.Add(r => set(r, box.Text.Trim()));
		}
		internal void Number(string label, decimal? value, double min, double max, Action<TRecord, decimal?> set, bool required = true)
		{
			// A null value shows as an empty box through NaN.
			var box = new NumberBox { Header = label, Value = value.HasValue ? (double)value.Value : double.NaN, Minimum = min, Maximum = max, HorizontalAlignment = HorizontalAlignment.Stretch };
			Children.Add(box); _read.Add(r =>
			{
				// A required number rejects an empty or infinite value and names the field in the
				// message; an optional empty box yields null.
				if (required && (double.IsNaN(box.Value) || double.IsInfinity(box.Value))) throw new InvalidOperationException(_translate("Внесете вредност: ", "Enter a value: ") + label);
				set(r, double.IsNaN(box.Value) ? null : (decimal)box.Value);
			});
		}
		internal void Date(string label, DateTime? value, Action<TRecord, DateTime?> set)
		{
			var box = new CalendarDatePicker { Header = label, Date = value.HasValue ? new DateTimeOffset(value.Value) : null, PlaceholderText = _translate("Избери датум", "Select date"), HorizontalAlignment = HorizontalAlignment.Stretch };
			// Only the date part of the picked value is kept; an empty picker yields null.
			Children.Add(box); _read.Add(r => set(r, box.Date?.Date));
		}
		internal void Choice(string label, string? value, (string Key, string Mk, string En)[] options, Action<TRecord, string> set)
		{
			var box = new ComboBox { Header = label, HorizontalAlignment = HorizontalAlignment.Stretch, PlaceholderText = _translate("Избери", "Select") };
			foreach (var option in options) box.Items.Add(new ComboBoxItem { Content = _translate(option.Mk, option.En), Tag = option.Key });
			// Preselects the option whose key matches the stored value. An unknown or null value
			// leaves nothing selected, and the reader then demands a choice, so every Choice is
			// required.
			box.SelectedItem = box.Items.OfType<ComboBoxItem>().FirstOrDefault(o => o.Tag as string == value);
			Children.Add(box);
			_read.Add(r => { if (box.SelectedItem is not ComboBoxItem item) throw new InvalidOperationException(_translate("Изберете вредност: ", "Select a value: ") + label); set(r, (string)item.Tag); });
		}
		internal ComboBox Select(string label, int? value, IEnumerable<(int ID, string Name)> options, Action<TRecord, int?> set)
		{
			var box = new ComboBox { Header = label, HorizontalAlignment = HorizontalAlignment.Stretch };
			// The leading "—" entry has tag 0, and the reader turns 0 into null.
			box.Items.Add(new ComboBoxItem { Content = "—", Tag = 0 });
			foreach (var option in options) box.Items.Add(new ComboBoxItem { Content = option.Name, Tag = option.ID });
			// A null or unmatched id falls back to "—".
			box.SelectedItem = box.Items.OfType<ComboBoxItem>().FirstOrDefault(o => (int)o.Tag == value) ?? box.Items[0];
			Children.Add(box); _read.Add(r => set(r, (box.SelectedItem as ComboBoxItem)?.Tag is int id && id > 0 ? id : null));
			return box;
		}
		internal void Check(string label, bool value, Action<TRecord, bool> set)
		{
			var box = new CheckBox { Content = label, IsChecked = value };
			Children.Add(box); _read.Add(r => set(r, box.IsChecked == true));
		}
		/// <summary>
		/// Adds the Save button and status line. Clicks are ignored while a save runs, and also
		/// after a successful one-shot save.
		/// </summary>
		internal void Save(Func<Task<TRecord>> current, Func<TRecord, Task> save, bool oneShot = false)
		{
			var status = new TextBlock { TextWrapping = TextWrapping.Wrap };
			var button = new Button { Content = _translate("Зачувај", "Save") };
			Children.Add(button); Children.Add(status);
			var busy = false; var committed = false;
			button.Click += async (_, _) =>
			{
				if (busy || (committed && oneShot)) return;
				// The controls directly in this panel are disabled during the save so the fields
				// cannot change while readers and the write run.
				busy = true; foreach (var control in Children.OfType<Control>()) control.IsEnabled = false; status.Text = _translate("Зачувување…", "Saving…");
				try
				{
					var record = await current();
					foreach (var read in _read) read(record);
					// The saved callback runs only after the write succeeded.
					await save(record); committed = true; status.Text = _translate("Зачувано. Освежете го списокот.", "Saved. Refresh the list."); _saved();
				}
				catch (Exception ex) { status.Text = ex.GetBaseException().Message; }
				finally { busy = false; foreach (var control in Children.OfType<Control>()) control.IsEnabled = !(committed && oneShot); }
			};
		}
	}
}
