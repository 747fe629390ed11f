using Microsoft.UI.Text;

namespace BrileTra.ElectronicService.Modals;

/// <summary>
/// A message in a small window of its own, for code that has no XamlRoot at hand (for example a
/// handler that runs after its dialog has closed).
/// </summary>
public static class ElectronicServices
{
    /// <summary>Shows the message and completes when the window is closed. Kind "error" colours the title.</summary>
    public static Task ShowMessageAsync(string title, string message, string kind = "info")
    {
        var closed = new TaskCompletionSource();
        var window = new Window { Title = title };
        var ok = new Button { Content = "OK", HorizontalAlignment = HorizontalAlignment.Right, MinWidth = 96 };
        var panel = new StackPanel { Spacing = 12, Padding = new Thickness(24) };
        panel.Children.Add(new TextBlock
        {
            Text = title, FontWeight = FontWeights.SemiBold, FontSize = 18,
            Foreground = kind == "error" ? new SolidColorBrush(Colors.Firebrick) : null
        });
        panel.Children.Add(new TextBlock { Text = message, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true });
        panel.Children.Add(ok);
        window.Content = panel;
        ok.Click += (_, _) => window.Close();
        window.Closed += (_, _) => closed.TrySetResult();
        try { window.AppWindow.Resize(new SizeInt32(480, 260)); } catch (Exception) { }
        window.Activate();
        return closed.Task;
    }
}
