/*
 * Resolves brushes and colors from the application's theme dictionaries and builds accent brushes
 * from the system accent color.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Media;
using System;
namespace BrileTra.Services;
internal static class ThemePalette {
 private static readonly Windows.UI.ViewManagement.AccessibilitySettings AccessibilitySettings=new();
 private static readonly Windows.UI.ViewManagement.UISettings UiSettings=new();
 public static Brush Brush(FrameworkElement element,string key)=>Value<Brush>(element,key);
 public static Windows.UI.Color Color(FrameworkElement element,string key)=>Value<Windows.UI.Color>(element,key);
 /// <summary>
 /// Opacity maps to alpha clamped to 0–255; 0.5 gives Math.Round(127.5) = 128.
 /// </summary>
 public static Brush AccentBrush(double opacity=1d){var accent=UiSettings.GetColorValue(Windows.UI.ViewManagement.UIColorType.Accent);return new SolidColorBrush(Windows.UI.Color.FromArgb((byte)Math.Clamp((int)Math.Round(255d*opacity),0,255),accent.R,accent.G,accent.B));}
 /// <summary>
 /// High contrast takes precedence over the element's light or dark theme. A missing key, or a
 /// value of the wrong type, throws instead of falling back.
 /// </summary>
 private static T Value<T>(FrameworkElement element,string key){var theme=AccessibilitySettings.HighContrast?"HighContrast":element.ActualTheme==ElementTheme.Light?"Light":"Dark";if(Microsoft.UI.Xaml.Application.Current.Resources.ThemeDictionaries[theme] is ResourceDictionary resources && resources[key] is T value)return value;throw new InvalidOperationException($"Theme resource '{key}' was not found for '{theme}'.");}}
