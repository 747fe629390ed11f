using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using root;

namespace BrileTra.Views;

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
        // The caption inset keeps the custom title bar clear of the system caption buttons once
        // content extends into the title bar.
        title.UpdateCaptionInset(AppWindow.TitleBar.RightInset);
        SetTitleBar(title.DragRegion);

        var layout = new Grid();
        // The first row is sized to hold the custom title bar; the workspace view fills the
        // remaining space.
        layout.RowDefinitions.Add(new RowDefinition { Height = new GridLength(64) });
        layout.RowDefinitions.Add(new RowDefinition());
        layout.Children.Add(title);
        var view = new HousingWorkspaceView(localization, gateway, connection, building, this, section, residentId, false);
        _view = view;
        Grid.SetRow(view, 1);
        layout.Children.Add(view);
        Content = layout;

        // The shared localization service is switched first, so the title and the view read the
        // new language when they re-translate.
        title.LanguageChanged += (_, language) =>
        {
            localization.SetLanguage(language);
            title.SetLanguage(language);
            title.Title = localization.Translate("Месечно работење", "Monthly operations");
            view.Relocalize();
        };
        AppWindow.Resize(new Windows.Graphics.SizeInt32(1380, 920));
        var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
        // The icon is optional: if the file is absent the default window icon stays.
        if (File.Exists(iconPath))
            AppWindow.SetIcon(iconPath);
    }
}
