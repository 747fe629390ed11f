/*
 * A WinUI window where the logged-in user edits their profile: name, surname, phone, email,
 * username, an optional new password and a profile picture kept as a base64 string. The
 * constructor applies the language, title bar, size, position and system theme, subscribes to
 * window and color events, fills the fields and starts the picture preview without awaiting it.
 * Saving validates the input, sends one Update_User_Data through the gateway, copies the accepted
 * values back onto the caller's User object, raises ProfileSaved and closes. A language picked in
 * the title bar relocalizes the window at once and saves only the language id. All handlers share
 * _isClosed, which is set on Closed so that queued callbacks and late async continuations leave
 * the closed window's controls alone.
 */
using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Media.Imaging;
using root;
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;
using Windows.Storage;
using Windows.Storage.Pickers;
using System.Runtime.InteropServices.WindowsRuntime;
using Windows.Storage.Streams;
using Windows.UI.ViewManagement;

namespace BrileTra.Views;

public sealed partial class UserProfileWindow : Window
{
    /// <summary>
    /// The caller's User instance; after a successful save its fields are overwritten in place, so
    /// the caller sees the new values without reloading.
    /// </summary>
    private readonly User _user;
    private readonly RootGateway _gateway;
    private readonly LocalizationService _localization = new();
    private readonly UISettings _uiSettings = new();
    private readonly AccessibilitySettings _accessibilitySettings = new();
    /// <summary>
    /// Base64 picture data, possibly with a data-URI prefix; it starts as the user's stored image,
    /// is replaced by a picked file and is sent unchanged on save.
    /// </summary>
    private string _imageData;
    /// <summary>
    /// Set only by the Closed handler and checked after awaits and inside dispatcher callbacks that
    /// can run after the window has closed.
    /// </summary>
    private bool _isClosed;

    public UserProfileWindow(User user, LanguageX language, RootGateway gateway)
    {
        _user = user;
        _gateway = gateway;
        // A missing image becomes an empty string, which LoadProfileImageAsync treats as "show the
        // fallback icon".
        _imageData = user.Image_Data ?? string.Empty;
        // The language must be set before ApplyTexts and LocalizeUserRole run further down,
        // because both read _localization.
        _localization.SetLanguage(language);

        InitializeComponent();
        ExtendsContentIntoTitleBar = true;
        // Makes the custom title bar's drag region behave as the window caption, because content
        // now extends into the title bar area.
        SetTitleBar(AppTitleBar.DragRegion);
        AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;
        AppTitleBar.SetLanguage(language);
        AppTitleBar.SetLoggedUser(user, BuildDisplayName(user), LocalizeUserRole(user));

        var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
        if (File.Exists(iconPath))
        {
            AppWindow.SetIcon(iconPath);
        }

        // Sized before CenterWindow because centering reads AppWindow.Size.
        AppWindow.Resize(new Windows.Graphics.SizeInt32(820, 760));
        CenterWindow();
        ApplySystemTheme();
        AppWindow.Changed += AppWindow_Changed;
        _uiSettings.ColorValuesChanged += UISettings_ColorValuesChanged;
        Closed += UserProfileWindow_Closed;
        PopulateFields();
        ApplyTexts();
        // Not awaited; LoadProfileImageAsync catches its own decoding errors and falls back to the
        // icon.
        _ = LoadProfileImageAsync(_imageData);
    }

    public event EventHandler ProfileSaved;
    public event EventHandler<LanguageX> LanguageChanged;

    public LanguageX SelectedLanguage => _localization.CurrentLanguage;

    private void PopulateFields()
    {
        NameBox.Text = _user.Name ?? string.Empty;
        SurnameBox.Text = _user.Surname ?? string.Empty;
        PhoneBox.Text = _user.Phone ?? string.Empty;
        EmailBox.Text = _user.EMail ?? string.Empty;
        UsernameBox.Text = _user.Username ?? string.Empty;
    }

    private void ApplyTexts()
    {
        // Translate takes a Macedonian and an English text, while Text looks up a key; the window
        // title is reused for the custom title bar.
        Title = _localization.Translate("Кориснички профил", "User profile");
        AppTitleBar.Title = Title;
        AppTitleBar.Subtitle = _localization.Translate("Податоци и лични поставувања", "Personal data and settings");
        ProfileHeadingText.Text = _localization.Translate("Профилна слика", "Profile picture");
        ProfileHintText.Text = _localization.Translate("Изберете слика која ќе се прикажува со вашиот кориснички профил.", "Choose an image to display with your user profile.");
        SelectImageButton.Content = _localization.Translate("Избери слика", "Select image");
        NameBox.Header = _localization.Text("Name");
        SurnameBox.Header = _localization.Text("Surname");
        PhoneBox.Header = _localization.Text("Phone");
        EmailBox.Header = _localization.Text("Email");
        UsernameBox.Header = _localization.Text("Username");
        PasswordBox.Header = _localization.Text("Password");
        ConfirmPasswordBox.Header = _localization.Text("ConfirmPassword");
        CancelButton.Content = _localization.Text("Cancel");
        SaveButton.Content = _localization.Translate("Зачувај", "Save");
        // Refreshes the display name and the role label so the role is shown in the newly applied
        // language.
        AppTitleBar.SetLoggedUser(_user, BuildDisplayName(_user), LocalizeUserRole(_user));
    }

    private async void SelectImageButton_Click(object sender, RoutedEventArgs e)
    {
        var picker = new FileOpenPicker
        {
            ViewMode = PickerViewMode.Thumbnail,
            SuggestedStartLocation = PickerLocationId.PicturesLibrary
        };
        picker.FileTypeFilter.Add(".png");
        picker.FileTypeFilter.Add(".jpg");
        picker.FileTypeFilter.Add(".jpeg");
        picker.FileTypeFilter.Add(".bmp");
        // Desktop WinUI pickers must be tied to the owning window handle before they are shown.
        WinRT.Interop.InitializeWithWindow.Initialize(picker, WinRT.Interop.WindowNative.GetWindowHandle(this));

        var file = await picker.PickSingleFileAsync();
        // A cancelled pick leaves the current picture and _imageData untouched.
        if (file == null)
        {
            return;
        }

        try
        {
            // The whole file is read into memory and base64-encoded; no size limit is applied
            // here.
            var buffer = await FileIO.ReadBufferAsync(file);
            using var reader = DataReader.FromBuffer(buffer);
            var bytes = new byte[buffer.Length];
            reader.ReadBytes(bytes);
            // _imageData changes before the preview runs, so bytes that fail to decode as an image
            // still show the fallback icon but are sent on save.
            _imageData = Convert.ToBase64String(bytes);
            await LoadProfileImageAsync(_imageData);
            StatusText.Text = string.Empty;
        }
        catch (Exception ex)
        {
            SetStatus(_localization.Translate("Сликата не може да се прочита", "The image could not be read") + ": " + ex.Message, true);
        }
    }

    private async void SaveButton_Click(object sender, RoutedEventArgs e)
    {
        // The trimmed username is both validated and sent; a username of only spaces is rejected.
        var username = UsernameBox.Text.Trim();
        if (string.IsNullOrWhiteSpace(username))
        {
            SetStatus(_localization.Translate("Корисничкото име не смее да биде празно.", "Username cannot be empty."), true);
            return;
        }

        var password = PasswordBox.Password;
        var confirm = ConfirmPasswordBox.Password;
        // An empty password means "keep the current one", so a filled confirmation with no
        // password is reported as a mismatch.
        if (string.IsNullOrEmpty(password) && !string.IsNullOrEmpty(confirm))
        {
            SetStatus(_localization.Text("PasswordsDoNotMatch"), true);
            return;
        }

        if (!string.IsNullOrEmpty(password))
        {
            // A new password needs at least 8 characters with an upper-case letter, a lower-case
            // letter and a digit: "Abcdefg1" passes, "abcdefg1" fails on the upper-case check.
            if (password.Length < 8 || !password.Any(char.IsUpper) || !password.Any(char.IsLower) || !password.Any(char.IsDigit))
            {
                SetStatus(_localization.Text("PasswordRules"), true);
                return;
            }

            if (password != confirm)
            {
                SetStatus(_localization.Text("PasswordsDoNotMatch"), true);
                return;
            }
        }

        // Both buttons stay disabled during the server call so the save cannot be sent twice or
        // the window closed midway.
        SaveButton.IsEnabled = false;
        CancelButton.IsEnabled = false;
        SetStatus(_localization.Translate("Се зачувува...", "Saving..."), false);
        var saved = false;

        try
        {
            // Password is null when left empty; Language_ID follows the language currently shown
            // in the window.
            var update = new Update_User_Data
            {
                Name = NameBox.Text.Trim(),
                Surname = SurnameBox.Text.Trim(),
                Phone = PhoneBox.Text.Trim(),
                Email = EmailBox.Text.Trim(),
                Username = username,
                Password = string.IsNullOrEmpty(password) ? null : password,
                Language_ID = GetLanguageId(_localization.CurrentLanguage),
                Profile_Picture = _imageData
            };

            var result = await _gateway.UpdateUserAsync(_user, update);
            // A null result counts as failure; the server's message is shown when it has one.
            if (result?.Success != true)
            {
                SetStatus(string.IsNullOrWhiteSpace(result?.Message) ? _localization.Translate("Профилот не е зачуван.", "The profile was not saved.") : result.Message, true);
                return;
            }

            // The user object is changed only after the server accepted the update.
            _user.Name = update.Name;
            _user.Surname = update.Surname;
            _user.Phone = update.Phone;
            _user.EMail = update.Email;
            _user.Username = update.Username;
            _user.Language_ID = update.Language_ID;
            _user.Image_Data = update.Profile_Picture;
            // The stored password is replaced only when a new one was entered.
            if (!string.IsNullOrEmpty(update.Password))
            {
                _user.Password = update.Password;
            }
            saved = true;
        }
        catch (Exception ex)
        {
            SetStatus(ex.Message, true);
        }
        finally
        {
            // On success the buttons stay disabled because the window is about to close; after
            // closing, the controls are left alone.
            if (!saved && !_isClosed)
            {
                SaveButton.IsEnabled = true;
                CancelButton.IsEnabled = true;
            }
        }

        // The window can be closed while the update is awaited, so the event and Close run only if
        // it is still open.
        if (saved && !_isClosed)
        {
            ProfileSaved?.Invoke(this, EventArgs.Empty);
            Close();
        }
    }

    private void CancelButton_Click(object sender, RoutedEventArgs e) => Close();

    private async void AppTitleBar_LanguageChanged(object sender, LanguageX language)
    {
        // The UI switches before the server call; if the server rejects the change, the window
        // keeps the new language but _user.Language_ID and LanguageChanged stay unchanged.
        SetWindowLanguage(language);

        try
        {
            // Only Language_ID is set; every other field of the update keeps its default value.
            var update = CreateCurrentUpdate(GetLanguageId(language));
            var result = await _gateway.UpdateUserAsync(_user, update);
            if (result?.Success != true)
            {
                SetStatus(string.IsNullOrWhiteSpace(result?.Message) ? _localization.Translate("Јазикот не е зачуван.", "The language was not saved.") : result.Message, true);
                return;
            }

            _user.Language_ID = update.Language_ID;

            LanguageChanged?.Invoke(this, language);
            SetStatus(string.Empty, false);
        }
        catch (Exception ex)
        {
            SetStatus(ex.Message, true);
        }
    }

    private static Update_User_Data CreateCurrentUpdate(int languageId) => new()
    {
        Language_ID = languageId
    };


    private int GetLanguageId(LanguageX language)
    {
        // The id is the language's 1-based position in SupportedLanguages, so the second entry
        // gives 2; a language not in the list keeps the user's id, or 1 when the user has none.
        var index = _localization.SupportedLanguages.ToList().FindIndex(option => option.Value == language);
        return index < 0 ? _user.Language_ID ?? 1 : index + 1;
    }

    private void SetWindowLanguage(LanguageX language)
    {
        _localization.SetLanguage(language);
        // Mirrors the whole layout for right-to-left languages.
        WindowRoot.FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        AppTitleBar.SetLanguage(language);
        ApplyTexts();
    }

    private async Task LoadProfileImageAsync(string rawImage)
    {
        // The fallback icon is shown first, so it stays visible for an empty value and while
        // decoding.
        ProfileImageEllipse.Visibility = Visibility.Collapsed;
        ProfileFallbackIcon.Visibility = Visibility.Visible;
        if (string.IsNullOrWhiteSpace(rawImage))
        {
            return;
        }

        try
        {
            var value = rawImage.Trim();
            var commaIndex = value.IndexOf(',');
            // Strips a data-URI header: "data:image/png;base64,AAAA" becomes "AAAA"; a value
            // without that prefix is taken as plain base64.
            if (value.StartsWith("data:image", StringComparison.OrdinalIgnoreCase) && commaIndex >= 0)
            {
                value = value[(commaIndex + 1)..];
            }

            // Line breaks are removed first; invalid base64 throws and ends up in the catch below.
            var bytes = Convert.FromBase64String(value.Replace("\r", "").Replace("\n", ""));
            using var stream = new InMemoryRandomAccessStream();
            // Written straight to the stream: a DataWriter would close the stream when disposed, and
            // Uno has no DataWriter.DetachStream to keep it open.
            await stream.WriteAsync(bytes.AsBuffer());
            await stream.FlushAsync();

            // Writing leaves the position at the end, and SetSourceAsync reads from the current
            // position, so it is rewound to 0.
            stream.Seek(0);
            var bitmap = new BitmapImage();
            await bitmap.SetSourceAsync(stream);
            ProfileImageEllipse.Fill = new Microsoft.UI.Xaml.Media.ImageBrush
            {
                ImageSource = bitmap,
                Stretch = Microsoft.UI.Xaml.Media.Stretch.UniformToFill
            };
            ProfileImageEllipse.Visibility = Visibility.Visible;
            ProfileFallbackIcon.Visibility = Visibility.Collapsed;
        }
        catch
        {
            ProfileImageEllipse.Visibility = Visibility.Collapsed;
            ProfileFallbackIcon.Visibility = Visibility.Visible;
        }
    }

    private void SetStatus(string text, bool error)
    {
        StatusText.Text = text;
        // The brush is resolved against WindowRoot so it follows the theme applied to that root.
        StatusText.Foreground = ThemePalette.Brush(
            WindowRoot,
            error ? "VelriMexErrorBrush" : "VelriMexSuccessBrush");
    }

    /// <summary>
    /// An empty Type falls back to Is_Admin; otherwise the trimmed value is matched
    /// case-insensitively, and an unknown role is shown exactly as stored.
    /// </summary>
    private string LocalizeUserRole(User user)
    {
        // Користењето на заедничка Type вредност ги зема предвид и root, и multi manager записите.
        var type = user.Type?.Trim();
        if (string.IsNullOrWhiteSpace(type))
        {
            return user.Is_Admin
                ? _localization.Translate("Администратор", "Administrator")
                : _localization.Text("Operator");
        }

        return type.ToLowerInvariant() switch
        {
            "admin" or "administrator" => _localization.Translate("Администратор", "Administrator"),
            "kafemoderator" or "moderator" => _localization.Translate("Модератор", "Moderator"),
            "revisor" or "revizor" => _localization.Translate("Ревизор", "Revisor"),
            "salesman" => _localization.Translate("Продавач", "Salesperson"),
            "operator" => _localization.Text("Operator"),
            "multi manager" => _localization.Translate("Мулти менаџер", "Multi manager"),
            "root" => _localization.Translate("Root корисник", "Root user"),
            _ => type
        };
    }

    private static string BuildDisplayName(User user)
    {
        // Name "Ana" with an empty surname gives "Ana"; when both are empty the username is shown
        // instead.
        var fullName = $"{user.Name} {user.Surname}".Trim();
        return string.IsNullOrWhiteSpace(fullName) ? user.Username : fullName;
    }

    private void ApplySystemTheme()
    {
        // In high contrast the theme is not forced to light or dark.
        if (_accessibilitySettings.HighContrast)
        {
            WindowRoot.RequestedTheme = ElementTheme.Default;
        }
        else
        {
            var background = _uiSettings.GetColorValue(UIColorType.Background);
            // The channel sum ranges from 0 to 765, and 382 is its midpoint: a white background
            // (765) gives Light, a black one (0) gives Dark.
            WindowRoot.RequestedTheme = (background.R + background.G + background.B) > 382
                ? ElementTheme.Light
                : ElementTheme.Dark;
        }

        // Caption buttons are recolored on every theme change so they match the new foreground.
        ConfigureSystemCaptionButtons();
    }

    private void ConfigureSystemCaptionButtons()
    {
        if (!AppWindowTitleBar.IsCustomizationSupported())
        {
            return;
        }

        var foreground = _uiSettings.GetColorValue(UIColorType.Foreground);
        var titleBar = AppWindow.TitleBar;
        // Button backgrounds are transparent; hover and pressed tint the foreground at alpha 24
        // and 42 of 255, and inactive buttons use alpha 155.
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

    private void UpdateCaptionInset()
    {
        if (!_isClosed)
        {
            // RightInset is the width taken by the system caption buttons; the custom title bar
            // uses it to keep its content clear of them.
            AppTitleBar.UpdateCaptionInset(AppWindow.TitleBar.RightInset);
        }
    }

    private void AppWindow_Changed(AppWindow sender, AppWindowChangedEventArgs args)
    {
        if (!_isClosed)
        {
            // The work is queued onto the window's dispatcher, and _isClosed is checked again
            // because the window can close between queuing and running.
            DispatcherQueue.TryEnqueue(() =>
            {
                if (!_isClosed)
                {
                    UpdateCaptionInset();
                }
            });
        }
    }

    private void UISettings_ColorValuesChanged(UISettings sender, object args)
    {
        if (!_isClosed)
        {
            // UISettings raises ColorValuesChanged off the UI thread, so the theme is applied on
            // the dispatcher and only while the window is open.
            DispatcherQueue.TryEnqueue(() =>
            {
                if (!_isClosed)
                {
                    ApplySystemTheme();
                }
            });
        }
    }

    // Кога прозорецот веќе е затворен, потребно е да се откачат настаните
    // од системските помошни сервиси, за да не се користат уништени контроли.
    private void UserProfileWindow_Closed(object sender, WindowEventArgs args)
    {
        // Set first so callbacks that are already queued see the window as closed.
        _isClosed = true;
        AppWindow.Changed -= AppWindow_Changed;
        _uiSettings.ColorValuesChanged -= UISettings_ColorValuesChanged;
        AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
    }

    private void CenterWindow()
    {
        DisplayArea? area;
        // Falls back to the primary display when the window's own display cannot be found.
        try { area = DisplayArea.GetFromWindowId(AppWindow.Id, DisplayAreaFallback.Primary); }
        // Uno's hosts have no display areas; the window stays where the system put it.
        catch (NotImplementedException) { return; }
        if (area is null)
        {
            return;
        }

        var work = area.WorkArea;
        // With a 1920x1040 work area at (0,0) and an 820x760 window, the window moves to
        // (550,140); Math.Max keeps a larger-than-screen window at the work area's top-left.
        AppWindow.Move(new Windows.Graphics.PointInt32(
            work.X + Math.Max(0, (work.Width - AppWindow.Size.Width) / 2),
            work.Y + Math.Max(0, (work.Height - AppWindow.Size.Height) / 2)));
    }
}
