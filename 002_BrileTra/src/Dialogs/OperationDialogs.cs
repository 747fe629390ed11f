using BrileTra.Services;

namespace BrileTra.Dialogs;

/// <summary>
/// Content dialogs for adding and editing records, with a title looked up by key, the primary
/// button as the default and the window's XamlRoot.
/// </summary>
public static class OperationDialogs
{
    private static readonly Dictionary<string, (string Macedonian, string English)> Titles = new()
    {
        ["ContentDialogEditResidentTitle"] = ("Измени станар", "Edit resident"),
        ["ContentDialogAddResidentTitle"] = ("Додај станар", "Add resident"),
        ["ContentDialogAddStandardItemTitle"] = ("Додај стандардна ставка", "Add standard item"),
        ["ContentDialogEditStandardItemTitle"] = ("Измени стандардна ставка", "Edit standard item")
    };

    public static ContentDialog Create(Window owner, LocalizationService localization, string titleKey, UIElement content, bool primaryEnabled = true)
        => Build(owner, localization, titleKey, content, OperationDialogKind.Create, primaryEnabled);

    public static ContentDialog Edit(Window owner, LocalizationService localization, string titleKey, UIElement content, bool primaryEnabled = true)
        => Build(owner, localization, titleKey, content, OperationDialogKind.Edit, primaryEnabled);

    /// <summary>Makes the primary button the default one; an edit dialog that has no primary text yet gets "Save".</summary>
    public static ContentDialog ConfigureDefaultButton(ContentDialog dialog, OperationDialogKind kind)
    {
        dialog.DefaultButton = ContentDialogButton.Primary;
        if (string.IsNullOrEmpty(dialog.PrimaryButtonText))
            dialog.PrimaryButtonText = kind == OperationDialogKind.Create ? "Додај / Add" : "Зачувај / Save";
        return dialog;
    }

    private static ContentDialog Build(Window owner, LocalizationService localization, string titleKey, UIElement content,
        OperationDialogKind kind, bool primaryEnabled)
    {
        var title = Titles.TryGetValue(titleKey, out var text) ? localization.Translate(text.Macedonian, text.English) : localization.Text(titleKey);
        return ConfigureDefaultButton(new ContentDialog
        {
            // A building window shown inside the workspace has given its content away; its
            // dialogs then open on the root element that now sits in the workspace.
            XamlRoot = (owner as BrileTra.Views.BuildingWindow)?.DialogXamlRoot ?? owner.Content?.XamlRoot,
            Title = title,
            Content = content,
            PrimaryButtonText = kind == OperationDialogKind.Create ? localization.Translate("Додај", "Add") : localization.Translate("Зачувај", "Save"),
            CloseButtonText = localization.Text("Cancel"),
            IsPrimaryButtonEnabled = primaryEnabled
        }, kind);
    }
}
