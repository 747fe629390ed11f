/*
 * Shows a list of housing-law tasks read from a JSON store, with per-category counts, a filter box
 * and a button on each task that toggles its status. The constructor sets up the custom title bar,
 * theme, language and window size, and the first `Loaded` event triggers the initial load. Each
 * load or save replaces `_document`. `RefreshView` then derives the counts and a filtered, sorted
 * copy in `_visibleTasks`, which is bound to the list. Filter and language changes only re-run
 * `RefreshView`, while toggling a status rereads the file before saving. System color and window
 * changes are marshalled to the dispatcher, and `Closed` detaches those handlers once.
 */
using System;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using BrileTra.Models;
using BrileTra.Services;
using TranslateX;
using Windows.Graphics;
using Windows.UI.ViewManagement;

namespace BrileTra.Views
{
    public sealed partial class HousingLawTasksWindow : Window
    {
        private readonly HousingLawTaskStore _store = new();
        private readonly LocalizationService _localization;
        /// <summary>
        /// The list is bound to this one instance, which is cleared and refilled in place rather
        /// than replaced, so the binding set in the constructor stays valid.
        /// </summary>
        private readonly ObservableCollection<HousingLawTaskViewItem> _visibleTasks = new();
        private readonly UISettings _uiSettings = new();
        private readonly AccessibilitySettings _accessibilitySettings = new();

        /// <summary>
        /// Stays null until the first successful load, and while it is null `RefreshView` shows
        /// zero counts and no items.
        /// </summary>
        private HousingLawTaskDocument? _document;
        /// <summary>
        /// Holds one of the filter tags "remaining", "done", "remove" or "all". Any other value
        /// falls to the default arm of `MatchesActiveFilter` and shows every task.
        /// </summary>
        private string _activeFilter = "remaining";
        /// <summary>
        /// Set while the filter items are rebuilt so the resulting `SelectionChanged` events do not
        /// overwrite `_activeFilter`.
        /// </summary>
        private bool _isUpdatingFilter;
        private bool _isClosed;

        public HousingLawTasksWindow(LocalizationService localization)
        {
            _localization = localization;

            InitializeComponent();

            ExtendsContentIntoTitleBar = true;
            SetTitleBar(AppTitleBar.DragRegion);
            AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;

            var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
            if (File.Exists(iconPath))
                AppWindow.SetIcon(iconPath);

            // The binding is set before `ApplyLanguage`, which already calls `RefreshView`. At
            // this point `_document` is still null, so only the zero state is shown.
            TasksList.ItemsSource = _visibleTasks;

            ApplySystemTheme();
            ApplyLanguage();

            // The window is resized first because `CenterWindow` computes its position from the
            // current `AppWindow.Size`.
            AppWindow.Resize(new SizeInt32(1180, 780));
            CenterWindow();

            // Loading waits for the visual tree, so the constructor itself never touches the file.
            WindowRoot.Loaded += WindowRoot_Loaded;
            AppWindow.Changed += AppWindow_Changed;
            _uiSettings.ColorValuesChanged += UISettings_ColorValuesChanged;
            Closed += HousingLawTasksWindow_Closed;
        }

        public void SetLanguage(LanguageX language)
        {
            _localization.SetLanguage(language);
            ApplyLanguage();
        }

        private async void WindowRoot_Loaded(object sender, RoutedEventArgs e)
        {
            // The handler detaches itself so that a later `Loaded` event cannot trigger a second
            // automatic load.
            WindowRoot.Loaded -= WindowRoot_Loaded;
            await LoadTasksAsync();
        }

        private void ApplyLanguage()
        {
            WindowRoot.FlowDirection = _localization.IsRightToLeft
                ? FlowDirection.RightToLeft
                : FlowDirection.LeftToRight;

            Title = T("Законски задачи", "Housing-law tasks");
            AppTitleBar.Title = Title;
            AppTitleBar.Subtitle = T("Усогласување на VelriMex 2", "VelriMex 2 compliance");
            AppTitleBar.SetLanguage(_localization.CurrentLanguage);

            PageTitleText.Text = T("План за усогласување со Законот за домување",
                "Housing Law compliance plan");
            PageSubtitleText.Text = T(
                "Работна листа со законски приоритети. Завршените задачи остануваат видливи, а критичните судири се одвоени како работи што мора да се отстранат.",
                "Working list of legal priorities. Completed items remain visible, while critical conflicts are separated as behavior that must be removed.");

            RemainingLabelText.Text = T("Останува за изработка", "Remaining to implement");
            CompletedLabelText.Text = T("Завршено", "Completed");
            RemoveLabelText.Text = T("Строго да се отстрани", "Must be removed");
            RefreshButton.Content = T("Освежи", "Refresh");
            OpenFileButton.Content = T("Отвори JSON", "Open JSON");
            EmptyText.Text = T("Нема задачи во овој приказ.", "There are no tasks in this view.");
            MessageBar.Title = T("Законски задачи", "Housing-law tasks");

            // The filter items are recreated because their captions are language-specific.
            // `RefreshView` then rebuilds every view item with the current localization.
            RebuildFilterItems();
            RefreshView();
        }

        private void RebuildFilterItems()
        {
            _isUpdatingFilter = true;
            FilterBox.Items.Clear();
            FilterBox.Items.Add(new ComboBoxItem { Content = T("Останува за изработка", "Remaining to implement"), Tag = "remaining" });
            FilterBox.Items.Add(new ComboBoxItem { Content = T("Завршено", "Completed"), Tag = "done" });
            FilterBox.Items.Add(new ComboBoxItem { Content = T("Строго да се отстрани", "Must be removed"), Tag = "remove" });
            FilterBox.Items.Add(new ComboBoxItem { Content = T("Сите задачи", "All tasks"), Tag = "all" });

            // The previous choice is restored by matching the tag ordinally. If no tag matches,
            // `SelectedItem` becomes null and `_activeFilter` keeps its value.
            FilterBox.SelectedItem = FilterBox.Items
                .OfType<ComboBoxItem>()
                .FirstOrDefault(item => string.Equals(item.Tag as string, _activeFilter, StringComparison.Ordinal));

            _isUpdatingFilter = false;
        }

        /// <summary>
        /// On failure `_document` keeps its previous value, so the last good list stays on screen
        /// beneath the error.
        /// </summary>
        private async Task LoadTasksAsync()
        {
            SetBusy(true);
            try
            {
                _document = await _store.LoadAsync();
                // A successful load hides any error left over from an earlier attempt.
                MessageBar.IsOpen = false;
                RefreshView();
            }
            catch (Exception ex)
            {
                ShowError(T("Листата не може да се вчита. Проверете ја JSON-датотеката. ",
                    "The list could not be loaded. Check the JSON file. ") + ex.Message);
            }
            finally
            {
                SetBusy(false);
            }
        }

        private void RefreshView()
        {
            if (_document == null)
            {
                RemainingCountText.Text = "0";
                CompletedCountText.Text = "0";
                RemoveCountText.Text = "0";
                VisibleCountText.Text = T("0 задачи", "0 tasks");
                DataPathText.Text = _store.DataFilePath;
                return;
            }

            var tasks = _document.Tasks;
            RemainingCountText.Text = tasks.Count(task => task.Kind == "implement" && task.Status == "todo").ToString();
            CompletedCountText.Text = tasks.Count(task => task.Status == "done").ToString();
            RemoveCountText.Text = tasks.Count(task => task.Kind == "remove" && task.Status == "todo").ToString();

            // Open tasks come before done ones, then removals before other kinds, then by
            // priority, then by Id ignoring case. For example, a done critical task sorts after an
            // open medium one.
            var visible = tasks
                .Where(MatchesActiveFilter)
                .OrderBy(task => task.Status == "done" ? 1 : 0)
                .ThenBy(task => task.Kind == "remove" ? 0 : 1)
                .ThenBy(task => PriorityOrder(task.Priority))
                .ThenBy(task => task.Id, StringComparer.OrdinalIgnoreCase)
                .Select(task => new HousingLawTaskViewItem(task, _localization))
                .ToArray();

            _visibleTasks.Clear();
            foreach (var task in visible)
                _visibleTasks.Add(task);

            VisibleCountText.Text = _localization.Format(
                "Прикажани: {0} од {1}",
                "Showing: {0} of {1}",
                _visibleTasks.Count,
                tasks.Count);
            EmptyPanel.Visibility = _visibleTasks.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
            DataPathText.Text = _localization.Format(
                "Датотека што ја следиме: {0}",
                "Tracked file: {0}",
                _store.DataFilePath);
        }

        /// <summary>
        /// Uses the same predicates as the counters above, so for the first three filters the shown
        /// total equals the matching counter.
        /// </summary>
        private bool MatchesActiveFilter(HousingLawTask task)
        {
            return _activeFilter switch
            {
                "remaining" => task.Kind == "implement" && task.Status == "todo",
                "done" => task.Status == "done",
                "remove" => task.Kind == "remove" && task.Status == "todo",
                _ => true
            };
        }

        /// <summary>
        /// Any priority outside the three known values, null included, ranks last as 3.
        /// </summary>
        private static int PriorityOrder(string priority)
        {
            return priority switch
            {
                "critical" => 0,
                "high" => 1,
                "medium" => 2,
                _ => 3
            };
        }

        private void FilterBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Ignores programmatic changes during a rebuild, and ignores items without a string
            // tag.
            if (_isUpdatingFilter || FilterBox.SelectedItem is not ComboBoxItem item || item.Tag is not string filter)
                return;

            _activeFilter = filter;
            RefreshView();
        }

        private async void RefreshButton_Click(object sender, RoutedEventArgs e)
        {
            await LoadTasksAsync();
        }

        private async void OpenFileButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (!File.Exists(_store.DataFilePath))
                    await _store.LoadAsync();

                // `UseShellExecute` hands the path to the shell, so the file opens in whatever
                // application is associated with it. Any failure lands in the catch below.
                Process.Start(new ProcessStartInfo
                {
                    FileName = _store.DataFilePath,
                    UseShellExecute = true
                });
            }
            catch (Exception ex)
            {
                ShowError(T("JSON-датотеката не може да се отвори. ",
                    "The JSON file could not be opened. ") + ex.Message);
            }
        }

        /// <summary>
        /// The task Id comes from the button's `Tag`. Each click acts on a fresh read of the file
        /// rather than on `_document`, so edits made to the JSON outside the window are kept.
        /// </summary>
        private async void TaskStatusButton_Click(object sender, RoutedEventArgs e)
        {
            if (sender is not Button { Tag: string taskId } button)
                return;

            // The clicked button stays disabled until the round trip finishes, so repeated clicks
            // cannot overlap on the same task.
            button.IsEnabled = false;
            SetBusy(true);
            try
            {
                var latestDocument = await _store.LoadAsync();
                var task = latestDocument.Tasks.FirstOrDefault(candidate =>
                    string.Equals(candidate.Id, taskId, StringComparison.OrdinalIgnoreCase));

                if (task == null)
                    throw new InvalidDataException(T("Задачата веќе не постои во датотеката.",
                        "The task no longer exists in the file."));

                task.Status = task.Status == "done" ? "todo" : "done";
                await _store.SaveAsync(latestDocument);

                // `_document` is replaced only after the save succeeds. If the read or the save
                // fails, the window keeps showing the previous state.
                _document = latestDocument;
                MessageBar.IsOpen = false;
                RefreshView();
            }
            catch (Exception ex)
            {
                ShowError(T("Статусот не може да се зачува. ",
                    "The status could not be saved. ") + ex.Message);
            }
            finally
            {
                button.IsEnabled = true;
                SetBusy(false);
            }
        }

        /// <summary>
        /// Only the refresh and open buttons are disabled. The filter and the other task buttons
        /// stay usable while busy.
        /// </summary>
        private void SetBusy(bool isBusy)
        {
            BusyRing.IsActive = isBusy;
            RefreshButton.IsEnabled = !isBusy;
            OpenFileButton.IsEnabled = !isBusy;
        }

        private void ShowError(string message)
        {
            MessageBar.Severity = InfoBarSeverity.Error;
            MessageBar.Message = message;
            MessageBar.IsOpen = true;
        }

        private void AppTitleBar_LanguageChanged(object? sender, LanguageX language)
        {
            _localization.SetLanguage(language);
            ApplyLanguage();
        }

        private string T(string macedonian, string english)
        {
            return _localization.Translate(macedonian, english);
        }

        private void ApplySystemTheme()
        {
            // In high contrast the theme is left to the system.
            if (_accessibilitySettings.HighContrast)
            {
                WindowRoot.RequestedTheme = ElementTheme.Default;
            }
            else
            {
                var background = _uiSettings.GetColorValue(UIColorType.Background);
                // The sum of the channels runs from 0 to 765, and 382 is about its midpoint. A
                // white background gives 765 and selects Light, while black gives 0 and selects
                // Dark.
                var brightness = background.R + background.G + background.B;
                WindowRoot.RequestedTheme = brightness > 382 ? ElementTheme.Light : ElementTheme.Dark;
            }

            ConfigureSystemCaptionButtons();
        }

        /// <summary>
        /// Does nothing where title-bar customization is unsupported. Otherwise the caption buttons
        /// get transparent backgrounds and the system foreground color, using alpha 155 when
        /// inactive, 24 on hover and 42 when pressed.
        /// </summary>
        private void ConfigureSystemCaptionButtons()
        {
            if (!AppWindowTitleBar.IsCustomizationSupported())
                return;

            var titleBar = AppWindow.TitleBar;
            var foreground = _uiSettings.GetColorValue(UIColorType.Foreground);

            titleBar.ButtonBackgroundColor = Windows.UI.Color.FromArgb(0, 0, 0, 0);
            titleBar.ButtonInactiveBackgroundColor = Windows.UI.Color.FromArgb(0, 0, 0, 0);
            titleBar.ButtonForegroundColor = foreground;
            titleBar.ButtonInactiveForegroundColor = Windows.UI.Color.FromArgb(155, foreground.R, foreground.G, foreground.B);
            titleBar.ButtonHoverBackgroundColor = Windows.UI.Color.FromArgb(24, foreground.R, foreground.G, foreground.B);
            titleBar.ButtonPressedBackgroundColor = Windows.UI.Color.FromArgb(42, foreground.R, foreground.G, foreground.B);
            titleBar.ButtonHoverForegroundColor = foreground;
            titleBar.ButtonPressedForegroundColor = foreground;

            UpdateCaptionInset();
        }

        private void UISettings_ColorValuesChanged(UISettings sender, object args)
        {
            // `UISettings` can raise this event off the UI thread, so the theme update is queued
            // onto the window's dispatcher.
            DispatcherQueue.TryEnqueue(ApplySystemTheme);
        }

        private void AppWindow_Changed(AppWindow sender, AppWindowChangedEventArgs args)
        {
            // Window changes such as resizing or maximizing can change the space taken by the
            // caption buttons, so the inset is recomputed on the UI thread.
            DispatcherQueue.TryEnqueue(UpdateCaptionInset);
        }

        private void UpdateCaptionInset()
        {
            // Passes the width reserved by the system caption buttons on the right, so the custom
            // title bar can keep its content clear of them.
            AppTitleBar.UpdateCaptionInset(AppWindow.TitleBar.RightInset);
        }

        private void CenterWindow()
        {
            // Falls back to the primary display when the window's own display cannot be found.
            DisplayArea? displayArea;
            try
            {
                displayArea = DisplayArea.GetFromWindowId(AppWindow.Id, DisplayAreaFallback.Primary);
            }
            catch (NotImplementedException)
            {
                // Uno's hosts have no display areas; the window stays where the system put it.
                return;
            }

            if (displayArea == null)
                return;

            var workArea = displayArea.WorkArea;
            // `Math.Max` pins a window that is too large to the work-area origin. With a work area
            // 1000 wide and the window at 1180, (1000 - 1180) / 2 is -90, so x becomes
            // `workArea.X`.
            var x = workArea.X + Math.Max(0, (workArea.Width - AppWindow.Size.Width) / 2);
            var y = workArea.Y + Math.Max(0, (workArea.Height - AppWindow.Size.Height) / 2);
            AppWindow.Move(new PointInt32(x, y));
        }

        private void HousingLawTasksWindow_Closed(object sender, WindowEventArgs args)
        {
            // Guards against a second `Closed` event, so the handlers are only detached once.
            if (_isClosed)
                return;

            _isClosed = true;
            AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
            AppWindow.Changed -= AppWindow_Changed;
            _uiSettings.ColorValuesChanged -= UISettings_ColorValuesChanged;
            Closed -= HousingLawTasksWindow_Closed;
        }
    }
}
