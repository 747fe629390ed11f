#nullable enable
#pragma warning disable 9113 // parameter is unread.
#pragma warning disable 169 // field is never used.
#pragma warning disable 219 // variable assigned but never used.

namespace BrileTra.BrileTra_XamlTypeInfo
{
    [global::System.CodeDom.Compiler.GeneratedCode("Microsoft.UI.Xaml.Markup.Compiler"," 3.0.0.2609")]
    [global::System.Diagnostics.DebuggerNonUserCode]
    internal partial class XamlTypeInfoProvider
    {
        private global::Microsoft.UI.Xaml.Markup.IXamlType CreateXamlType(int typeIndex)
        {
            XamlSystemBaseType? xamlType = null;
            string typeName = _typeNameTable[typeIndex];
            global::System.Type type = _typeTable[typeIndex];

            switch (typeIndex)
            {
            case 0:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.ResourceDictionary"));
                    xamlUserType.Activator = Activate_0_XamlControlsResources;
                    xamlUserType.StaticInitializer = StaticInitializer_0_XamlControlsResources;
                    xamlUserType.DictionaryAdd = MapAdd_0_XamlControlsResources;
                    xamlUserType.AddMemberName("UseCompactResources");
                    xamlType = xamlUserType;
                    break;
                }
            case 1:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 2:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 3:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 4:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.ValueType"));
                    xamlUserType.StaticInitializer = StaticInitializer_4_Color;
                    xamlUserType.AddMemberName("A");
                    xamlUserType.AddMemberName("R");
                    xamlUserType.AddMemberName("G");
                    xamlUserType.AddMemberName("B");
                    xamlType = xamlUserType;
                    break;
                }
            case 5:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Object"));
                    xamlUserType.StaticInitializer = StaticInitializer_5_ValueType;
                    xamlType = xamlUserType;
                    break;
                }
            case 6:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.ValueType"));
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_6_Byte;
                    xamlType = xamlUserType;
                    break;
                }
            case 7:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Media.SystemBackdrop"));
                    xamlUserType.Activator = Activate_7_MicaBackdrop;
                    xamlUserType.StaticInitializer = StaticInitializer_7_MicaBackdrop;
                    xamlUserType.AddMemberName("Kind");
                    xamlType = xamlUserType;
                    break;
                }
            case 8:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 9:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    xamlUserType.StaticInitializer = StaticInitializer_9_MicaKind;
                    xamlUserType.AddEnumValue("Base", (global::Microsoft.UI.Composition.SystemBackdrops.MicaKind)(0));
                    xamlUserType.AddEnumValue("BaseAlt", (global::Microsoft.UI.Composition.SystemBackdrops.MicaKind)(1));
                    xamlType = xamlUserType;
                    break;
                }
            case 10:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.ValueType"));
                    xamlUserType.StaticInitializer = StaticInitializer_10_Enum;
                    xamlType = xamlUserType;
                    break;
                }
            case 11:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.UserControl"));
                    xamlUserType.Activator = Activate_11_VelriMexTitleBar;
                    xamlUserType.StaticInitializer = StaticInitializer_11_VelriMexTitleBar;
                    xamlUserType.AddMemberName("Title");
                    xamlUserType.AddMemberName("Subtitle");
                    xamlUserType.AddMemberName("ActionContent");
                    xamlUserType.AddMemberName("FullHeightCommandContent");
                    xamlUserType.AddMemberName("DragRegion");
                    xamlUserType.AddMemberName("FirstSecondaryButton");
                    xamlUserType.AddMemberName("FullHeightButtonStyle");
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 12:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 13:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 14:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 15:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 16:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 17:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_17_CompanyWorkspaceWindow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 18:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 19:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.Control"));
                    xamlUserType.Activator = Activate_19_ProgressRing;
                    xamlUserType.StaticInitializer = StaticInitializer_19_ProgressRing;
                    xamlUserType.AddMemberName("IsActive");
                    xamlUserType.AddMemberName("IsIndeterminate");
                    xamlUserType.AddMemberName("Maximum");
                    xamlUserType.AddMemberName("Minimum");
                    xamlUserType.AddMemberName("TemplateSettings");
                    xamlUserType.AddMemberName("Value");
                    xamlType = xamlUserType;
                    break;
                }
            case 20:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 21:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 22:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.DependencyObject"));
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_22_ProgressRingTemplateSettings;
                    xamlType = xamlUserType;
                    break;
                }
            case 23:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 24:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.UserControl"));
                    xamlUserType.Activator = Activate_24_AnimatedActionButton;
                    xamlUserType.StaticInitializer = StaticInitializer_24_AnimatedActionButton;
                    xamlUserType.AddMemberName("Text");
                    xamlUserType.AddMemberName("IconGlyph");
                    xamlUserType.AddMemberName("IsBusy");
                    xamlUserType.AddMemberName("IsSecondary");
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 25:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.ValueType"));
                    xamlUserType.StaticInitializer = StaticInitializer_25_Thickness;
                    xamlUserType.AddMemberName("Left");
                    xamlUserType.AddMemberName("Top");
                    xamlUserType.AddMemberName("Right");
                    xamlUserType.AddMemberName("Bottom");
                    xamlType = xamlUserType;
                    break;
                }
            case 26:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.UserControl"));
                    xamlUserType.Activator = Activate_26_AnimatedTextField;
                    xamlUserType.StaticInitializer = StaticInitializer_26_AnimatedTextField;
                    xamlUserType.AddMemberName("Label");
                    xamlUserType.AddMemberName("Hint");
                    xamlUserType.AddMemberName("Placeholder");
                    xamlUserType.AddMemberName("Text");
                    xamlUserType.AddMemberName("IsPassword");
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 27:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.UserControl"));
                    xamlUserType.Activator = Activate_27_RootTitleBox;
                    xamlUserType.StaticInitializer = StaticInitializer_27_RootTitleBox;
                    xamlUserType.AddMemberName("Title");
                    xamlUserType.AddMemberName("Subtitle");
                    xamlUserType.AddMemberName("ActionContent");
                    xamlUserType.AddMemberName("IconContent");
                    xamlUserType.AddMemberName("FullHeightContent");
                    xamlUserType.AddMemberName("FullHeightActionContent");
                    xamlUserType.AddMemberName("RightContent");
                    xamlUserType.AddMemberName("DragRegion");
                    xamlUserType.AddMemberName("FirstSecondaryButton");
                    xamlUserType.AddMemberName("SecondSecondaryButton");
                    xamlUserType.AddMemberName("ThirdSecondaryButton");
                    xamlUserType.AddMemberName("FullHeightButton");
                    xamlType = xamlUserType;
                    break;
                }
            case 28:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.Page"));
                    xamlUserType.Activator = Activate_28_MainPage;
                    xamlUserType.StaticInitializer = StaticInitializer_28_MainPage;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 29:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 30:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.Activator = Activate_30_MainWindow;
                    xamlUserType.StaticInitializer = StaticInitializer_30_MainWindow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 31:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.Control"));
                    xamlUserType.Activator = Activate_31_NumberBox;
                    xamlUserType.StaticInitializer = StaticInitializer_31_NumberBox;
                    xamlUserType.AddMemberName("Minimum");
                    xamlUserType.AddMemberName("SpinButtonPlacementMode");
                    xamlUserType.AddMemberName("AcceptsExpression");
                    xamlUserType.AddMemberName("Description");
                    xamlUserType.AddMemberName("Header");
                    xamlUserType.AddMemberName("HeaderTemplate");
                    xamlUserType.AddMemberName("IsWrapEnabled");
                    xamlUserType.AddMemberName("LargeChange");
                    xamlUserType.AddMemberName("Maximum");
                    xamlUserType.AddMemberName("NumberFormatter");
                    xamlUserType.AddMemberName("PlaceholderText");
                    xamlUserType.AddMemberName("PreventKeyboardDisplayOnProgrammaticFocus");
                    xamlUserType.AddMemberName("SelectionFlyout");
                    xamlUserType.AddMemberName("SelectionHighlightColor");
                    xamlUserType.AddMemberName("SmallChange");
                    xamlUserType.AddMemberName("Text");
                    xamlUserType.AddMemberName("TextReadingOrder");
                    xamlUserType.AddMemberName("ValidationMode");
                    xamlUserType.AddMemberName("Value");
                    xamlType = xamlUserType;
                    break;
                }
            case 32:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    xamlUserType.StaticInitializer = StaticInitializer_32_NumberBoxSpinButtonPlacementMode;
                    xamlUserType.AddEnumValue("Hidden", (global::Microsoft.UI.Xaml.Controls.NumberBoxSpinButtonPlacementMode)(0));
                    xamlUserType.AddEnumValue("Compact", (global::Microsoft.UI.Xaml.Controls.NumberBoxSpinButtonPlacementMode)(1));
                    xamlUserType.AddEnumValue("Inline", (global::Microsoft.UI.Xaml.Controls.NumberBoxSpinButtonPlacementMode)(2));
                    xamlType = xamlUserType;
                    break;
                }
            case 33:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 34:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, null);
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_34_INumberFormatter2;
                    xamlType = xamlUserType;
                    break;
                }
            case 35:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 36:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 37:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 38:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    xamlUserType.StaticInitializer = StaticInitializer_38_NumberBoxValidationMode;
                    xamlUserType.AddEnumValue("InvalidInputOverwritten", (global::Microsoft.UI.Xaml.Controls.NumberBoxValidationMode)(0));
                    xamlUserType.AddEnumValue("Disabled", (global::Microsoft.UI.Xaml.Controls.NumberBoxValidationMode)(1));
                    xamlType = xamlUserType;
                    break;
                }
            case 39:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_39_BuildingArticleEditorWindow;
                    xamlUserType.AddMemberName("SavedArticleId");
                    xamlUserType.AddMemberName("SavedArticle");
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 40:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 41:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Newtonsoft.Json.Linq.JContainer"));
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_41_JObject;
                    xamlUserType.DictionaryAdd = MapAdd_41_JObject;
                    xamlType = xamlUserType;
                    break;
                }
            case 42:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Newtonsoft.Json.Linq.JToken"));
                    xamlUserType.StaticInitializer = StaticInitializer_42_JContainer;
                    xamlUserType.CollectionAdd = VectorAdd_42_JContainer;
                    xamlType = xamlUserType;
                    break;
                }
            case 43:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Object"));
                    xamlUserType.StaticInitializer = StaticInitializer_43_JToken;
                    xamlUserType.AddMemberName("Parent");
                    xamlUserType.AddMemberName("Root");
                    xamlUserType.AddMemberName("Type");
                    xamlUserType.AddMemberName("HasValues");
                    xamlUserType.AddMemberName("Next");
                    xamlUserType.AddMemberName("Previous");
                    xamlUserType.AddMemberName("Path");
                    xamlUserType.AddMemberName("First");
                    xamlUserType.AddMemberName("Last");
                    xamlType = xamlUserType;
                    break;
                }
            case 44:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    xamlUserType.StaticInitializer = StaticInitializer_44_JTokenType;
                    xamlUserType.AddEnumValue("None", (global::Newtonsoft.Json.Linq.JTokenType)(0));
                    xamlUserType.AddEnumValue("Object", (global::Newtonsoft.Json.Linq.JTokenType)(1));
                    xamlUserType.AddEnumValue("Array", (global::Newtonsoft.Json.Linq.JTokenType)(2));
                    xamlUserType.AddEnumValue("Constructor", (global::Newtonsoft.Json.Linq.JTokenType)(3));
                    xamlUserType.AddEnumValue("Property", (global::Newtonsoft.Json.Linq.JTokenType)(4));
                    xamlUserType.AddEnumValue("Comment", (global::Newtonsoft.Json.Linq.JTokenType)(5));
                    xamlUserType.AddEnumValue("Integer", (global::Newtonsoft.Json.Linq.JTokenType)(6));
                    xamlUserType.AddEnumValue("Float", (global::Newtonsoft.Json.Linq.JTokenType)(7));
                    xamlUserType.AddEnumValue("String", (global::Newtonsoft.Json.Linq.JTokenType)(8));
                    xamlUserType.AddEnumValue("Boolean", (global::Newtonsoft.Json.Linq.JTokenType)(9));
                    xamlUserType.AddEnumValue("Null", (global::Newtonsoft.Json.Linq.JTokenType)(10));
                    xamlUserType.AddEnumValue("Undefined", (global::Newtonsoft.Json.Linq.JTokenType)(11));
                    xamlUserType.AddEnumValue("Date", (global::Newtonsoft.Json.Linq.JTokenType)(12));
                    xamlUserType.AddEnumValue("Raw", (global::Newtonsoft.Json.Linq.JTokenType)(13));
                    xamlUserType.AddEnumValue("Bytes", (global::Newtonsoft.Json.Linq.JTokenType)(14));
                    xamlUserType.AddEnumValue("Guid", (global::Newtonsoft.Json.Linq.JTokenType)(15));
                    xamlUserType.AddEnumValue("Uri", (global::Newtonsoft.Json.Linq.JTokenType)(16));
                    xamlUserType.AddEnumValue("TimeSpan", (global::Newtonsoft.Json.Linq.JTokenType)(17));
                    xamlType = xamlUserType;
                    break;
                }
            case 45:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_45_BuildingArticlePickerWindow;
                    xamlUserType.AddMemberName("SelectedArticle");
                    xamlUserType.AddMemberName("SelectionCommitted");
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 46:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Object"));
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_46_BuildingArticleRow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 47:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_47_BuildingBankAccountEditorWindow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 48:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_48_BuildingBankAccountsWindow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 49:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.UserControl"));
                    xamlUserType.StaticInitializer = StaticInitializer_49_BuildingIncomingDocumentsView;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 50:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.Button"));
                    xamlUserType.Activator = Activate_50_RootDatePickerButton;
                    xamlUserType.StaticInitializer = StaticInitializer_50_RootDatePickerButton;
                    xamlUserType.AddMemberName("SelectedDate");
                    xamlUserType.AddMemberName("LanguageCode");
                    xamlUserType.AddMemberName("HasSelectedDate");
                    xamlType = xamlUserType;
                    break;
                }
            case 51:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 52:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.ValueType"));
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_52_DateTimeOffset;
                    xamlType = xamlUserType;
                    break;
                }
            case 53:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_53_BuildingMaterialDocumentWindow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 54:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_54_BuildingRequirementEditorWindow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 55:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.UserControl"));
                    xamlUserType.StaticInitializer = StaticInitializer_55_BuildingRequirementsView;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 56:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_56_BuildingSupplierPickerWindow;
                    xamlUserType.AddMemberName("SelectedSupplierId");
                    xamlUserType.AddMemberName("SelectionCommitted");
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 57:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.Control"));
                    xamlUserType.Activator = Activate_57_InfoBar;
                    xamlUserType.StaticInitializer = StaticInitializer_57_InfoBar;
                    xamlUserType.SetContentPropertyName("Microsoft.UI.Xaml.Controls.InfoBar.Content");
                    xamlUserType.AddMemberName("Content");
                    xamlUserType.AddMemberName("IsClosable");
                    xamlUserType.AddMemberName("IsOpen");
                    xamlUserType.AddMemberName("ActionButton");
                    xamlUserType.AddMemberName("CloseButtonCommand");
                    xamlUserType.AddMemberName("CloseButtonCommandParameter");
                    xamlUserType.AddMemberName("CloseButtonStyle");
                    xamlUserType.AddMemberName("ContentTemplate");
                    xamlUserType.AddMemberName("IconSource");
                    xamlUserType.AddMemberName("IsIconVisible");
                    xamlUserType.AddMemberName("Message");
                    xamlUserType.AddMemberName("Severity");
                    xamlUserType.AddMemberName("TemplateSettings");
                    xamlUserType.AddMemberName("Title");
                    xamlType = xamlUserType;
                    break;
                }
            case 58:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 59:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, null);
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_59_ICommand;
                    xamlType = xamlUserType;
                    break;
                }
            case 60:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 61:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    xamlUserType.StaticInitializer = StaticInitializer_61_InfoBarSeverity;
                    xamlUserType.AddEnumValue("Informational", (global::Microsoft.UI.Xaml.Controls.InfoBarSeverity)(0));
                    xamlUserType.AddEnumValue("Success", (global::Microsoft.UI.Xaml.Controls.InfoBarSeverity)(1));
                    xamlUserType.AddEnumValue("Warning", (global::Microsoft.UI.Xaml.Controls.InfoBarSeverity)(2));
                    xamlUserType.AddEnumValue("Error", (global::Microsoft.UI.Xaml.Controls.InfoBarSeverity)(3));
                    xamlType = xamlUserType;
                    break;
                }
            case 62:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.DependencyObject"));
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_62_InfoBarTemplateSettings;
                    xamlType = xamlUserType;
                    break;
                }
            case 63:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_63_BuildingUnitsWindow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 64:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Media.XamlCompositionBrushBase"));
                    xamlUserType.Activator = Activate_64_AcrylicBrush;
                    xamlUserType.StaticInitializer = StaticInitializer_64_AcrylicBrush;
                    xamlUserType.AddMemberName("TintColor");
                    xamlUserType.AddMemberName("TintOpacity");
                    xamlUserType.AddMemberName("TintLuminosityOpacity");
                    xamlUserType.AddMemberName("AlwaysUseFallback");
                    xamlUserType.AddMemberName("TintTransitionDuration");
                    xamlType = xamlUserType;
                    break;
                }
            case 65:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 66:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.ValueType"));
                    xamlUserType.SetBoxedType(GetXamlTypeByName("Double"));
                    xamlUserType.BoxInstance = xamlUserType.BoxType<double>;
                    xamlUserType.StaticInitializer = StaticInitializer_66_Nullable;
                    xamlUserType.SetIsReturnTypeStub();
                    xamlType = xamlUserType;
                    break;
                }
            case 67:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.ValueType"));
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_67_TimeSpan;
                    xamlType = xamlUserType;
                    break;
                }
            case 68:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_68_BuildingWindow;
                    xamlUserType.AddMemberName("BuildingId");
                    xamlUserType.AddMemberName("PresentationParent");
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 69:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.ContentControl"));
                    xamlUserType.Activator = Activate_69_NavigationView;
                    xamlUserType.StaticInitializer = StaticInitializer_69_NavigationView;
                    xamlUserType.AddMemberName("IsSettingsVisible");
                    xamlUserType.AddMemberName("IsBackButtonVisible");
                    xamlUserType.AddMemberName("IsPaneToggleButtonVisible");
                    xamlUserType.AddMemberName("IsPaneOpen");
                    xamlUserType.AddMemberName("PaneDisplayMode");
                    xamlUserType.AddMemberName("OpenPaneLength");
                    xamlUserType.AddMemberName("CompactPaneLength");
                    xamlUserType.AddMemberName("MenuItems");
                    xamlUserType.AddMemberName("AlwaysShowHeader");
                    xamlUserType.AddMemberName("AutoSuggestBox");
                    xamlUserType.AddMemberName("CompactModeThresholdWidth");
                    xamlUserType.AddMemberName("ContentOverlay");
                    xamlUserType.AddMemberName("DisplayMode");
                    xamlUserType.AddMemberName("ExpandedModeThresholdWidth");
                    xamlUserType.AddMemberName("FooterMenuItems");
                    xamlUserType.AddMemberName("FooterMenuItemsSource");
                    xamlUserType.AddMemberName("Header");
                    xamlUserType.AddMemberName("HeaderTemplate");
                    xamlUserType.AddMemberName("IsBackEnabled");
                    xamlUserType.AddMemberName("IsPaneVisible");
                    xamlUserType.AddMemberName("IsTitleBarAutoPaddingEnabled");
                    xamlUserType.AddMemberName("MenuItemContainerStyle");
                    xamlUserType.AddMemberName("MenuItemContainerStyleSelector");
                    xamlUserType.AddMemberName("MenuItemTemplate");
                    xamlUserType.AddMemberName("MenuItemTemplateSelector");
                    xamlUserType.AddMemberName("MenuItemsSource");
                    xamlUserType.AddMemberName("OverflowLabelMode");
                    xamlUserType.AddMemberName("PaneCustomContent");
                    xamlUserType.AddMemberName("PaneFooter");
                    xamlUserType.AddMemberName("PaneHeader");
                    xamlUserType.AddMemberName("PaneTitle");
                    xamlUserType.AddMemberName("PaneToggleButtonStyle");
                    xamlUserType.AddMemberName("SelectedItem");
                    xamlUserType.AddMemberName("SelectionFollowsFocus");
                    xamlUserType.AddMemberName("SettingsItem");
                    xamlUserType.AddMemberName("ShoulderNavigationEnabled");
                    xamlUserType.AddMemberName("TemplateSettings");
                    xamlType = xamlUserType;
                    break;
                }
            case 70:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    xamlUserType.StaticInitializer = StaticInitializer_70_NavigationViewBackButtonVisible;
                    xamlUserType.AddEnumValue("Collapsed", (global::Microsoft.UI.Xaml.Controls.NavigationViewBackButtonVisible)(0));
                    xamlUserType.AddEnumValue("Visible", (global::Microsoft.UI.Xaml.Controls.NavigationViewBackButtonVisible)(1));
                    xamlUserType.AddEnumValue("Auto", (global::Microsoft.UI.Xaml.Controls.NavigationViewBackButtonVisible)(2));
                    xamlType = xamlUserType;
                    break;
                }
            case 71:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    xamlUserType.StaticInitializer = StaticInitializer_71_NavigationViewPaneDisplayMode;
                    xamlUserType.AddEnumValue("Auto", (global::Microsoft.UI.Xaml.Controls.NavigationViewPaneDisplayMode)(0));
                    xamlUserType.AddEnumValue("Left", (global::Microsoft.UI.Xaml.Controls.NavigationViewPaneDisplayMode)(1));
                    xamlUserType.AddEnumValue("Top", (global::Microsoft.UI.Xaml.Controls.NavigationViewPaneDisplayMode)(2));
                    xamlUserType.AddEnumValue("LeftCompact", (global::Microsoft.UI.Xaml.Controls.NavigationViewPaneDisplayMode)(3));
                    xamlUserType.AddEnumValue("LeftMinimal", (global::Microsoft.UI.Xaml.Controls.NavigationViewPaneDisplayMode)(4));
                    xamlType = xamlUserType;
                    break;
                }
            case 72:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, null);
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_72_IList;
                    xamlUserType.CollectionAdd = VectorAdd_72_IList;
                    xamlType = xamlUserType;
                    break;
                }
            case 73:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 74:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 75:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    xamlUserType.StaticInitializer = StaticInitializer_75_NavigationViewDisplayMode;
                    xamlUserType.AddEnumValue("Minimal", (global::Microsoft.UI.Xaml.Controls.NavigationViewDisplayMode)(0));
                    xamlUserType.AddEnumValue("Compact", (global::Microsoft.UI.Xaml.Controls.NavigationViewDisplayMode)(1));
                    xamlUserType.AddEnumValue("Expanded", (global::Microsoft.UI.Xaml.Controls.NavigationViewDisplayMode)(2));
                    xamlType = xamlUserType;
                    break;
                }
            case 76:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 77:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 78:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    xamlUserType.StaticInitializer = StaticInitializer_78_NavigationViewOverflowLabelMode;
                    xamlUserType.AddEnumValue("MoreLabel", (global::Microsoft.UI.Xaml.Controls.NavigationViewOverflowLabelMode)(0));
                    xamlUserType.AddEnumValue("NoLabel", (global::Microsoft.UI.Xaml.Controls.NavigationViewOverflowLabelMode)(1));
                    xamlType = xamlUserType;
                    break;
                }
            case 79:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    xamlUserType.StaticInitializer = StaticInitializer_79_NavigationViewSelectionFollowsFocus;
                    xamlUserType.AddEnumValue("Disabled", (global::Microsoft.UI.Xaml.Controls.NavigationViewSelectionFollowsFocus)(0));
                    xamlUserType.AddEnumValue("Enabled", (global::Microsoft.UI.Xaml.Controls.NavigationViewSelectionFollowsFocus)(1));
                    xamlType = xamlUserType;
                    break;
                }
            case 80:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    xamlUserType.StaticInitializer = StaticInitializer_80_NavigationViewShoulderNavigationEnabled;
                    xamlUserType.AddEnumValue("WhenSelectionFollowsFocus", (global::Microsoft.UI.Xaml.Controls.NavigationViewShoulderNavigationEnabled)(0));
                    xamlUserType.AddEnumValue("Always", (global::Microsoft.UI.Xaml.Controls.NavigationViewShoulderNavigationEnabled)(1));
                    xamlUserType.AddEnumValue("Never", (global::Microsoft.UI.Xaml.Controls.NavigationViewShoulderNavigationEnabled)(2));
                    xamlType = xamlUserType;
                    break;
                }
            case 81:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.DependencyObject"));
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_81_NavigationViewTemplateSettings;
                    xamlType = xamlUserType;
                    break;
                }
            case 82:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationViewItemBase"));
                    xamlUserType.Activator = Activate_82_NavigationViewItem;
                    xamlUserType.StaticInitializer = StaticInitializer_82_NavigationViewItem;
                    xamlUserType.AddMemberName("Icon");
                    xamlUserType.AddMemberName("CompactPaneLength");
                    xamlUserType.AddMemberName("HasUnrealizedChildren");
                    xamlUserType.AddMemberName("InfoBadge");
                    xamlUserType.AddMemberName("IsChildSelected");
                    xamlUserType.AddMemberName("IsExpanded");
                    xamlUserType.AddMemberName("MenuItems");
                    xamlUserType.AddMemberName("MenuItemsSource");
                    xamlUserType.AddMemberName("SelectsOnInvoked");
                    xamlType = xamlUserType;
                    break;
                }
            case 83:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.ContentControl"));
                    xamlUserType.StaticInitializer = StaticInitializer_83_NavigationViewItemBase;
                    xamlUserType.AddMemberName("IsSelected");
                    xamlType = xamlUserType;
                    break;
                }
            case 84:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 85:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.Control"));
                    xamlUserType.StaticInitializer = StaticInitializer_85_InfoBadge;
                    xamlUserType.SetIsReturnTypeStub();
                    xamlType = xamlUserType;
                    break;
                }
            case 86:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationViewItemBase"));
                    xamlUserType.Activator = Activate_86_NavigationViewItemHeader;
                    xamlUserType.StaticInitializer = StaticInitializer_86_NavigationViewItemHeader;
                    xamlType = xamlUserType;
                    break;
                }
            case 87:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_87_BuildingWorkspaceWindow;
                    xamlUserType.AddMemberName("BuildingId");
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 88:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                    break;
                }
            case 89:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.UserControl"));
                    xamlUserType.StaticInitializer = StaticInitializer_89_CompanySelectionView;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 90:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_90_CompanySettingsWindow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 91:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.UserControl"));
                    xamlUserType.StaticInitializer = StaticInitializer_91_DashboardView;
                    xamlUserType.AddMemberName("SelectedBillingEntranceId");
                    xamlUserType.AddMemberName("SelectedBillingInvoiceAmountText");
                    xamlUserType.AddMemberName("CanCreateBillingInvoices");
                    xamlUserType.AddMemberName("CanResolveBillingDocuments");
                    xamlUserType.AddMemberName("BillingCreateStatusText");
                    xamlUserType.AddMemberName("BillingCreateToolTipText");
                    xamlUserType.AddMemberName("MissingBillingRequirements");
                    xamlUserType.AddMemberName("SelectedBillingAllocationMethod");
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 92:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.ValueType"));
                    xamlUserType.SetBoxedType(GetXamlTypeByName("Int32"));
                    xamlUserType.BoxInstance = xamlUserType.BoxType<int>;
                    xamlUserType.StaticInitializer = StaticInitializer_92_Nullable;
                    xamlUserType.SetIsReturnTypeStub();
                    xamlType = xamlUserType;
                    break;
                }
            case 93:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, null);
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_93_IReadOnlyList;
                    xamlType = xamlUserType;
                    break;
                }
            case 94:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_94_HousingLawTasksWindow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 95:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_95_InvoiceItemEditorWindow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 96:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_96_InvoicePreparationWindow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 97:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_97_InvoicePrintWindow;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 98:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.UserControl"));
                    xamlUserType.StaticInitializer = StaticInitializer_98_LoginView;
                    xamlUserType.AddMemberName("Username");
                    xamlUserType.AddMemberName("Password");
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 99:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.UserControl"));
                    xamlUserType.StaticInitializer = StaticInitializer_99_RootyChatView;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 100:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.UserControl"));
                    xamlUserType.StaticInitializer = StaticInitializer_100_SupportTicketsView;
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 101:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    xamlUserType.StaticInitializer = StaticInitializer_101_UserProfileWindow;
                    xamlUserType.AddMemberName("SelectedLanguage");
                    xamlUserType.SetIsLocalType();
                    xamlType = xamlUserType;
                    break;
                }
            case 102:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    xamlUserType.StaticInitializer = StaticInitializer_102_LanguageX;
                    xamlUserType.AddEnumValue("Makedonski", (global::TranslateX.LanguageX)(0));
                    xamlUserType.AddEnumValue("Albanski", (global::TranslateX.LanguageX)(1));
                    xamlUserType.AddEnumValue("Turski", (global::TranslateX.LanguageX)(2));
                    xamlUserType.AddEnumValue("Angliski", (global::TranslateX.LanguageX)(3));
                    xamlUserType.AddEnumValue("Germanski", (global::TranslateX.LanguageX)(4));
                    xamlUserType.AddEnumValue("Italijanski", (global::TranslateX.LanguageX)(5));
                    xamlUserType.AddEnumValue("Francuski", (global::TranslateX.LanguageX)(6));
                    xamlUserType.AddEnumValue("Ruski", (global::TranslateX.LanguageX)(7));
                    xamlUserType.AddEnumValue("Spanski", (global::TranslateX.LanguageX)(8));
                    xamlUserType.AddEnumValue("Srpski", (global::TranslateX.LanguageX)(9));
                    xamlUserType.AddEnumValue("Grcki", (global::TranslateX.LanguageX)(10));
                    xamlUserType.AddEnumValue("Kineski", (global::TranslateX.LanguageX)(11));
                    xamlUserType.AddEnumValue("Arapski", (global::TranslateX.LanguageX)(12));
                    xamlUserType.AddEnumValue("Romanski", (global::TranslateX.LanguageX)(13));
                    xamlType = xamlUserType;
                    break;
                }
            case 103:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.DependencyObject"));
                    xamlUserType.Activator = Activate_103_TreeViewNode;
                    xamlUserType.StaticInitializer = StaticInitializer_103_TreeViewNode;
                    xamlUserType.AddMemberName("Children");
                    xamlUserType.AddMemberName("Content");
                    xamlUserType.AddMemberName("Depth");
                    xamlUserType.AddMemberName("HasChildren");
                    xamlUserType.AddMemberName("HasUnrealizedChildren");
                    xamlUserType.AddMemberName("IsExpanded");
                    xamlUserType.AddMemberName("Parent");
                    xamlUserType.SetIsBindable();
                    xamlType = xamlUserType;
                    break;
                }
            case 104:
                {
                    var xamlUserType = new XamlUserType(this, typeName, type, null);
                    xamlUserType.SetIsReturnTypeStub();
                    xamlUserType.StaticInitializer = StaticInitializer_104_IList;
                    xamlUserType.CollectionAdd = VectorAdd_104_IList;
                    xamlType = xamlUserType;
                    break;
                }
            }
            return xamlType!;
        }
    }
}
