/*
 * Builds the language-dependent text of the building workspace window and drives the
 * entrances-and-floors designer. ApplyLanguage sets every label, tooltip and hosted view to the
 * current language, then rebuilds the entrance selector, the floor panels and the selection
 * details from the in-memory _entrances and _floors lists. The selected entrance ID is the shared
 * state: it filters which floors are visible, decides which buttons are enabled, and is sent to
 * the hosted registry window as its scope. Entrance and floor actions run through
 * RunFloorActionAsync, call the entrance or floor service, and then reload with LoadFloorsAsync so
 * the lists and the rendered panels match the stored data again.
 */
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;

namespace BrileTra.Views;

public sealed partial class BuildingWorkspaceWindow
{
  /// <summary>
  /// Each T call picks the Macedonian or English text for the current language. Labels are set
  /// first, and the selector, floors and details are rebuilt at the end, because their text (such
  /// as entrance display names) is also produced in the current language.
  /// </summary>
  private void ApplyLanguage()
  {
    WindowRoot.FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
    Title = _building.Name;
    AppTitleBar.Title = _building.Name;
    // The subtitle is the company name alone when the building has no address, and otherwise
    // "company • address".
    AppTitleBar.Subtitle = string.IsNullOrWhiteSpace(_building.Address) ? GetCompanyName(_connection) : $"{GetCompanyName(_connection)} • {_building.Address}";
    AppTitleBar.SetLanguage(_localization.CurrentLanguage);
    AppTitleBar.SetLoggedUser(_user, DisplayName(_user), LocalizeUserRole(_user));
    ApartmentsTitleText.Text = T("Катови и елементи", "Floors and elements");
    EntranceSelectorLabel.Text = T("Влез", "Entrance");
    StructureNavigationItem.Content = T("Структура на зграда", "Building structure");
    OperationsNavigationHeader.Content = T("Работа со зградата", "Building operations");
    ResidentsNavigationItem.Content = T("Станари", "Residents");
    GovernanceNavigationItem.Content = T("Договори, собири и одлуки", "Contracts, meetings and decisions");
    // The governance and deficiencies views are null-checked because they may not have been
    // created yet when the language changes.
    _governanceView?.RefreshLanguage();
    _deficienciesView?.Relocalize();
    DeficienciesNavigationItem.Content = T("Недостатоци", "Deficiencies");
    StandardItemsNavigationItem.Content = T("Стандардни ставки", "Standard items");
    InvoicesNavigationItem.Content = T("Излезни фактури", "Outgoing invoices");
    FundNavigationItem.Content = T("Фонд", "Fund");
    IncomingDocumentsNavigationHeader.Content = T("Влезни документи", "Incoming documents");
    SuppliersNavigationItem.Content = T("Добавувачи", "Suppliers");
    MaterialDocumentsNavigationItem.Content = T("Материјални документи", "Material documents");
    ExpenseDocumentsNavigationItem.Content = T("Расходни документи", "Expense documents");
    BuildingNavigationHeader.Content = T("Подесувања", "Settings");
    // Each hosted incoming-document view gets the new language, because its text is not set by the
    // labels above.
    foreach (var incomingDocumentView in _incomingDocumentViews.Values) { incomingDocumentView.SetLanguage(_localization.CurrentLanguage); }
    BuildingDataNavigationItem.Content = T("Податоци за зграда", "Building details");
    BuildingDetailsTitleText.Text = T("Податоци за зграда", "Building details");
    BuildingDetailsSubtitleText.Text = T(
        "Основни, локациски и контактни податоци за избраната зграда.",
        "Core, location and contact information for the selected building.");
    BuildingLegalBasisTitleText.Text = T(
        "Правна основа за регистарот на зградата",
        "Legal basis for the building register");
    BuildingLegalBasisText.Text = T(
        "Член 113 од Законот за домување ги бара местото, улицата и бројот, бројот на катови и станови, годините на изградба и последно реновирање, уделите, закупите, сопствениците и договорот за заемни односи. Член 114 ги бара податоците за управителот и договорот за управување. Промените се евидентираат и веднаш се доставуваат до општината.",
        "Housing Law Article 113 requires the place, street and number, floor and apartment counts, construction and last-renovation years, shares, leases, owners and the mutual-relations agreement. Article 114 requires manager and management-contract data. Changes must be recorded and promptly submitted to the municipality.");
    BuildingAddressLabel.Text = T("Улица/адреса", "Street/address");
    BuildingNumberLabel.Text = T("Број на зграда", "Building number");
    BuildingUsageTypeLabel.Text = T("Вид на објект", "Building use type");
    BuildingFloorsLabel.Text = T("Катови", "Floors");
    BuildingApartmentCountLabel.Text = T("Број на станови", "Apartment count");
    BuildingYearLabel.Text = T("Година на градба", "Construction year");
    BuildingLastRenovationYearLabel.Text = T("Година на последно реновирање", "Last renovation year");
    BuildingLastRenovationScopeLabel.Text = T("Опфат на реновирањето", "Renovation scope");
    BuildingCountryLabel.Text = T("Држава", "Country");
    BuildingCityBox.PlaceholderText = T("Изберете град", "Select city");
    BuildingCountryBox.PlaceholderText = T("Изберете држава", "Select country");
    BuildingCityLabel.Text = T("Град", "City");
    BuildingContactLabel.Text = T("Лице за контакт", "Contact person");
    BuildingPhoneLabel.Text = T("Телефон", "Phone");
    BuildingEmailLabel.Text = _localization.Text("Email");
    MutualRelationsContractNumberLabel.Text = T(
        "Договор за заемни односи - број",
        "Mutual-relations agreement number");
    MutualRelationsContractDateLabel.Text = T(
        "Договор за заемни односи - датум",
        "Mutual-relations agreement date");
    MutualRelationsDocumentLabel.Text = T("Документ/архивска референца", "Document/archive reference");
    ManagementModeLabel.Text = T("Начин на управување", "Management mode");
    ManagementContractNumberLabel.Text = T("Договор/статут - број", "Contract/statute number");
    ManagementContractDateLabel.Text = T("Договор/статут - датум", "Contract/statute date");
    ManagementContractEndDateLabel.Text = T("Важи до", "Valid until");
    ManagerRegisterReferenceLabel.Text = T(
        "Референца во регистар на управители",
        "Manager-register reference");
    MunicipalRegisterStatusLabel.Text = T("Општински регистар", "Municipal register");
    MunicipalSubmissionDateLabel.Text = T("Датум на доставување", "Submission date");
    MunicipalRegisterReferenceLabel.Text = T("Општинска референца", "Municipal reference");
    BuildingStructureConsistencyLabel.Text = T("Проверка на структура", "Structure check");
    FundAccountsTitleText.Text = T("Сметки на фондовите", "Fund accounts");
    FundAccountsLegalText.Text = T(
        "Членовите 42–45 бараат средствата и сметките на редовниот и резервниот фонд да се водат одделно.",
        "Housing Law Articles 42–45 require the regular and reserve fund money and accounts to be maintained separately.");
    ManageFundAccountsButtonText.Text = T(
        "Управувај со жиро сметки",
        "Manage bank accounts");
    // Legal-profile options and required-field markers are rebuilt here because their text depends
    // on the language.
    PopulateLegalProfileOptions();
    UpdateRequiredBuildingFields();
    SaveBuildingDetailsButtonText.Text = T("Зачувај промени", "Save changes");
    _hostedRegistryWindow?.SetLanguage(_localization.CurrentLanguage);
    _hostedBuildingWindow?.SetLanguage(_localization.CurrentLanguage);
    AddAboveGroundFloorButtonText.Text = T("Додај +1 кат", "Add +1 floor");
    AddBelowGroundFloorButtonText.Text = T("Додај -1 кат", "Add -1 floor");
    SaveElementDetailsButtonText.Text = T("Зачувај детали", "Save details");
    ToolTipService.SetToolTip(AddAboveGroundFloorButton, T(
        "Регистрирај го следниот надземен кат",
        "Register the next above-ground floor"));
    ToolTipService.SetToolTip(AddBelowGroundFloorButton, T(
        "Регистрирај го следниот подземен кат",
        "Register the next basement floor"));
    ToolTipService.SetToolTip(AddEntranceButton, T("Додај влез", "Add entrance"));
    ToolTipService.SetToolTip(EditEntranceButton, T("Измени го избраниот влез", "Edit selected entrance"));
    ToolTipService.SetToolTip(ArchiveEntranceButton, T("Архивирај го празниот влез", "Archive empty entrance"));
    RefreshEntranceSelector();
    RenderFloors();
    RenderSelectionDetails();
    // The registry window is scoped to the selected entrance with no floor, the same scope set
    // when the entrance selection changes.
    _hostedRegistryWindow?.SetScopeContext(_selectedEntranceId, null);
  }

  private async void WorkspaceContent_Loaded(object sender, RoutedEventArgs e)
  {
    // The flag is set before the await, so a second Loaded event that arrives while floors are
    // loading also returns, and the initial load runs at most once. A window that is already
    // closed skips loading.
    if (_hasLoadedFloors || _isClosed)
    {
      return;
    }

    _hasLoadedFloors = true;
    await RunFloorActionAsync(LoadFloorsAsync);
  }

  private void FloorDesignerScrollViewer_SizeChanged(object sender, SizeChangedEventArgs e)
  {
    // Keeps the canvas at least as tall as the visible scroll area. The height is clamped at zero,
    // so a zero or negative size never becomes a negative MinHeight.
    FloorDesignerCanvas.MinHeight = Math.Max(0, e.NewSize.Height);
  }

  private async void AddAboveGroundFloorButton_Click(object sender, RoutedEventArgs e)
  {
    await RunFloorActionAsync(AddAboveGroundFloorAsync);
  }

  private async void AddBelowGroundFloorButton_Click(object sender, RoutedEventArgs e)
  {
    await RunFloorActionAsync(AddBelowGroundFloorAsync);
  }

  /// <summary>
  /// With no selected entrance the result is empty, so nothing is rendered and no floor can be
  /// added. The query is deferred, so each enumeration reads the current _floors and selection.
  /// </summary>
  private IEnumerable<BuildingFloorRecord> VisibleFloors()
  {
    return !_selectedEntranceId.HasValue
        ? []
        : _floors.Where(item => item.EntranceID == _selectedEntranceId.Value);
  }

  private void RefreshEntranceSelector()
  {
    // Returns early if the XAML controls are not created yet, since this can be called during
    // language setup.
    if (EntranceSelector is null)
    {
      return;
    }

    // The flag stops EntranceSelector_SelectionChanged from treating the ItemsSource and
    // SelectedItem assignments below as a user choice. That handler calls this method again, so
    // without the flag the handler would re-enter and could overwrite the selection.
    _isUpdatingEntranceSelector = true;
    // The main entrance comes first because true sorts before false in descending order. Ties are
    // broken by SortOrder, then by code ignoring case.
    var items = _entrances
        .OrderByDescending(item => item.IsMain)
        .ThenBy(item => item.SortOrder)
        .ThenBy(item => item.Code, StringComparer.CurrentCultureIgnoreCase)
        .Select(item => new BuildingEntranceListItem(item, EntranceDisplayName(item)))
        .ToList();
    EntranceSelector.ItemsSource = items;
    // If the selected ID is null or matches no entrance, the selector shows no selection.
    EntranceSelector.SelectedItem = items.FirstOrDefault(item => item.Entrance.ID == _selectedEntranceId);
    _isUpdatingEntranceSelector = false;
    // Edit, archive and both add-floor buttons are enabled only while an entrance is selected.
    EditEntranceButton.IsEnabled = _selectedEntranceId.HasValue;
    ArchiveEntranceButton.IsEnabled = _selectedEntranceId.HasValue;
    AddAboveGroundFloorButton.IsEnabled = _selectedEntranceId.HasValue;
    AddBelowGroundFloorButton.IsEnabled = _selectedEntranceId.HasValue;
  }

  /// <summary>
  /// Example in English: a main entrance with a blank name, code "B" and address suffix " 12 "
  /// shows as "Entrance B · 12 (main)". A set name is trimmed and used instead of the code.
  /// </summary>
  private string EntranceDisplayName(BuildingEntranceRecord entrance)
  {
    var name = string.IsNullOrWhiteSpace(entrance.Name)
        ? _localization.Format("Влез {0}", "Entrance {0}", entrance.Code)
        : entrance.Name.Trim();

    if (!string.IsNullOrWhiteSpace(entrance.AddressSuffix))
    {
      name += $" · {entrance.AddressSuffix.Trim()}";
    }

    return entrance.IsMain
        ? _localization.Format("{0} (главен)", "{0} (main)", name)
        : name;
  }

  private void EntranceSelector_SelectionChanged(object sender, SelectionChangedEventArgs e)
  {
    if (_isUpdatingEntranceSelector)
    {
      return;
    }

    // Floor and element selections are cleared because they belonged to the previous entrance. The
    // selector is then refreshed to update the button states.
    _selectedEntranceId = (EntranceSelector.SelectedItem as BuildingEntranceListItem)?.Entrance.ID;
    _selectedFloorId = null;
    _selectedElementId = null;
    _selectedElementDetails = null;
    RefreshEntranceSelector();
    RenderFloors();
    RenderSelectionDetails();
    _hostedRegistryWindow?.SetScopeContext(_selectedEntranceId, null);
  }

  private async void AddEntranceButton_Click(object sender, RoutedEventArgs e)
  {
    await RunFloorActionAsync(async () =>
    {
      var draft = await ShowEntranceEditorAsync(null);
      // A null draft means the editor was cancelled, so nothing is registered.
      if (draft is null)
      {
        return;
      }

      var created = await _entranceService.RegisterAsync(
          _building.ID,
          draft.Code,
          draft.Name,
          draft.AddressSuffix,
          draft.IsMain,
          draft.SortOrder);
      // The new entrance's ID is stored before LoadFloorsAsync runs, so it is the selected
      // entrance during the reload.
      _selectedEntranceId = created.ID;
      await LoadFloorsAsync();
    });
  }

  private async void EditEntranceButton_Click(object sender, RoutedEventArgs e)
  {
    await RunFloorActionAsync(async () =>
    {
      // existing is null when no entrance is selected or the selected ID is no longer in the list.
      var existing = _entrances.FirstOrDefault(item => item.ID == _selectedEntranceId);
      if (existing is null)
      {
        return;
      }

      var updated = await ShowEntranceEditorAsync(existing);
      if (updated is null)
      {
        return;
      }

      await _entranceService.UpdateAsync(updated);
      await LoadFloorsAsync();
    });
  }

  private async void ArchiveEntranceButton_Click(object sender, RoutedEventArgs e)
  {
    await RunFloorActionAsync(async () =>
    {
      if (!_selectedEntranceId.HasValue)
      {
        return;
      }

      // Archiving is refused while the entrance still has floors in the loaded list. The user is
      // told to archive its floors and elements first.
      var visibleCount = _floors.Count(item => item.EntranceID == _selectedEntranceId.Value);
      if (visibleCount > 0)
      {
        await ShowInformationAsync(
            T("Влезот има катови", "Entrance has floors"),
            T(
                "Прво архивирајте ги сите катови и елементи од овој влез. Архивирањето на влезот не дозволува нови поставки кон неговата структура.",
                "Archive all floors and elements in this entrance first. Archiving the entrance does not allow new placements in its structure."));
        return;
      }

      // The selection is cleared after archiving, since the archived entrance is no longer a valid
      // selection target.
      await _entranceService.ArchiveAsync(_entrances.First(item => item.ID == _selectedEntranceId.Value));
      _selectedEntranceId = null;
      await LoadFloorsAsync();
    });
  }

  /// <summary>
  /// A null source opens the editor in create mode, with a suggested code and a sort order of
  /// entrance count + 1. Otherwise the editor is pre-filled from source. The result is a new
  /// record, or null if the user cancels.
  /// </summary>
  private async Task<BuildingEntranceRecord?> ShowEntranceEditorAsync(BuildingEntranceRecord? source)
  {
    var codeBox = new TextBox
    {
      Header = T("ID / шифра", "ID / code"),
      Text = source?.Code ?? NextEntranceCode()
    };
    var nameBox = new TextBox
    {
      Header = T("Име на влез", "Entrance name"),
      Text = source?.Name ?? string.Empty,
      PlaceholderText = T("Пр. Северен влез", "For example North entrance")
    };
    var addressBox = new TextBox
    {
      Header = T("Адресен суфикс", "Address suffix"),
      Text = source?.AddressSuffix ?? string.Empty,
      PlaceholderText = T("бр. 1 / влез А", "No. 1 / entrance A")
    };
    var mainBox = new CheckBox
    {
      Content = T("Главен влез", "Main entrance"),
      IsChecked = source?.IsMain == true
    };
    // The sort order is limited to 0–9999. It defaults to the existing value, or to entrance count
    // + 1 for a new entrance (for example 4 when three entrances exist).
    var sortBox = new NumberBox
    {
      Header = T("Редослед", "Sort order"),
      Minimum = 0,
      Maximum = 9999,
      Value = source?.SortOrder ?? _entrances.Count + 1,
      SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Inline
    };
    var errorText = new TextBlock
    {
      Foreground = (Brush)Application.Current.Resources["SystemFillColorCriticalBrush"],
      TextWrapping = TextWrapping.Wrap,
      Visibility = Visibility.Collapsed
    };
    var panel = new StackPanel
    {
      Width = 440,
      Spacing = 12,
      Children =
        {
          new TextBlock
          {
            Text = source is null
                ? T("Нов влез", "New entrance")
                : T("Изменете го влезот", "Edit the entrance"),
            Style = (Style)Application.Current.Resources["SubtitleTextBlockStyle"]
          },
          codeBox,
          nameBox,
          addressBox,
          mainBox,
          sortBox,
          errorText
        }
    };

    var dialog = CreateEditorDialog(
        source is null ? T("Додај влез", "Add entrance") : T("Измени влез", "Edit entrance"),
        panel);
    // The dialog is shown again as long as the primary button is pressed with a blank code. The
    // error text then stays visible. Any other result ends the loop and returns null.
    while (await ShowEditorDialogAsync(dialog) == ContentDialogResult.Primary)
    {
      if (string.IsNullOrWhiteSpace(codeBox.Text))
      {
        errorText.Text = T("ID / шифрата на влезот е задолжителна.", "The entrance ID / code is required.");
        errorText.Visibility = Visibility.Visible;
        continue;
      }

      // ID 0 marks a new entrance. The archive state is copied from source, so editing does not
      // change it.
      return new BuildingEntranceRecord
      {
        ID = source?.ID ?? 0,
        BuildingID = _building.ID,
        Code = codeBox.Text.Trim(),
        Name = nameBox.Text.Trim(),
        AddressSuffix = addressBox.Text.Trim(),
        IsMain = mainBox.IsChecked == true,
        SortOrder = double.IsNaN(sortBox.Value)
            ? source?.SortOrder ?? _entrances.Count + 1
            : Convert.ToInt32(Math.Round(sortBox.Value, MidpointRounding.AwayFromZero)),
        IsArchived = source?.IsArchived == true,
        ArchivedAt = source?.ArchivedAt
      };
    }

    return null;
  }

  /// <summary>
  /// Returns the first letter A–Z not already used as a code, ignoring case; with codes "A" and "b"
  /// taken it returns "C". Once all 26 letters are used it falls back to entrance count + 1 as
  /// invariant digits, for example "27".
  /// </summary>
  private string NextEntranceCode()
  {
    for (var index = 0; index < 26; index++)
    {
      var candidate = ((char)('A' + index)).ToString();
      if (_entrances.All(item => !item.Code.Equals(candidate, StringComparison.OrdinalIgnoreCase)))
      {
        return candidate;
      }
    }

    return (_entrances.Count + 1).ToString(System.Globalization.CultureInfo.InvariantCulture);
  }

  private async Task ShowInformationAsync(string title, string message)
  {
    // XamlRoot ties the dialog to this window's content so it can be shown. The dialog has only an
    // OK button.
    var dialog = new ContentDialog
    {
      XamlRoot = Content.XamlRoot,
      Title = title,
      Content = new TextBlock
      {
        Text = message,
        TextWrapping = TextWrapping.Wrap,
        MaxWidth = 460
      },
      PrimaryButtonText = T("Во ред", "OK"),
      DefaultButton = ContentDialogButton.Primary
    };
    await dialog.ShowAsync();
  }

  private async Task AddAboveGroundFloorAsync()
  {
    if (!_selectedEntranceId.HasValue)
    {
      return;
    }

    // Floor 0 counts as above ground, so "above" means FloorNumber ≥ 0.
    var aboveItems = VisibleFloors().Where(item => item.FloorNumber >= 0).ToList();
    int floorNumber;
    var suggestionUnavailable = false;
    // With no above-ground floor yet, the user picks the starting number, and RegisterAsync is
    // told that no number could be suggested. A cancelled prompt adds nothing.
    if (aboveItems.Count == 0)
    {
      var initialNumber = await AskInitialFloorNumberAsync();
      if (initialNumber is null)
      {
        return;
      }

      floorNumber = initialNumber.Value;
      suggestionUnavailable = true;
    }
    else
    {
      // The next floor continues from the highest one; with floors 0, 1 and 2 it registers 3.
      floorNumber = aboveItems.Max(item => item.FloorNumber) + 1;
    }

    await _floorService.RegisterAsync(_building.ID, _selectedEntranceId.Value, floorNumber, suggestionUnavailable);
    await LoadFloorsAsync();

  }

  private async Task AddBelowGroundFloorAsync()
  {
    if (!_selectedEntranceId.HasValue)
    {
      return;
    }

    var belowItems = VisibleFloors().Where(item => item.FloorNumber < 0).ToList();
    // The first basement is -1, and each later one goes one below the lowest; with -1 and -2
    // present it registers -3. No prompt is shown, so the flag passed is false.
    var floorNumber = belowItems.Count == 0 ? -1 : belowItems.Min(item => item.FloorNumber) - 1;
    await _floorService.RegisterAsync(_building.ID, _selectedEntranceId.Value, floorNumber, false);
    await LoadFloorsAsync();
  }

  private async Task<int?> AskInitialFloorNumberAsync()
  {
    // The starting floor can be from -10 to 100 and defaults to 0.
    var numberBox = new NumberBox
    {
      Header = T("Приземен кат", "Ground floor"),
      Minimum = -10,
      Maximum = 100,
      Value = 0,
      SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Inline
    };
    var dialog = new ContentDialog
    {
      XamlRoot = Content.XamlRoot,
      Title = T("Прво регистрирајте го 0. кат", "Register floor 0 first"),
      Content = numberBox,
      PrimaryButtonText = T("Регистрирај", "Register"),
      SecondaryButtonText = T("Откажи", "Cancel"),
      DefaultButton = ContentDialogButton.Primary
    };
    // The NumberBox value is a double, so it is rounded half away from zero before conversion; 2.5
    // becomes 3 and -2.5 becomes -3. Any button other than the primary one, or an empty value,
    // yields null.
    return await dialog.ShowAsync() == ContentDialogResult.Primary && !double.IsNaN(numberBox.Value)
        ? Convert.ToInt32(Math.Round(numberBox.Value, MidpointRounding.AwayFromZero))
        : null;
  }

  private void RenderFloors()
  {
    // Returns early if the panels are not created yet, since ApplyLanguage and selection changes
    // can call this early.
    if (AboveGroundFloorsPanel is null || BelowGroundFloorsPanel is null)
    {
      return;
    }

    // Both panels are emptied and rebuilt from VisibleFloors on every call, so the panels only
    // ever show the selected entrance.
    AboveGroundFloorsPanel.Children.Clear();
    BelowGroundFloorsPanel.Children.Clear();

    // Descending order puts the highest floor at the top, for example 2, 1, 0.
    foreach (var floor in VisibleFloors().Where(item => item.FloorNumber >= 0).OrderByDescending(item => item.FloorNumber))
    {
      AboveGroundFloorsPanel.Children.Add(CreateFloorPanel(floor));
    }

    // Basements are also descending, so -1 sits above -2, directly under the above-ground panel.
    foreach (var floor in VisibleFloors().Where(item => item.FloorNumber < 0).OrderByDescending(item => item.FloorNumber))
    {
      BelowGroundFloorsPanel.Children.Add(CreateFloorPanel(floor));
    }
  }
}
