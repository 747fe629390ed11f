using BrileTra.Models;
using BrileTra.Services;

namespace BrileTra.Views;

/// <summary>
/// Every text is translated once at construction, so after a language change the items must be
/// rebuilt to show the new language.
/// </summary>
public sealed class HousingLawTaskViewItem(HousingLawTask task, LocalizationService localization)
{
    public string Id { get; } = task.Id;

    public string Title { get; } = localization.Translate(task.TitleMk, task.TitleEn);

    public string Details { get; } = localization.Translate(task.DetailsMk, task.DetailsEn);

    public string LawReference { get; } = localization.Translate(task.LawReferenceMk, task.LawReferenceEn);

    /// <summary>
    /// A missing or relative source link yields null rather than throwing, so the item can still be
    /// shown without a link.
    /// </summary>
    public Uri? SourceUri { get; } = Uri.TryCreate(task.SourceUrl, UriKind.Absolute, out var uri) ? uri : null;

    public string KindText { get; } = task.Kind == "remove"
        ? localization.Translate("СТРОГО ДА СЕ ОТСТРАНИ", "MUST BE REMOVED")
        : localization.Translate("ЗА ИЗРАБОТКА", "TO IMPLEMENT");

    public string StatusText { get; } = task.Status == "done"
        ? localization.Translate("ЗАВРШЕНО", "COMPLETED")
        : localization.Translate("ОТВОРЕНО", "OPEN");

    /// <summary>
    /// Any priority other than critical, high or medium, including null, is shown as low.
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
    /// Completed tasks are always green, whatever their kind; only open tasks take red for "remove"
    /// or indigo for "implement".
    /// </summary>
    public Microsoft.UI.Xaml.Media.Brush AccentBrush { get; } = new Microsoft.UI.Xaml.Media.SolidColorBrush(task.Status == "done"
        ? Windows.UI.Color.FromArgb(255, 16, 124, 16)
        : task.Kind == "remove"
            ? Windows.UI.Color.FromArgb(255, 196, 43, 28)
            : Windows.UI.Color.FromArgb(255, 91, 95, 199));
}
