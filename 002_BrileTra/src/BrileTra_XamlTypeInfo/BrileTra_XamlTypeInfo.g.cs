#pragma warning disable 1591

namespace BrileTra.BrileTra_XamlTypeInfo
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.UI.Xaml.Markup.Compiler"," 3.0.0.2609")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    internal partial class XamlTypeInfoProvider
    {
        private global::System.Collections.Generic.List<global::Microsoft.UI.Xaml.Markup.IXamlMetadataProvider> _otherProviders;

        public global::Microsoft.UI.Xaml.Markup.IXamlType GetXamlTypeByType(global::System.Type type)
        {
            global::Microsoft.UI.Xaml.Markup.IXamlType xamlType;

            lock (_xamlTypeCacheByType)
            {
                if (_xamlTypeCacheByType.TryGetValue(type, out xamlType))
                {
                    return xamlType;
                }

                int typeIndex = LookupTypeIndexByType(type);
                if (typeIndex != -1)
                {
                    xamlType = CreateXamlType(typeIndex);
                }
                global::BrileTra.BrileTra_XamlTypeInfo.XamlUserType isUserType = xamlType as global::BrileTra.BrileTra_XamlTypeInfo.XamlUserType;
                if (xamlType == null || (isUserType != null && isUserType.IsReturnTypeStub && !isUserType.IsLocalType))
                {
                    global::Microsoft.UI.Xaml.Markup.IXamlType externalXamlType = CheckOtherMetadataProvidersForType(type);
                    if (externalXamlType != null)
                    {
                        if (externalXamlType.IsConstructible || xamlType == null)
                        {
                            xamlType = externalXamlType;
                        }
                    }
                }

                if (xamlType != null)
                {
                    _xamlTypeCacheByName.Add(xamlType.FullName, xamlType);
                    _xamlTypeCacheByType.Add(xamlType.UnderlyingType, xamlType);
                }

            }
            return xamlType;
        }

        public global::Microsoft.UI.Xaml.Markup.IXamlType GetXamlTypeByName(string typeName)
        {
            if (string.IsNullOrEmpty(typeName))
            {
                return null;
            }

            global::Microsoft.UI.Xaml.Markup.IXamlType xamlType = null;

            lock (_xamlTypeCacheByType)
            {
                if (_xamlTypeCacheByName.TryGetValue(typeName, out xamlType))
                {
                    return xamlType;
                }

                int typeIndex = LookupTypeIndexByName(typeName);
                if (typeIndex != -1)
                {
                    xamlType = CreateXamlType(typeIndex);
                }
                global::BrileTra.BrileTra_XamlTypeInfo.XamlUserType isUserType = xamlType as global::BrileTra.BrileTra_XamlTypeInfo.XamlUserType;
                if (xamlType == null || (isUserType != null && isUserType.IsReturnTypeStub && !isUserType.IsLocalType))
                {
                    global::Microsoft.UI.Xaml.Markup.IXamlType externalXamlType = CheckOtherMetadataProvidersForName(typeName);

                    if (externalXamlType != null)
                    {
                        if (externalXamlType.IsConstructible || xamlType == null)
                        {
                            xamlType = externalXamlType;
                        }
                    }
                }

                if (xamlType != null)
                {
                    _xamlTypeCacheByName.Add(xamlType.FullName, xamlType);
                    _xamlTypeCacheByType.Add(xamlType.UnderlyingType, xamlType);
                }

            }
            return xamlType;
        }

        public global::Microsoft.UI.Xaml.Markup.IXamlMember GetMemberByLongName(string longMemberName)
        {
            if(string.IsNullOrEmpty(longMemberName))
            {
                return null;
            }

            global::Microsoft.UI.Xaml.Markup.IXamlMember xamlMember = null;
            lock(_xamlMembers)
            {
                if(_xamlMembers.TryGetValue(longMemberName, out xamlMember))
                {
                    return xamlMember;
                }

                xamlMember = CreateXamlMember(longMemberName);
                if (xamlMember != null)
                {
                    _xamlMembers.Add(longMemberName, xamlMember);
                }
            }
            return xamlMember;
        }

        private string[] _typeNameTable;
        private global::System.Type[] _typeTable;

        private void InitTypeTables()
        {
            _typeNameTable = new string[105];
            _typeNameTable[0] = "Microsoft.UI.Xaml.Controls.XamlControlsResources";
            _typeNameTable[1] = "Microsoft.UI.Xaml.ResourceDictionary";
            _typeNameTable[2] = "Object";
            _typeNameTable[3] = "Boolean";
            _typeNameTable[4] = "Windows.UI.Color";
            _typeNameTable[5] = "System.ValueType";
            _typeNameTable[6] = "Byte";
            _typeNameTable[7] = "Microsoft.UI.Xaml.Media.MicaBackdrop";
            _typeNameTable[8] = "Microsoft.UI.Xaml.Media.SystemBackdrop";
            _typeNameTable[9] = "Microsoft.UI.Composition.SystemBackdrops.MicaKind";
            _typeNameTable[10] = "System.Enum";
            _typeNameTable[11] = "BrileTra.Controls.VelriMexTitleBar";
            _typeNameTable[12] = "Microsoft.UI.Xaml.Controls.UserControl";
            _typeNameTable[13] = "String";
            _typeNameTable[14] = "Microsoft.UI.Xaml.FrameworkElement";
            _typeNameTable[15] = "Microsoft.UI.Xaml.Controls.Button";
            _typeNameTable[16] = "Microsoft.UI.Xaml.Style";
            _typeNameTable[17] = "BrileTra.CompanyWorkspaceWindow";
            _typeNameTable[18] = "Microsoft.UI.Xaml.Window";
            _typeNameTable[19] = "Microsoft.UI.Xaml.Controls.ProgressRing";
            _typeNameTable[20] = "Microsoft.UI.Xaml.Controls.Control";
            _typeNameTable[21] = "Double";
            _typeNameTable[22] = "Microsoft.UI.Xaml.Controls.ProgressRingTemplateSettings";
            _typeNameTable[23] = "Microsoft.UI.Xaml.DependencyObject";
            _typeNameTable[24] = "BrileTra.Controls.AnimatedActionButton";
            _typeNameTable[25] = "Microsoft.UI.Xaml.Thickness";
            _typeNameTable[26] = "BrileTra.Controls.AnimatedTextField";
            _typeNameTable[27] = "Root.WinUI.Controls.RootTitleBox";
            _typeNameTable[28] = "BrileTra.MainPage";
            _typeNameTable[29] = "Microsoft.UI.Xaml.Controls.Page";
            _typeNameTable[30] = "BrileTra.MainWindow";
            _typeNameTable[31] = "Microsoft.UI.Xaml.Controls.NumberBox";
            _typeNameTable[32] = "Microsoft.UI.Xaml.Controls.NumberBoxSpinButtonPlacementMode";
            _typeNameTable[33] = "Microsoft.UI.Xaml.DataTemplate";
            _typeNameTable[34] = "Windows.Globalization.NumberFormatting.INumberFormatter2";
            _typeNameTable[35] = "Microsoft.UI.Xaml.Controls.Primitives.FlyoutBase";
            _typeNameTable[36] = "Microsoft.UI.Xaml.Media.SolidColorBrush";
            _typeNameTable[37] = "Microsoft.UI.Xaml.TextReadingOrder";
            _typeNameTable[38] = "Microsoft.UI.Xaml.Controls.NumberBoxValidationMode";
            _typeNameTable[39] = "BrileTra.Views.BuildingArticleEditorWindow";
            _typeNameTable[40] = "Int32";
            _typeNameTable[41] = "Newtonsoft.Json.Linq.JObject";
            _typeNameTable[42] = "Newtonsoft.Json.Linq.JContainer";
            _typeNameTable[43] = "Newtonsoft.Json.Linq.JToken";
            _typeNameTable[44] = "Newtonsoft.Json.Linq.JTokenType";
            _typeNameTable[45] = "BrileTra.Views.BuildingArticlePickerWindow";
            _typeNameTable[46] = "BrileTra.Views.BuildingArticleRow";
            _typeNameTable[47] = "BrileTra.Views.BuildingBankAccountEditorWindow";
            _typeNameTable[48] = "BrileTra.Views.BuildingBankAccountsWindow";
            _typeNameTable[49] = "BrileTra.Views.BuildingIncomingDocumentsView";
            _typeNameTable[50] = "Root.WinUI.Controls.RootDatePickerButton";
            _typeNameTable[51] = "Microsoft.UI.Xaml.Controls.ContentControl";
            _typeNameTable[52] = "System.DateTimeOffset";
            _typeNameTable[53] = "BrileTra.Views.BuildingMaterialDocumentWindow";
            _typeNameTable[54] = "BrileTra.Views.BuildingRequirementEditorWindow";
            _typeNameTable[55] = "BrileTra.Views.BuildingRequirementsView";
            _typeNameTable[56] = "BrileTra.Views.BuildingSupplierPickerWindow";
            _typeNameTable[57] = "Microsoft.UI.Xaml.Controls.InfoBar";
            _typeNameTable[58] = "Microsoft.UI.Xaml.Controls.Primitives.ButtonBase";
            _typeNameTable[59] = "System.Windows.Input.ICommand";
            _typeNameTable[60] = "Microsoft.UI.Xaml.Controls.IconSource";
            _typeNameTable[61] = "Microsoft.UI.Xaml.Controls.InfoBarSeverity";
            _typeNameTable[62] = "Microsoft.UI.Xaml.Controls.InfoBarTemplateSettings";
            _typeNameTable[63] = "BrileTra.Views.BuildingUnitsWindow";
            _typeNameTable[64] = "Microsoft.UI.Xaml.Media.AcrylicBrush";
            _typeNameTable[65] = "Microsoft.UI.Xaml.Media.XamlCompositionBrushBase";
            _typeNameTable[66] = "System.Nullable`1<Double>";
            _typeNameTable[67] = "TimeSpan";
            _typeNameTable[68] = "BrileTra.Views.BuildingWindow";
            _typeNameTable[69] = "Microsoft.UI.Xaml.Controls.NavigationView";
            _typeNameTable[70] = "Microsoft.UI.Xaml.Controls.NavigationViewBackButtonVisible";
            _typeNameTable[71] = "Microsoft.UI.Xaml.Controls.NavigationViewPaneDisplayMode";
            _typeNameTable[72] = "System.Collections.Generic.IList`1<Object>";
            _typeNameTable[73] = "Microsoft.UI.Xaml.Controls.AutoSuggestBox";
            _typeNameTable[74] = "Microsoft.UI.Xaml.UIElement";
            _typeNameTable[75] = "Microsoft.UI.Xaml.Controls.NavigationViewDisplayMode";
            _typeNameTable[76] = "Microsoft.UI.Xaml.Controls.StyleSelector";
            _typeNameTable[77] = "Microsoft.UI.Xaml.Controls.DataTemplateSelector";
            _typeNameTable[78] = "Microsoft.UI.Xaml.Controls.NavigationViewOverflowLabelMode";
            _typeNameTable[79] = "Microsoft.UI.Xaml.Controls.NavigationViewSelectionFollowsFocus";
            _typeNameTable[80] = "Microsoft.UI.Xaml.Controls.NavigationViewShoulderNavigationEnabled";
            _typeNameTable[81] = "Microsoft.UI.Xaml.Controls.NavigationViewTemplateSettings";
            _typeNameTable[82] = "Microsoft.UI.Xaml.Controls.NavigationViewItem";
            _typeNameTable[83] = "Microsoft.UI.Xaml.Controls.NavigationViewItemBase";
            _typeNameTable[84] = "Microsoft.UI.Xaml.Controls.IconElement";
            _typeNameTable[85] = "Microsoft.UI.Xaml.Controls.InfoBadge";
            _typeNameTable[86] = "Microsoft.UI.Xaml.Controls.NavigationViewItemHeader";
            _typeNameTable[87] = "BrileTra.Views.BuildingWorkspaceWindow";
            _typeNameTable[88] = "Microsoft.UI.Xaml.Controls.ListViewItem";
            _typeNameTable[89] = "BrileTra.Views.CompanySelectionView";
            _typeNameTable[90] = "BrileTra.Views.CompanySettingsWindow";
            _typeNameTable[91] = "BrileTra.Views.DashboardView";
            _typeNameTable[92] = "System.Nullable`1<Int32>";
            _typeNameTable[93] = "System.Collections.Generic.IReadOnlyList`1<BrileTra.Views.BillingView.MissingRequirement>";
            _typeNameTable[94] = "BrileTra.Views.HousingLawTasksWindow";
            _typeNameTable[95] = "BrileTra.Views.InvoiceItemEditorWindow";
            _typeNameTable[96] = "BrileTra.Views.InvoicePreparationWindow";
            _typeNameTable[97] = "BrileTra.Views.InvoicePrintWindow";
            _typeNameTable[98] = "BrileTra.Views.LoginView";
            _typeNameTable[99] = "BrileTra.Views.RootyChatView";
            _typeNameTable[100] = "BrileTra.Views.SupportTicketsView";
            _typeNameTable[101] = "BrileTra.Views.UserProfileWindow";
            _typeNameTable[102] = "TranslateX.LanguageX";
            _typeNameTable[103] = "Microsoft.UI.Xaml.Controls.TreeViewNode";
            _typeNameTable[104] = "System.Collections.Generic.IList`1<Microsoft.UI.Xaml.Controls.TreeViewNode>";

            _typeTable = new global::System.Type[105];
            _typeTable[0] = typeof(global::Microsoft.UI.Xaml.Controls.XamlControlsResources);
            _typeTable[1] = typeof(global::Microsoft.UI.Xaml.ResourceDictionary);
            _typeTable[2] = typeof(object);
            _typeTable[3] = typeof(bool);
            _typeTable[4] = typeof(global::Windows.UI.Color);
            _typeTable[5] = typeof(global::System.ValueType);
            _typeTable[6] = typeof(byte);
            _typeTable[7] = typeof(global::Microsoft.UI.Xaml.Media.MicaBackdrop);
            _typeTable[8] = typeof(global::Microsoft.UI.Xaml.Media.SystemBackdrop);
            _typeTable[9] = typeof(global::Microsoft.UI.Composition.SystemBackdrops.MicaKind);
            _typeTable[10] = typeof(global::System.Enum);
            _typeTable[11] = typeof(global::BrileTra.Controls.VelriMexTitleBar);
            _typeTable[12] = typeof(global::Microsoft.UI.Xaml.Controls.UserControl);
            _typeTable[13] = typeof(string);
            _typeTable[14] = typeof(global::Microsoft.UI.Xaml.FrameworkElement);
            _typeTable[15] = typeof(global::Microsoft.UI.Xaml.Controls.Button);
            _typeTable[16] = typeof(global::Microsoft.UI.Xaml.Style);
            _typeTable[17] = typeof(global::BrileTra.CompanyWorkspaceWindow);
            _typeTable[18] = typeof(global::Microsoft.UI.Xaml.Window);
            _typeTable[19] = typeof(global::Microsoft.UI.Xaml.Controls.ProgressRing);
            _typeTable[20] = typeof(global::Microsoft.UI.Xaml.Controls.Control);
            _typeTable[21] = typeof(double);
            _typeTable[22] = typeof(global::Microsoft.UI.Xaml.Controls.ProgressRingTemplateSettings);
            _typeTable[23] = typeof(global::Microsoft.UI.Xaml.DependencyObject);
            _typeTable[24] = typeof(global::BrileTra.Controls.AnimatedActionButton);
            _typeTable[25] = typeof(global::Microsoft.UI.Xaml.Thickness);
            _typeTable[26] = typeof(global::BrileTra.Controls.AnimatedTextField);
            _typeTable[27] = typeof(global::Root.WinUI.Controls.RootTitleBox);
            _typeTable[28] = typeof(global::BrileTra.MainPage);
            _typeTable[29] = typeof(global::Microsoft.UI.Xaml.Controls.Page);
            _typeTable[30] = typeof(global::BrileTra.MainWindow);
            _typeTable[31] = typeof(global::Microsoft.UI.Xaml.Controls.NumberBox);
            _typeTable[32] = typeof(global::Microsoft.UI.Xaml.Controls.NumberBoxSpinButtonPlacementMode);
            _typeTable[33] = typeof(global::Microsoft.UI.Xaml.DataTemplate);
            _typeTable[34] = typeof(global::Windows.Globalization.NumberFormatting.INumberFormatter2);
            _typeTable[35] = typeof(global::Microsoft.UI.Xaml.Controls.Primitives.FlyoutBase);
            _typeTable[36] = typeof(global::Microsoft.UI.Xaml.Media.SolidColorBrush);
            _typeTable[37] = typeof(global::Microsoft.UI.Xaml.TextReadingOrder);
            _typeTable[38] = typeof(global::Microsoft.UI.Xaml.Controls.NumberBoxValidationMode);
            _typeTable[39] = typeof(global::BrileTra.Views.BuildingArticleEditorWindow);
            _typeTable[40] = typeof(int);
            _typeTable[41] = typeof(global::Newtonsoft.Json.Linq.JObject);
            _typeTable[42] = typeof(global::Newtonsoft.Json.Linq.JContainer);
            _typeTable[43] = typeof(global::Newtonsoft.Json.Linq.JToken);
            _typeTable[44] = typeof(global::Newtonsoft.Json.Linq.JTokenType);
            _typeTable[45] = typeof(global::BrileTra.Views.BuildingArticlePickerWindow);
            _typeTable[46] = typeof(global::BrileTra.Views.BuildingArticleRow);
            _typeTable[47] = typeof(global::BrileTra.Views.BuildingBankAccountEditorWindow);
            _typeTable[48] = typeof(global::BrileTra.Views.BuildingBankAccountsWindow);
            _typeTable[49] = typeof(global::BrileTra.Views.BuildingIncomingDocumentsView);
            _typeTable[50] = typeof(global::Root.WinUI.Controls.RootDatePickerButton);
            _typeTable[51] = typeof(global::Microsoft.UI.Xaml.Controls.ContentControl);
            _typeTable[52] = typeof(global::System.DateTimeOffset);
            _typeTable[53] = typeof(global::BrileTra.Views.BuildingMaterialDocumentWindow);
            _typeTable[54] = typeof(global::BrileTra.Views.BuildingRequirementEditorWindow);
            _typeTable[55] = typeof(global::BrileTra.Views.BuildingRequirementsView);
            _typeTable[56] = typeof(global::BrileTra.Views.BuildingSupplierPickerWindow);
            _typeTable[57] = typeof(global::Microsoft.UI.Xaml.Controls.InfoBar);
            _typeTable[58] = typeof(global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase);
            _typeTable[59] = typeof(global::System.Windows.Input.ICommand);
            _typeTable[60] = typeof(global::Microsoft.UI.Xaml.Controls.IconSource);
            _typeTable[61] = typeof(global::Microsoft.UI.Xaml.Controls.InfoBarSeverity);
            _typeTable[62] = typeof(global::Microsoft.UI.Xaml.Controls.InfoBarTemplateSettings);
            _typeTable[63] = typeof(global::BrileTra.Views.BuildingUnitsWindow);
            _typeTable[64] = typeof(global::Microsoft.UI.Xaml.Media.AcrylicBrush);
            _typeTable[65] = typeof(global::Microsoft.UI.Xaml.Media.XamlCompositionBrushBase);
            _typeTable[66] = typeof(global::System.Nullable<double>);
            _typeTable[67] = typeof(global::System.TimeSpan);
            _typeTable[68] = typeof(global::BrileTra.Views.BuildingWindow);
            _typeTable[69] = typeof(global::Microsoft.UI.Xaml.Controls.NavigationView);
            _typeTable[70] = typeof(global::Microsoft.UI.Xaml.Controls.NavigationViewBackButtonVisible);
            _typeTable[71] = typeof(global::Microsoft.UI.Xaml.Controls.NavigationViewPaneDisplayMode);
            _typeTable[72] = typeof(global::System.Collections.Generic.IList<object>);
            _typeTable[73] = typeof(global::Microsoft.UI.Xaml.Controls.AutoSuggestBox);
            _typeTable[74] = typeof(global::Microsoft.UI.Xaml.UIElement);
            _typeTable[75] = typeof(global::Microsoft.UI.Xaml.Controls.NavigationViewDisplayMode);
            _typeTable[76] = typeof(global::Microsoft.UI.Xaml.Controls.StyleSelector);
            _typeTable[77] = typeof(global::Microsoft.UI.Xaml.Controls.DataTemplateSelector);
            _typeTable[78] = typeof(global::Microsoft.UI.Xaml.Controls.NavigationViewOverflowLabelMode);
            _typeTable[79] = typeof(global::Microsoft.UI.Xaml.Controls.NavigationViewSelectionFollowsFocus);
            _typeTable[80] = typeof(global::Microsoft.UI.Xaml.Controls.NavigationViewShoulderNavigationEnabled);
            _typeTable[81] = typeof(global::Microsoft.UI.Xaml.Controls.NavigationViewTemplateSettings);
            _typeTable[82] = typeof(global::Microsoft.UI.Xaml.Controls.NavigationViewItem);
            _typeTable[83] = typeof(global::Microsoft.UI.Xaml.Controls.NavigationViewItemBase);
            _typeTable[84] = typeof(global::Microsoft.UI.Xaml.Controls.IconElement);
            _typeTable[85] = typeof(global::Microsoft.UI.Xaml.Controls.InfoBadge);
            _typeTable[86] = typeof(global::Microsoft.UI.Xaml.Controls.NavigationViewItemHeader);
            _typeTable[87] = typeof(global::BrileTra.Views.BuildingWorkspaceWindow);
            _typeTable[88] = typeof(global::Microsoft.UI.Xaml.Controls.ListViewItem);
            _typeTable[89] = typeof(global::BrileTra.Views.CompanySelectionView);
            _typeTable[90] = typeof(global::BrileTra.Views.CompanySettingsWindow);
            _typeTable[91] = typeof(global::BrileTra.Views.DashboardView);
            _typeTable[92] = typeof(global::System.Nullable<int>);
            _typeTable[93] = typeof(global::System.Collections.Generic.IReadOnlyList<global::BrileTra.Views.BillingView.MissingRequirement>);
            _typeTable[94] = typeof(global::BrileTra.Views.HousingLawTasksWindow);
            _typeTable[95] = typeof(global::BrileTra.Views.InvoiceItemEditorWindow);
            _typeTable[96] = typeof(global::BrileTra.Views.InvoicePreparationWindow);
            _typeTable[97] = typeof(global::BrileTra.Views.InvoicePrintWindow);
            _typeTable[98] = typeof(global::BrileTra.Views.LoginView);
            _typeTable[99] = typeof(global::BrileTra.Views.RootyChatView);
            _typeTable[100] = typeof(global::BrileTra.Views.SupportTicketsView);
            _typeTable[101] = typeof(global::BrileTra.Views.UserProfileWindow);
            _typeTable[102] = typeof(global::TranslateX.LanguageX);
            _typeTable[103] = typeof(global::Microsoft.UI.Xaml.Controls.TreeViewNode);
            _typeTable[104] = typeof(global::System.Collections.Generic.IList<global::Microsoft.UI.Xaml.Controls.TreeViewNode>);
        }

        private int LookupTypeIndexByName(string typeName)
        {
            if (_typeNameTable == null)
            {
                InitTypeTables();
            }
            for (int i=0; i<_typeNameTable.Length; i++)
            {
                if(string.CompareOrdinal(_typeNameTable[i], typeName)==0)
                {
                    return i;
                }
            }
            return -1;
        }

        private int LookupTypeIndexByType(global::System.Type type)
        {
            if (_typeTable == null)
            {
                InitTypeTables();
            }
            for(int i=0; i<_typeTable.Length; i++)
            {
                if(type == _typeTable[i])
                {
                    return i;
                }
            }
            return -1;
        }

        private object Activate_0_XamlControlsResources() { return new global::Microsoft.UI.Xaml.Controls.XamlControlsResources(); }
        private object Activate_7_MicaBackdrop() { return new global::Microsoft.UI.Xaml.Media.MicaBackdrop(); }
        private object Activate_11_VelriMexTitleBar() { return new global::BrileTra.Controls.VelriMexTitleBar(); }
        private object Activate_19_ProgressRing() { return new global::Microsoft.UI.Xaml.Controls.ProgressRing(); }
        private object Activate_24_AnimatedActionButton() { return new global::BrileTra.Controls.AnimatedActionButton(); }
        private object Activate_26_AnimatedTextField() { return new global::BrileTra.Controls.AnimatedTextField(); }
        private object Activate_27_RootTitleBox() { return new global::Root.WinUI.Controls.RootTitleBox(); }
        private object Activate_28_MainPage() { return new global::BrileTra.MainPage(); }
        private object Activate_30_MainWindow() { return new global::BrileTra.MainWindow(); }
        private object Activate_31_NumberBox() { return new global::Microsoft.UI.Xaml.Controls.NumberBox(); }
        private object Activate_41_JObject() { return new global::Newtonsoft.Json.Linq.JObject(); }
        private object Activate_50_RootDatePickerButton() { return new global::Root.WinUI.Controls.RootDatePickerButton(); }
        private object Activate_57_InfoBar() { return new global::Microsoft.UI.Xaml.Controls.InfoBar(); }
        private object Activate_62_InfoBarTemplateSettings() { return new global::Microsoft.UI.Xaml.Controls.InfoBarTemplateSettings(); }
        private object Activate_64_AcrylicBrush() { return new global::Microsoft.UI.Xaml.Media.AcrylicBrush(); }
        private object Activate_69_NavigationView() { return new global::Microsoft.UI.Xaml.Controls.NavigationView(); }
        private object Activate_81_NavigationViewTemplateSettings() { return new global::Microsoft.UI.Xaml.Controls.NavigationViewTemplateSettings(); }
        private object Activate_82_NavigationViewItem() { return new global::Microsoft.UI.Xaml.Controls.NavigationViewItem(); }
        private object Activate_85_InfoBadge() { return new global::Microsoft.UI.Xaml.Controls.InfoBadge(); }
        private object Activate_86_NavigationViewItemHeader() { return new global::Microsoft.UI.Xaml.Controls.NavigationViewItemHeader(); }
        private object Activate_103_TreeViewNode() { return new global::Microsoft.UI.Xaml.Controls.TreeViewNode(); }
        private void StaticInitializer_0_XamlControlsResources() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.XamlControlsResources).TypeHandle); }
        private void StaticInitializer_4_Color() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Windows.UI.Color).TypeHandle); }
        private void StaticInitializer_5_ValueType() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::System.ValueType).TypeHandle); }
        private void StaticInitializer_6_Byte() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(byte).TypeHandle); }
        private void StaticInitializer_7_MicaBackdrop() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Media.MicaBackdrop).TypeHandle); }
        private void StaticInitializer_9_MicaKind() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Composition.SystemBackdrops.MicaKind).TypeHandle); }
        private void StaticInitializer_10_Enum() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::System.Enum).TypeHandle); }
        private void StaticInitializer_11_VelriMexTitleBar() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::BrileTra.Controls.VelriMexTitleBar).TypeHandle); }
        private void StaticInitializer_17_CompanyWorkspaceWindow() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::BrileTra.CompanyWorkspaceWindow).TypeHandle); }
        private void StaticInitializer_19_ProgressRing() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.ProgressRing).TypeHandle); }
        private void StaticInitializer_22_ProgressRingTemplateSettings() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.ProgressRingTemplateSettings).TypeHandle); }
        private void StaticInitializer_24_AnimatedActionButton() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::BrileTra.Controls.AnimatedActionButton).TypeHandle); }
        private void StaticInitializer_25_Thickness() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Thickness).TypeHandle); }
        private void StaticInitializer_26_AnimatedTextField() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::BrileTra.Controls.AnimatedTextField).TypeHandle); }
        private void StaticInitializer_27_RootTitleBox() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Root.WinUI.Controls.RootTitleBox).TypeHandle); }
        private void StaticInitializer_28_MainPage() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::BrileTra.MainPage).TypeHandle); }
        private void StaticInitializer_30_MainWindow() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::BrileTra.MainWindow).TypeHandle); }
        private void StaticInitializer_31_NumberBox() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.NumberBox).TypeHandle); }
        private void StaticInitializer_32_NumberBoxSpinButtonPlacementMode() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.NumberBoxSpinButtonPlacementMode).TypeHandle); }
        private void StaticInitializer_34_INumberFormatter2() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Windows.Globalization.NumberFormatting.INumberFormatter2).TypeHandle); }
        private void StaticInitializer_38_NumberBoxValidationMode() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.NumberBoxValidationMode).TypeHandle); }
        private void StaticInitializer_39_BuildingArticleEditorWindow() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::BrileTra.Views.BuildingArticleEditorWindow).TypeHandle); }
        private void StaticInitializer_41_JObject() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Newtonsoft.Json.Linq.JObject).TypeHandle); }
        private void StaticInitializer_42_JContainer() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Newtonsoft.Json.Linq.JContainer).TypeHandle); }
        private void StaticInitializer_43_JToken() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Newtonsoft.Json.Linq.JToken).TypeHandle); }
        private void StaticInitializer_44_JTokenType() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Newtonsoft.Json.Linq.JTokenType).TypeHandle); }
        private void StaticInitializer_45_BuildingArticlePickerWindow() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::BrileTra.Views.BuildingArticlePickerWindow).TypeHandle); }
        private void StaticInitializer_46_BuildingArticleRow() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::BrileTra.Views.BuildingArticleRow).TypeHandle); }
        private void StaticInitializer_47_BuildingBankAccountEditorWindow() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::BrileTra.Views.BuildingBankAccountEditorWindow).TypeHandle); }
        private void StaticInitializer_48_BuildingBankAccountsWindow() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::BrileTra.Views.BuildingBankAccountsWindow).TypeHandle); }
        private void StaticInitializer_49_BuildingIncomingDocumentsView() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::BrileTra.Views.BuildingIncomingDocumentsView).TypeHandle); }
        private void StaticInitializer_50_RootDatePickerButton() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Root.WinUI.Controls.RootDatePickerButton).TypeHandle); }
        private void StaticInitializer_52_DateTimeOffset() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::System.DateTimeOffset).TypeHandle); }
    }
}

#pragma warning restore 1591
