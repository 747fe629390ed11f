/*
 * Builds a window for one building's monthly operations, plus a display wrapper that turns a
 * housing-law task into bilingual, bindable strings and a status colour. The window stacks a
 * custom title bar over a HousingWorkspaceView and forwards navigation and correction requests to
 * that view. On a language switch it updates the localization service first, then the title bar
 * and the view.
 */
using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using root;

namespace BrileTra.Views;

/// <summary>
/// Every property is computed once, at construction, in the language current at that moment, so
/// items must be recreated to follow a later language change.
/// </summary>
public sealed class HousingLawTaskViewItem(HousingLawTask task, LocalizationService localization)
{
    public string Id { get; } = task.Id;

    public string Title { get; } = localization.Translate(task.TitleMk, task.TitleEn);

    public string Details { get; } = localization.Translate(task.DetailsMk, task.DetailsEn);

    public string LawReference { get; } = localization.Translate(task.LawReferenceMk, task.LawReferenceEn);

    /// <summary>
    /// An empty, relative or malformed SourceUrl yields null instead of throwing.
    /// </summary>
    public Uri? SourceUri { get; } = Uri.TryCreate(task.SourceUrl, UriKind.Absolute, out var uri) ? uri : null;

    public string KindText { get; } = task.Kind == "remove"
        ? localization.Translate("СТРОГО ДА СЕ ОТСТРАНИ", "MUST BE REMOVED")
        : localization.Translate("ЗА ИЗРАБОТКА", "TO IMPLEMENT");

    public string StatusText { get; } = task.Status == "done"
        ? localization.Translate("ЗАВРШЕНО", "COMPLETED")
        : localization.Translate("ОТВОРЕНО", "OPEN");

    /// <summary>
    /// Any priority other than the three listed, including null, falls back to low priority.
    /// </summary>
    public string PriorityText { get; } = task.Priority switch
    {
        "critical" => localization.Translate("Критично", "Critical"),
        "high" => localization.Translate("Висок приоритет", "High priority"),
        "medium" => localization.Translate("Среден приоритет", "Medium priority"),
        _ => localization.Translate("Низок приоритет", "Low priority")
    };

    public string ToggleText { get; } = task.Status == "done"
        ? localization.Translate("Повторно отвори", "Reopen")
        : localization.Translate("Означи завршено", "Mark completed");

    /// <summary>
    /// Status takes precedence over kind, so a completed removal task shows the same green as any
    /// completed task. Open removals are red, and other open tasks are blue-violet.
    /// </summary>
    public Microsoft.UI.Xaml.Media.Brush AccentBrush { get; } = new Microsoft.UI.Xaml.Media.SolidColorBrush(task.Status == "done"
        ? Windows.UI.Color.FromArgb(255, 16, 124, 16)
        : task.Kind == "remove"
            ? Windows.UI.Color.FromArgb(255, 196, 43, 28)
            : Windows.UI.Color.FromArgb(255, 91, 95, 199));
}

public sealed class HousingOperationsWindow : Window
{
    private readonly HousingWorkspaceView _view;

    internal void RequestDeficiencyCorrection(BuildingCorrectionTarget target) => _view.RequestDeficiencyCorrection(target);

    public void NavigateToSection(string section) => _view.NavigateToSection(section);

    public void RequestCorrectionFocus(string code) => _view.RequestCorrectionFocus(code);

    public HousingOperationsWindow(
        LocalizationService localization,
        RootGateway gateway,
        User_Connection connection,
        Managed_Object building,
        string section = "billing",
        int? residentId = null)
    {
        ExtendsContentIntoTitleBar = true;
        var title = new VelriMexTitleBar
        {
            Title = localization.Translate("Месечно работење", "Monthly operations"),
            Subtitle = building.Name
        };
        title.SetLanguage(localization.CurrentLanguage);
        // Reserves room for the system caption buttons; the right inset is read only once, here.
        title.UpdateCaptionInset(AppWindow.TitleBar.RightInset);
        SetTitleBar(title.DragRegion);

        var layout = new Grid();
        // A fixed 64-pixel first row holds the title bar, and the second row takes the remaining
        // height for the workspace.
        layout.RowDefinitions.Add(new RowDefinition { Height = new GridLength(64) });
        layout.RowDefinitions.Add(new RowDefinition());
        layout.Children.Add(title);
        var view = new HousingWorkspaceView(localization, gateway, connection, building, this, section, residentId, false);
        _view = view;
        Grid.SetRow(view, 1);
        layout.Children.Add(view);
        Content = layout;

        title.LanguageChanged += (_, language) =>
        {
            // The service's language is set before re-translating, because the title text and the
            // view's Relocalize both translate through it.
            localization.SetLanguage(language);
            title.SetLanguage(language);
            title.Title = localization.Translate("Месечно работење", "Monthly operations");
            view.Relocalize();
        };
        AppWindow.Resize(new Windows.Graphics.SizeInt32(1380, 920));
        var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
        // If the icon file is missing, this step is skipped and the window keeps its default icon.
        if (File.Exists(iconPath))
            AppWindow.SetIcon(iconPath);
    }
}
