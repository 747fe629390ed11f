/*
 * Adds a material article to the current building through a dialog that asks for name, code and
 * unit. It then refetches the workspace and re-renders the document.
 */
using System;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Views;

public sealed partial class HousingWorkspaceView
{
    private async Task NewItemAsync()
    {
        var name = new TextBox { Header = T("Назив", "Name") };
        var code = new TextBox { Header = T("Шифра", "Code") };
        var unit = new TextBox { Header = T("Единица мерка", "Unit") };
        var p = new StackPanel { Spacing = 10 }; Detail(p, T("Артиклот ја опишува набавката. Задолжувањето на сопствениците се утврдува од документираната потрошувачка и распределба, согласно членовите 15–17 и 33.", "The article describes the purchase. Owner charges follow documented usage and allocation under Articles 15–17 and 33.")); p.Children.Add(name); p.Children.Add(code); p.Children.Add(unit);
        if (await new ContentDialog { XamlRoot = XamlRoot, Title = T("Материјален артикл", "Material article"), Content = p, PrimaryButtonText = T("Зачувај", "Save"), CloseButtonText = T("Назад", "Back") }.ShowAsync() != ContentDialogResult.Primary) return;
        // Name and unit must be non-blank, or an InvalidOperationException is thrown after the
        // dialog has closed and nothing is inserted. Code may be left empty and is then saved as
        // an empty string.
        if (string.IsNullOrWhiteSpace(name.Text) || string.IsNullOrWhiteSpace(unit.Text)) throw new InvalidOperationException(T("Внесете назив и единица мерка.", "Enter name and unit."));
        // The row is stored as active, with the current user as creator and the local time. Read
        // runs before the insert, and the workspace is refetched before RenderDocument so the new
        // article can appear.
        Read(); await _gateway.InsertAsync(_connection, "managed_object_articles", new Dictionary<string, object?> { ["object_id"] = _building.ID, ["name"] = name.Text.Trim(), ["code"] = code.Text.Trim(), ["unit"] = unit.Text.Trim(), ["status"] = "active", ["created_user_id"] = _connection.User.ID, ["created_time"] = DateTime.Now }); _workspace = await _gateway.HousingAsync(_connection, "workspace", _building.ID); RenderDocument();
    }
}
