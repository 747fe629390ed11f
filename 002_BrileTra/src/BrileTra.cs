global using Microsoft.UI.Xaml;
global using Microsoft.UI.Xaml.Controls;
global using Microsoft.UI.Xaml.Media.Imaging;
global using Microsoft.UI.Xaml.Media;
global using Microsoft.UI;
global using Microsoft.UI.Xaml.Media.Animation;
global using Microsoft.UI.Input;
global using Windows.UI.Input;
global using Colors = Microsoft.UI.Colors;
global using Windows.UI;
global using Windows.Graphics;
global using System;
global using System.IO;
global using Microsoft.UI.Xaml.Automation;
// Aliases to resolve ambiguity between Windows.Foundation and Microsoft.UI.Xaml
global using WinGrid = Microsoft.UI.Xaml.Controls.Grid;
global using WinColor = Microsoft.UI.Colors;
