/*
 * Builds and saves the technical detail form for one building element, using a fixed catalog of
 * bilingual field definitions for each unit-type code. DetailFieldsFor picks the field list for a
 * type. CreateDetailEditor turns each field into a label-and-editor row and hands the editor back
 * to the caller. The save path reads the editors held in _detailEditors, turning each key into a
 * JSON property and each editor's value into a token. It validates the result against the selected
 * element and its floor neighbours, then writes it into the shared _selectedElementDetails record.
 * The remaining members supply guidance text, the list of element type codes and their labels.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media.Animation;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Windows.ApplicationModel.DataTransfer;
using Windows.System;

namespace BrileTra.Views;

public sealed partial class BuildingWorkspaceWindow : Window
{
    /// <summary>
    /// Returns a two-column grid row: the label sits in the star column and the editor sits in the
    /// auto column on the right. The out parameter also hands the caller the editor itself, so it
    /// can read the value later without searching the grid. The field's Kind decides which control
    /// is built and how the stored token is read.
    /// </summary>
    private FrameworkElement CreateDetailEditor(DetailField definition, JToken? value, out FrameworkElement valueEditor)
    {
        var label = new TextBlock
        {
            Text = T(definition.MacedonianLabel, definition.EnglishLabel),
            TextWrapping = TextWrapping.Wrap,
            VerticalAlignment = VerticalAlignment.Center,
            Margin = new Thickness(0, 0, 16, 0)
        };
        switch (definition.Kind)
        {
            case DetailFieldKind.Toggle:
                // Turns the stored token into one of the combo's tag values. A JSON boolean maps
                // true to "yes" and false to "no". Any other token is read as a string, and a
                // missing token becomes "unverified". For example, a stored true selects the
                // "Compliant" item.
                var state = value?.Type == JTokenType.Boolean
                    ? value.Value<bool>() ? "yes" : "no"
                    : value?.Value<string>() ?? "unverified";
                var combo = new ComboBox { Width = 170, HorizontalAlignment = HorizontalAlignment.Right, VerticalAlignment = VerticalAlignment.Center };
                // The Tag strings are what the save path writes back into the JSON, so these three
                // values are the stored vocabulary for toggle fields.
                combo.Items.Add(new ComboBoxItem { Content = T("Непроверено", "Unverified"), Tag = "unverified" });
                combo.Items.Add(new ComboBoxItem { Content = T("Исполнето", "Compliant"), Tag = "yes" });
                combo.Items.Add(new ComboBoxItem { Content = T("Не е исполнето", "Not compliant"), Tag = "no" });
                // When no tag matches the stored state, for example a stored "maybe", the first
                // item ("Unverified") is selected instead of leaving the combo empty.
                combo.SelectedItem = combo.Items.OfType<ComboBoxItem>()
                    .FirstOrDefault(item => Equals(item.Tag, state)) ?? combo.Items[0];
                valueEditor = combo;
                break;
            case DetailFieldKind.Number:
                // A missing or null value becomes NaN, which leaves the NumberBox blank. On save,
                // NaN is written back as JSON null, so an empty field round-trips as null rather
                // than 0.
                var number = new NumberBox
                {
                    Value = value?.Value<double?>() ?? double.NaN,
                    Minimum = definition.Minimum,
                    Maximum = definition.Maximum,
                    SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Compact,
                    Width = 170,
                    HorizontalAlignment = HorizontalAlignment.Right
                };
                valueEditor = number;
                break;
            // Covers Text fields and any kind not handled above, showing the stored string or an
            // empty box.
            default:
                var text = new TextBox
                {
                    Text = value?.Value<string>() ?? string.Empty,
                    TextWrapping = TextWrapping.Wrap,
                    Width = 170,
                    HorizontalAlignment = HorizontalAlignment.Right
                };
                valueEditor = text;
                break;
        }

        // MinHeight keeps rows at one height whether they hold a one-line combo or a wrapped text
        // box.
        var row = new Grid { MinHeight = 42 };
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        // Only the editor is moved to column 1; the label stays in column 0 by default.
        Grid.SetColumn(valueEditor, 1);
        row.Children.Add(label);
        row.Children.Add(valueEditor);
        return row;
    }

    /// <summary>
    /// Async void event handler that passes the save method to RunFloorActionAsync instead of
    /// calling it directly.
    /// </summary>
    private async void SaveElementDetailsButton_Click(object sender, RoutedEventArgs e)
        => await RunFloorActionAsync(SaveElementDetailsAsync);

    private async Task SaveElementDetailsAsync()
    {
        // Without a selected element id or a loaded details record there is nothing to save, so
        // the method returns silently.
        if (!_selectedElementId.HasValue || _selectedElementDetails is null) return;
        // The selected id must still match an element in _floorElements. If that element is gone,
        // the save stops here without a message.
        var element = _floorElements.FirstOrDefault(item => item.ID == _selectedElementId.Value);
        if (element is null) return;

        // A fresh object is built from the current editors only. DetailsJson is later replaced by
        // this whole object, so keys that no editor holds are not carried over.
        var values = new JObject();
        foreach (var pair in _detailEditors)
        {
            // Each editor type maps to a token. A combo writes its selected Tag, falling back to
            // "unverified" if the Tag is null. A combo with no selection falls through to null. A
            // NaN number becomes null. Text is trimmed, so "  A-12 " is stored as "A-12", and
            // blank text becomes an empty string rather than null.
            var token = pair.Value switch
            {
                ComboBox combo when combo.SelectedItem is ComboBoxItem selected =>
                    new JValue(selected.Tag?.ToString() ?? "unverified"),
                NumberBox number when double.IsNaN(number.Value) => JValue.CreateNull(),
                NumberBox number => new JValue(number.Value),
                TextBox text => new JValue(text.Text.Trim()),
                _ => JValue.CreateNull()
            };
            values[pair.Key] = token;
        }
        // Validation runs before the record is touched. When it reports errors, they are shown one
        // per line with a bullet prefix and nothing is saved.
        var technicalErrors = ValidateDetailValues(element, values);
        if (technicalErrors.Count > 0)
        {
            await ShowInformationAsync(T("Неусогласени детали","Non-compliant details"), string.Join(Environment.NewLine, technicalErrors.Select(error => "• " + error)));
            return;
        }
        // The building id, element id and unit type are stamped onto the record just before
        // saving, so the record is tied to the element selected at this moment.
        _selectedElementDetails.ObjectID = _building.ID;
        _selectedElementDetails.UnitID = element.ID;
        _selectedElementDetails.UnitType = element.UnitType;
        // Compact serialization stores the values without indentation.
        _selectedElementDetails.DetailsJson = values.ToString(Formatting.None);
        // The confirmation is awaited only after the save task completes, so an exception from the
        // save skips the "Details saved" message.
        await _unitRegistryService.SaveDetailAsync(_selectedElementDetails);
        await ShowMessageAsync(T("Деталите се зачувани.", "Details saved."));
    }

    /// <summary>
    /// Passes all floor elements as well as the selected one, so the rules can compare elements on
    /// the same floor. It also passes T, so the error texts come back in the current language.
    /// </summary>
    private List<string> ValidateDetailValues(BuildingUnitRecord element, JObject values)
        => BuildingTechnicalValidation.Validate(element, values, _floorElements, T);

    /// <summary>
    /// Maps a unit-type code to its ordered field definitions. Each N entry carries its minimum and
    /// maximum, which become the NumberBox bounds; for example, occupants allows 0 to 100.
    /// "independent_room" and any unmatched code, including null and "other", get the common
    /// technical list. Only the purpose label differs between those two cases.
    /// </summary>
    internal static IReadOnlyList<DetailField> DetailFieldsFor(string? unitType) => unitType switch
    {
        "apartment" =>
        [
            N("occupants","Број на корисници","Number of occupants",0,100),
            B("is_studio","Гарсониера","Studio apartment"),
            B("has_entrance_space","Влезен простор","Entrance space"),
            B("has_living_room","Дневен престој/соба","Living room"),
            B("has_cooking_space","Кујна или ниша за готвење","Kitchen or cooking niche"),
            B("has_bathroom","Бања","Bathroom"),
            B("has_electricity","Приклучок за електрична енергија","Electricity connection"),
            B("has_water","Довод на вода","Water supply"),
            B("has_drainage","Одвод","Drainage"),
            B("has_heating","Греење","Heating"),
            B("has_ventilation","Вентилација","Ventilation"),
            B("has_natural_light","Природно осветлување","Natural lighting"),
            B("living_room_has_dining","Дневниот престој содржи дел за јадење","Living room includes a dining area"),
            N("living_area_m2","Површина на дневен престој (m²)","Living-room area (m²)",0,1000),
            N("floor_area_m2","Вкупна подна површина за проверка на прозорци (m²)","Floor area used for the window check (m²)",0,1000),
            N("window_area_m2","Површина на прозорци (m²)","Window area (m²)",0,1000),
            N("single_bedroom_area_m2","Најмала еднокреветна соба - површина (m²)","Smallest single bedroom - area (m²)",0,1000),
            N("single_bedroom_width_m","Најмала еднокреветна соба - широчина (m)","Smallest single bedroom - width (m)",0,20),
            N("double_bedroom_area_m2","Најмала двокреветна соба - површина (m²)","Smallest double bedroom - area (m²)",0,1000),
            N("double_bedroom_width_m","Најмала двокреветна соба - широчина (m)","Smallest double bedroom - width (m)",0,20),
            N("parent_bedroom_area_m2","Родителска спална - површина (m²)","Parent bedroom - area (m²)",0,1000),
            N("parent_bedroom_width_m","Родителска спална - широчина (m)","Parent bedroom - width (m)",0,20),
            N("loggia_width_m","Најмала широчина на лоѓија (m)","Minimum loggia width (m)",0,20),
            N("entrance_hall_width_m","Широчина на влезен претпростор (m)","Entrance-hall width (m)",0,20),
            N("internal_circulation_width_m","Широчина на внатрешна комуникација (m)","Internal-circulation width (m)",0,20),
            N("entrance_door_width_m","Светла широчина на влезна врата (m)","Clear entrance-door width (m)",0,10),
            N("internal_door_width_m","Најмала светла широчина на внатрешна врата (m)","Minimum clear internal-door width (m)",0,10),
            N("living_clear_height_m","Светла височина на простории за живеење (m)","Clear height of living rooms (m)",0,10),
            N("other_clear_height_m","Светла височина на други простории (m)","Clear height of other rooms (m)",0,10),
            N("air_volume_m3","Кубатура на воздух (m³)","Air volume (m³)",0,10000),
            N("railing_height_m","Најмала височина на ограда (m)","Minimum railing height (m)",0,10)
        ],
        "residence_unit" =>
        [
            S("purpose","Намена на единицата","Unit purpose"), N("beds","Број на легла","Number of beds",0,100),
            B("has_bathroom","Сопствен санитарен јазол","Private bathroom"), B("has_kitchen","Кујна или мини-кујна","Kitchen or kitchenette"),
            B("has_electricity","Електрична енергија","Electricity"), B("has_water","Довод на вода","Water supply"),
            B("has_drainage","Одвод","Drainage"), B("has_heating","Греење","Heating"),
            B("has_ventilation","Вентилација","Ventilation"), B("is_accessible","Физичка пристапност","Physical accessibility")
        ],
        "business" =>
        [
            S("activity","Дејност/намена","Activity/use"), N("workplaces","Број на работни места","Number of workplaces",0,10000),
            N("public_capacity","Капацитет на посетители","Visitor capacity",0,10000),
            B("has_sanitary_unit","Санитарен јазол","Sanitary unit"), B("has_water","Довод на вода","Water supply"),
            B("has_drainage","Одвод","Drainage"), B("has_ventilation","Вентилација","Ventilation"),
            B("has_fire_safety","Противпожарна заштита","Fire safety"), B("is_accessible","Физичка пристапност","Physical accessibility")
        ],
        "garage" =>
        [
            S("garage_type","Тип: место или бокс","Type: space or box"), N("width_m","Широчина (m)","Width (m)",0,100),
            N("length_m","Должина (m)","Length (m)",0,100), N("clear_height_m","Светла височина (m)","Clear height (m)",0,20),
            N("ramp_slope_percent","Наклон на рампа (%)","Ramp slope (%)",0,100), B("is_ramp_covered","Покриена рампа","Covered ramp"),
            B("has_ventilation","Вентилација","Ventilation"), B("has_fire_safety","Противпожарна заштита","Fire safety")
        ],
        "independent_room" => CommonTechnicalFields("Намена на просторијата","Room purpose"),
        "accessory_space" =>
        [
            S("subtype","Вид: визба, дрварница, атриум, балкон, тераса, лоѓија...","Type: cellar, woodshed, atrium, balcony, terrace, loggia..."),
            S("parent_unit","Припаѓа на посебен дел","Belongs to special unit"), B("has_moisture_protection","Заштита од влага","Moisture protection"),
            B("has_electricity","Електрична енергија","Electricity"), B("has_water","Довод на вода","Water supply"),
            B("has_ventilation","Вентилација","Ventilation")
        ],
        "common_space" =>
        [
            S("subtype","Вид: ходник, скали, пералница, подрум, таван...","Type: corridor, stairs, laundry, basement, attic..."),
            S("access_scope","Корисници: сите или ограничен број","Users: all or limited group"), N("capacity","Капацитет","Capacity",0,10000),
            N("minimum_width_m","Минимална широчина (m)","Minimum width (m)",0,100), N("clear_height_m","Светла височина (m)","Clear height (m)",0,20),
            B("has_lighting","Осветлување","Lighting"), B("has_ventilation","Вентилација","Ventilation"),
            B("has_fire_safety","Противпожарна заштита","Fire safety"), B("is_accessible","Физичка пристапност","Physical accessibility"),
            N("stair_width_m","Широчина на скалишен крак (m)","Stair-flight width (m)",0,20),
            N("landing_width_m","Широчина на подест (m)","Landing width (m)",0,20),
            N("riser_height_cm","Висина на скалник (cm)","Riser height (cm)",0,100),
            N("stair_headroom_m","Височина на скалишен простор (m)","Stair headroom (m)",0,20),
            N("corridor_width_m","Широчина на ходник до станови (m)","Apartment-corridor width (m)",0,20),
            N("passage_width_m","Широчина на блоковски пасаж (m)","Block passage width (m)",0,30),
            N("passage_height_m","Височина на блоковски пасаж (m)","Block passage height (m)",0,30)
        ],
        "structural_element" =>
        [
            S("location","Локација/опфат","Location/scope"), S("condition","Фактичка состојба","Observed condition"),
            S("inspection_date","Датум на стручен преглед","Professional inspection date"),
            S("inspection_document","Документ/извештај","Document/report"), B("is_stable","Конструктивна стабилност","Structural stability"),
            B("is_safe","Безбедност","Safety"), N("roof_slope_degrees","Наклон на покрив (степени)","Roof slope (degrees)",0,90),
            B("has_snow_guards","Снегобрани","Snow guards"), B("has_roof_access","Пристап до покрив од скалиште","Roof access from stairwell"),
            N("railing_height_m","Најмала височина на ограда (m)","Minimum railing height (m)",0,10)
        ],
        "common_installation" =>
        [
            S("location","Локација/опфат","Location/scope"), S("condition","Фактичка состојба","Observed condition"),
            S("last_service","Последен сервис/контрола","Last service/inspection"), S("service_document","Сервисен документ","Service document"),
            B("is_operational","Исправност","Operational condition"), B("is_safe","Безбедност","Safety")
        ],
        "common_land" =>
        [
            S("parcel_reference","Катастарска парцела","Cadastral parcel"), S("use","Намена и користење","Purpose and use"),
            S("ownership_document","Документ за сопственост","Ownership document"),
            B("is_common_ownership_verified","Потврдена заедничка сопственост","Common ownership verified")
        ],
        _ => CommonTechnicalFields("Намена на елементот","Element purpose")
    };

    /// <summary>
    /// Shared list of eight fields for generic element types. Only the label of the "purpose" text
    /// field changes between callers.
    /// </summary>
    private static IReadOnlyList<DetailField> CommonTechnicalFields(string mkPurpose, string enPurpose) =>
    [
        S("purpose", mkPurpose, enPurpose), N("capacity","Капацитет","Capacity",0,10000),
        N("clear_height_m","Светла височина (m)","Clear height (m)",0,20), B("has_electricity","Електрична енергија","Electricity"),
        B("has_water","Довод на вода","Water supply"), B("has_drainage","Одвод","Drainage"),
        B("has_ventilation","Вентилација","Ventilation"), B("has_fire_safety","Противпожарна заштита","Fire safety")
    ];

    /// <summary>
    /// Returns a heading and a guidance paragraph for the unit type, each already chosen through T
    /// between the Macedonian and English text. Codes without their own case, such as
    /// "independent_room", "other" or null, get the generic independent-room guidance.
    /// </summary>
    private (string Mk, string En) LegalGuidance(string? unitType) => unitType switch
    {
        "apartment" => (T("Стан - просторни и основни услови","Apartment - spatial and basic conditions"),
            T("Член 8 од Законот бара струја, вода и одвод за минимално домување. Правилникот, член 3, дава минимални површини и широчини; гарсониерата содржи влез, соба, ниша за готвење и бања.","Housing Law Article 8 requires electricity, water and drainage for minimum housing. Rulebook Article 3 defines minimum areas and widths; a studio contains an entrance, room, cooking niche and bathroom.")),
        "residence_unit" => (T("Единица за престој","Residence unit"), T("Намената и корисниците ја определуваат дополнителната секторска регулатива. Регистрирајте санитарии, кујна, инфраструктура и пристапност.","Purpose and users determine any additional sector-specific rules. Record sanitation, kitchen, utilities and accessibility.")),
        "business" => (T("Деловен простор","Business unit"), T("Условите зависат од дејноста и бројот на работни места/посетители. Затоа формата ги следи санитарните, вентилациските, противпожарните и пристапните услови.","Requirements depend on the activity and the number of workplaces/visitors, so the form tracks sanitation, ventilation, fire safety and accessibility.")),
        "garage" => (T("Гаража - правна припадност и димензии","Garage - legal attachment and dimensions"), T("Член 5 став (2) од Законот ја третира гаражата како спореден дел што припаѓа на стан или единица за престој. Самостоен посебен дел се прифаќа само со катастарски доказ. Правилникот предвидува најмалку 2,40 x 5,00 m за место, 3,00 x 5,40 m за бокс, висина 2,20 m и рампа до 12%, односно 16% кога е покриена.","Housing Law Article 5(2) treats a garage as an accessory part attached to an apartment or residence unit. A standalone special part requires cadastral evidence. The rulebook sets at least 2.40 x 5.00 m for a space, 3.00 x 5.40 m for a box, 2.20 m height and a ramp up to 12%, or 16% when covered.")),
        "accessory_space" => (T("Споредна просторија","Accessory space"), T("Законот ги наведува атриумите, визбите, дрварниците, гаражите, балконите, терасите и лоѓиите и бара да се знае на кој посебен дел му припаѓаат.","The law lists atriums, cellars, woodsheds, garages, balconies, terraces and loggias and requires identifying the special unit to which they belong.")),
        "common_space" => (T("Заедничка просторија","Common space"), T("Евидентирајте дали ја користат сите или ограничен број сопственици. За ходници и скали важат посебни минимални широчини и услови за безбедност.","Record whether it is used by all owners or a limited group. Corridors and stairs have specific minimum widths and safety requirements.")),
        "structural_element" => (T("Заеднички градежен елемент","Common structural element"), T("Темелите, носечките делови, покривот, фасадата, оџаците и лифтовските окна се евидентираат на ниво на зградата; техничката исправност ја потврдува стручно лице.","Foundations, load-bearing parts, roofs, facades, chimneys and lift shafts are building-level records; technical condition must be verified by a professional.")),
        "common_installation" => (T("Заедничка инсталација или опрема","Common installation or equipment"), T("За електрична, комуникациска, водоводна, одводна, топловодна, гасоводна, лифтовска, громобранска и противпожарна опрема водете сервисна и контролна трага.","Keep service and inspection history for electrical, communications, water, drainage, heating, gas, lift, lightning and fire-safety systems.")),
        "common_land" => (T("Заедничко земјиште","Common land"), T("Земјиштето под зградата и земјиштето што служи за нејзина употреба се евидентира со катастарскиот и сопственичкиот извор.","Record the land beneath the building and land serving its use together with cadastral and ownership evidence.")),
        _ => (T("Самостојна или друга просторија","Independent or other room"), T("Намената е клучна за применливите услови. Регистрирајте капацитет, инфраструктура, вентилација и безбедност.","The intended use determines the applicable requirements. Record capacity, utilities, ventilation and safety."))
    };

    /// <summary>
    /// The muted foreground brush is looked up through ThemePalette against WindowRoot, so the text
    /// follows the window's theme resources.
    /// </summary>
    private TextBlock CreateInfoText(string text) => new()
    {
        Text = text,
        TextWrapping = TextWrapping.Wrap,
        Foreground = ThemePalette.Brush(WindowRoot, "VelriMexMutedTextBrush")
    };

    /// <summary>
    /// Tolerant parse: an empty, whitespace-only or malformed JSON string yields an empty object,
    /// so the form opens with blank editors instead of failing.
    /// </summary>
    private static JObject ParseDetails(string json)
    {
        if (string.IsNullOrWhiteSpace(json)) return new JObject();
        // Only JsonException and its subclasses are caught; any other exception from parsing still
        // propagates.
        try { return JObject.Parse(json); } catch (JsonException) { return new JObject(); }
    }

    /// <summary>
    /// Short factories for the field catalog. Text and Toggle fields get bounds of 0 and 0, which
    /// CreateDetailEditor ignores because only the Number kind applies Minimum and Maximum.
    /// </summary>
    private static DetailField S(string key,string mk,string en) => new(key,mk,en,DetailFieldKind.Text,0,0);
    private static DetailField N(string key,string mk,string en,double min,double max) => new(key,mk,en,DetailFieldKind.Number,min,max);
    private static DetailField B(string key,string mk,string en) => new(key,mk,en,DetailFieldKind.Toggle,0,0);

    /// <summary>
    /// Switches the workspace to the registry section first, then asks the hosted registry window
    /// to start an add for this floor. If no registry window is hosted, only the section switch
    /// happens.
    /// </summary>
    private async Task AddFloorElementAsync(BuildingFloorRecord floor)
    {
        ShowRegistrySection();
        if (_hostedRegistryWindow is not null)
            await _hostedRegistryWindow.BeginAddForFloorAsync(floor);
    }

    /// <summary>
    /// Builds a new array on each call, with labels resolved through T at that moment so they
    /// follow the current language. The codes match the keys used by DetailFieldsFor and
    /// LegalGuidance; "other" has no case of its own there and gets their default branches.
    /// </summary>
    private IReadOnlyList<FloorElementOption> LegalElementOptions() => new FloorElementOption[]
    {
        new("apartment", T("Стан","Apartment")),
        new("residence_unit", T("Единица за престој","Residence unit")),
        new("business", T("Деловен простор","Business unit")),
        new("independent_room", T("Друга самостојна просторија","Other independent room")),
        new("garage", T("Гаража","Garage")),
        new("accessory_space", T("Споредна просторија","Accessory space")),
        new("common_space", T("Заедничка просторија","Common space")),
        new("structural_element", T("Заеднички градежен елемент","Common structural element")),
        new("common_installation", T("Заедничка инсталација или опрема","Common installation or equipment")),
        new("common_land", T("Заедничко земјиште","Common land")),
        new("other", T("Друг елемент","Other element"))
    };

    /// <summary>
    /// Looks up the localized label for a type code by rebuilding the option list. An unknown code
    /// falls back to the generic "Element" label.
    /// </summary>
    private string ElementTypeText(string code) =>
        LegalElementOptions().FirstOrDefault(item => item.Code == code)?.Label ?? T("Елемент","Element");
}
