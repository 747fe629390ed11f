using System.Globalization;
using Microsoft.UI.Xaml.Controls;

namespace Root.WinUI.Controls;

/// <summary>
/// A button that shows one date (dd.MM.yyyy) and opens a calendar in a flyout to choose another.
/// SelectedDate is a DateTimeOffset; until a date is chosen or set, HasSelectedDate is false and
/// the button shows a dash. LanguageCode (the server language code, "mk", "en", ...) sets the
/// language of the calendar. An optional Header is shown above the date inside the button.
/// The Root.WinUI control library is not part of this checkout; this is the part of it the app
/// uses.
/// </summary>
public sealed class RootDatePickerButton : Button
{
    public static readonly DependencyProperty SelectedDateProperty =
        DependencyProperty.Register(nameof(SelectedDate), typeof(DateTimeOffset), typeof(RootDatePickerButton),
            new PropertyMetadata(default(DateTimeOffset), (d, e) => ((RootDatePickerButton)d).OnSelectedDateChanged()));

    public static readonly DependencyProperty LanguageCodeProperty =
        DependencyProperty.Register(nameof(LanguageCode), typeof(string), typeof(RootDatePickerButton),
            new PropertyMetadata(string.Empty, (d, e) => ((RootDatePickerButton)d).ApplyLanguage()));

    private readonly TextBlock _headerText = new() { FontSize = 12, Opacity = 0.7, Visibility = Visibility.Collapsed };
    private readonly TextBlock _dateText = new() { Text = "—" };
    private readonly CalendarView _calendar = new() { SelectionMode = CalendarViewSelectionMode.Single };
    private readonly Flyout _flyout = new();
    private bool _syncingCalendar;

    public RootDatePickerButton()
    {
        var content = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 10 };
        var texts = new StackPanel { VerticalAlignment = VerticalAlignment.Center };
        texts.Children.Add(_headerText);
        texts.Children.Add(_dateText);
        content.Children.Add(texts);
        content.Children.Add(new FontIcon { Glyph = "\uE787", FontSize = 14, VerticalAlignment = VerticalAlignment.Center });
        Content = content;
        HorizontalContentAlignment = HorizontalAlignment.Left;
        _calendar.SelectedDatesChanged += Calendar_SelectedDatesChanged;
        _flyout.Content = _calendar;
        Flyout = _flyout;
    }

    /// <summary>Raised after SelectedDate changes, from code or from the calendar.</summary>
    public event EventHandler? SelectedDateChanged;

    public DateTimeOffset SelectedDate
    {
        get => (DateTimeOffset)GetValue(SelectedDateProperty);
        set => SetValue(SelectedDateProperty, value);
    }

    public string LanguageCode
    {
        get => (string)GetValue(LanguageCodeProperty);
        set => SetValue(LanguageCodeProperty, value);
    }

    /// <summary>True once a date has been set; the default DateTimeOffset means "no date".</summary>
    public bool HasSelectedDate => SelectedDate != default;

    /// <summary>The caption shown above the date; empty hides it.</summary>
    public string Header
    {
        get => _headerText.Text;
        set
        {
            _headerText.Text = value ?? string.Empty;
            _headerText.Visibility = string.IsNullOrEmpty(value) ? Visibility.Collapsed : Visibility.Visible;
        }
    }

    private void OnSelectedDateChanged()
    {
        _dateText.Text = HasSelectedDate ? SelectedDate.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture) : "—";
        _syncingCalendar = true;
        try
        {
            _calendar.SelectedDates.Clear();
            if (HasSelectedDate)
            {
                _calendar.SelectedDates.Add(SelectedDate);
                _calendar.SetDisplayDate(SelectedDate);
            }
        }
        finally { _syncingCalendar = false; }
        SelectedDateChanged?.Invoke(this, EventArgs.Empty);
    }

    private void Calendar_SelectedDatesChanged(CalendarView sender, CalendarViewSelectedDatesChangedEventArgs args)
    {
        if (_syncingCalendar || args.AddedDates.Count == 0) return;
        // The chosen day keeps the local offset, as dates set from code do.
        var day = args.AddedDates[0].Date;
        _flyout.Hide();
        SelectedDate = new DateTimeOffset(day);
    }

    private void ApplyLanguage()
    {
        if (string.IsNullOrWhiteSpace(LanguageCode)) return;
        try { _calendar.Language = LanguageCode; }
        catch (ArgumentException) { /* a language the calendar does not know keeps the previous one */ }
    }
}
