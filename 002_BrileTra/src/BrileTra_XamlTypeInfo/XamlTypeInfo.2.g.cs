#pragma warning disable 1591
namespace BrileTra.BrileTra_XamlTypeInfo
{
    using global::System;
    using global::System.Collections;
    using global::System.Collections.Generic;
    using global::System.Collections.ObjectModel;
    using global::Microsoft.UI.Xaml;
    using global::Microsoft.UI.Xaml.Data;
    using global::Microsoft.UI.Xaml.Input;
    using global::Microsoft.UI.Xaml.Interop;
    using global::Microsoft.UI.Xaml.Markup;
    using global::Microsoft.UI.Xaml.Media;

    internal partial class XamlTypeInfoProvider
    {
        private List<IXamlMetadataProvider> OtherProviders
        {
            get
            {
                if (_otherProviders is null)
                {
                    List<IXamlMetadataProvider> otherProviders = new List<IXamlMetadataProvider>();

                    IXamlMetadataProvider mapProvider;
                    mapProvider = new global::Microsoft.UI.Xaml.XamlTypeInfo.XamlControlsXamlMetaDataProvider();
                    otherProviders.Add(mapProvider); 
                    mapProvider = new global::Root.WinUI.root_WinUI_XamlTypeInfo.XamlMetaDataProvider();
                    otherProviders.Add(mapProvider);
					
                    _otherProviders = otherProviders;
                }           
                return _otherProviders;
            }
        }

    
        private IXamlType CheckOtherMetadataProvidersForName(string typeName)
        {
            IXamlType xamlType = null;
            IXamlType fallBackType = null;
            foreach (var provider in OtherProviders)
            {
                xamlType = provider.GetXamlType(typeName);
                if (xamlType != null)
                {
                    if (xamlType.IsConstructible)
                    {
                        return xamlType;
                    }

                    fallBackType = xamlType;
                }
            }

            return fallBackType;
        }

        private IXamlType CheckOtherMetadataProvidersForType(Type type)
        {
            IXamlType xamlType=null;
            IXamlType fallBackType = null;
            foreach (var provider in OtherProviders)
            {
                xamlType = provider.GetXamlType(type);
                if (xamlType != null)
                {
                    if (xamlType.IsConstructible)
                    {
                        return xamlType;
                    }

                    fallBackType = xamlType;
                }
            }

            return fallBackType;
        }
        

        
        // Callback methods
        private object get_0_XamlControlsResources_UseCompactResources(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.XamlControlsResources)instance).UseCompactResources;
        }

        private void set_0_XamlControlsResources_UseCompactResources(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.XamlControlsResources)instance).UseCompactResources = (global::System.Boolean)Value;
        }
        private object get_1_Color_A(object instance)
        {   
            return ((global::Windows.UI.Color)instance).A;
        }

        private void set_1_Color_A(object instance, object Value)
        {
            global::Windows.UI.Color that = (global::Windows.UI.Color) instance;
            that.A = (global::System.Byte)Value;
        }
        private object get_2_Color_R(object instance)
        {   
            return ((global::Windows.UI.Color)instance).R;
        }

        private void set_2_Color_R(object instance, object Value)
        {
            global::Windows.UI.Color that = (global::Windows.UI.Color) instance;
            that.R = (global::System.Byte)Value;
        }
        private object get_3_Color_G(object instance)
        {   
            return ((global::Windows.UI.Color)instance).G;
        }

        private void set_3_Color_G(object instance, object Value)
        {
            global::Windows.UI.Color that = (global::Windows.UI.Color) instance;
            that.G = (global::System.Byte)Value;
        }
        private object get_4_Color_B(object instance)
        {   
            return ((global::Windows.UI.Color)instance).B;
        }

        private void set_4_Color_B(object instance, object Value)
        {
            global::Windows.UI.Color that = (global::Windows.UI.Color) instance;
            that.B = (global::System.Byte)Value;
        }
        private object get_5_MicaBackdrop_Kind(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Media.MicaBackdrop)instance).Kind;
        }

        private void set_5_MicaBackdrop_Kind(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Media.MicaBackdrop)instance).Kind = (global::Microsoft.UI.Composition.SystemBackdrops.MicaKind)Value;
        }
        private object get_6_VelriMexTitleBar_Title(object instance)
        {   
            return ((global::BrileTra.Controls.VelriMexTitleBar)instance).Title;
        }

        private void set_6_VelriMexTitleBar_Title(object instance, object Value)
        {
            ((global::BrileTra.Controls.VelriMexTitleBar)instance).Title = (global::System.String)Value;
        }
        private object get_7_VelriMexTitleBar_Subtitle(object instance)
        {   
            return ((global::BrileTra.Controls.VelriMexTitleBar)instance).Subtitle;
        }

        private void set_7_VelriMexTitleBar_Subtitle(object instance, object Value)
        {
            ((global::BrileTra.Controls.VelriMexTitleBar)instance).Subtitle = (global::System.String)Value;
        }
        private object get_8_VelriMexTitleBar_ActionContent(object instance)
        {   
            return ((global::BrileTra.Controls.VelriMexTitleBar)instance).ActionContent;
        }

        private void set_8_VelriMexTitleBar_ActionContent(object instance, object Value)
        {
            ((global::BrileTra.Controls.VelriMexTitleBar)instance).ActionContent = (global::System.Object)Value;
        }
        private object get_9_VelriMexTitleBar_FullHeightCommandContent(object instance)
        {   
            return ((global::BrileTra.Controls.VelriMexTitleBar)instance).FullHeightCommandContent;
        }

        private void set_9_VelriMexTitleBar_FullHeightCommandContent(object instance, object Value)
        {
            ((global::BrileTra.Controls.VelriMexTitleBar)instance).FullHeightCommandContent = (global::System.Object)Value;
        }
        private object get_10_VelriMexTitleBar_DragRegion(object instance)
        {   
            return ((global::BrileTra.Controls.VelriMexTitleBar)instance).DragRegion;
        }

        private object get_11_VelriMexTitleBar_FirstSecondaryButton(object instance)
        {   
            return ((global::BrileTra.Controls.VelriMexTitleBar)instance).FirstSecondaryButton;
        }

        private object get_12_VelriMexTitleBar_FullHeightButtonStyle(object instance)
        {   
            return ((global::BrileTra.Controls.VelriMexTitleBar)instance).FullHeightButtonStyle;
        }
        private object get_13_ProgressRing_IsActive(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.ProgressRing)instance).IsActive;
        }

        private void set_13_ProgressRing_IsActive(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.ProgressRing)instance).IsActive = (global::System.Boolean)Value;
        }
        private object get_14_ProgressRing_IsIndeterminate(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.ProgressRing)instance).IsIndeterminate;
        }

        private void set_14_ProgressRing_IsIndeterminate(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.ProgressRing)instance).IsIndeterminate = (global::System.Boolean)Value;
        }
        private object get_15_ProgressRing_Maximum(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.ProgressRing)instance).Maximum;
        }

        private void set_15_ProgressRing_Maximum(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.ProgressRing)instance).Maximum = (global::System.Double)Value;
        }
        private object get_16_ProgressRing_Minimum(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.ProgressRing)instance).Minimum;
        }

        private void set_16_ProgressRing_Minimum(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.ProgressRing)instance).Minimum = (global::System.Double)Value;
        }
        private object get_17_ProgressRing_TemplateSettings(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.ProgressRing)instance).TemplateSettings;
        }
        private object get_18_ProgressRing_Value(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.ProgressRing)instance).Value;
        }

        private void set_18_ProgressRing_Value(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.ProgressRing)instance).Value = (global::System.Double)Value;
        }
        private object get_19_AnimatedActionButton_Text(object instance)
        {   
            return ((global::BrileTra.Controls.AnimatedActionButton)instance).Text;
        }

        private void set_19_AnimatedActionButton_Text(object instance, object Value)
        {
            ((global::BrileTra.Controls.AnimatedActionButton)instance).Text = (global::System.String)Value;
        }
        private object get_20_AnimatedActionButton_IconGlyph(object instance)
        {   
            return ((global::BrileTra.Controls.AnimatedActionButton)instance).IconGlyph;
        }

        private void set_20_AnimatedActionButton_IconGlyph(object instance, object Value)
        {
            ((global::BrileTra.Controls.AnimatedActionButton)instance).IconGlyph = (global::System.String)Value;
        }
        private object get_21_AnimatedActionButton_IsBusy(object instance)
        {   
            return ((global::BrileTra.Controls.AnimatedActionButton)instance).IsBusy;
        }

        private void set_21_AnimatedActionButton_IsBusy(object instance, object Value)
        {
            ((global::BrileTra.Controls.AnimatedActionButton)instance).IsBusy = (global::System.Boolean)Value;
        }
        private object get_22_AnimatedActionButton_IsSecondary(object instance)
        {   
            return ((global::BrileTra.Controls.AnimatedActionButton)instance).IsSecondary;
        }

        private void set_22_AnimatedActionButton_IsSecondary(object instance, object Value)
        {
            ((global::BrileTra.Controls.AnimatedActionButton)instance).IsSecondary = (global::System.Boolean)Value;
        }
        private object get_23_Thickness_Left(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Thickness)instance).Left;
        }

        private void set_23_Thickness_Left(object instance, object Value)
        {
            global::Microsoft.UI.Xaml.Thickness that = (global::Microsoft.UI.Xaml.Thickness) instance;
            that.Left = (global::System.Double)Value;
        }
        private object get_24_Thickness_Top(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Thickness)instance).Top;
        }

        private void set_24_Thickness_Top(object instance, object Value)
        {
            global::Microsoft.UI.Xaml.Thickness that = (global::Microsoft.UI.Xaml.Thickness) instance;
            that.Top = (global::System.Double)Value;
        }
        private object get_25_Thickness_Right(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Thickness)instance).Right;
        }

        private void set_25_Thickness_Right(object instance, object Value)
        {
            global::Microsoft.UI.Xaml.Thickness that = (global::Microsoft.UI.Xaml.Thickness) instance;
            that.Right = (global::System.Double)Value;
        }
        private object get_26_Thickness_Bottom(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Thickness)instance).Bottom;
        }

        private void set_26_Thickness_Bottom(object instance, object Value)
        {
            global::Microsoft.UI.Xaml.Thickness that = (global::Microsoft.UI.Xaml.Thickness) instance;
            that.Bottom = (global::System.Double)Value;
        }
        private object get_27_AnimatedTextField_Label(object instance)
        {   
            return ((global::BrileTra.Controls.AnimatedTextField)instance).Label;
        }

        private void set_27_AnimatedTextField_Label(object instance, object Value)
        {
            ((global::BrileTra.Controls.AnimatedTextField)instance).Label = (global::System.String)Value;
        }
        private object get_28_AnimatedTextField_Hint(object instance)
        {   
            return ((global::BrileTra.Controls.AnimatedTextField)instance).Hint;
        }

        private void set_28_AnimatedTextField_Hint(object instance, object Value)
        {
            ((global::BrileTra.Controls.AnimatedTextField)instance).Hint = (global::System.String)Value;
        }
        private object get_29_AnimatedTextField_Placeholder(object instance)
        {   
            return ((global::BrileTra.Controls.AnimatedTextField)instance).Placeholder;
        }

        private void set_29_AnimatedTextField_Placeholder(object instance, object Value)
        {
            ((global::BrileTra.Controls.AnimatedTextField)instance).Placeholder = (global::System.String)Value;
        }
        private object get_30_AnimatedTextField_Text(object instance)
        {   
            return ((global::BrileTra.Controls.AnimatedTextField)instance).Text;
        }

        private void set_30_AnimatedTextField_Text(object instance, object Value)
        {
            ((global::BrileTra.Controls.AnimatedTextField)instance).Text = (global::System.String)Value;
        }
        private object get_31_AnimatedTextField_IsPassword(object instance)
        {   
            return ((global::BrileTra.Controls.AnimatedTextField)instance).IsPassword;
        }

        private void set_31_AnimatedTextField_IsPassword(object instance, object Value)
        {
            ((global::BrileTra.Controls.AnimatedTextField)instance).IsPassword = (global::System.Boolean)Value;
        }
        private object get_32_RootTitleBox_Title(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootTitleBox)instance).Title;
        }

        private void set_32_RootTitleBox_Title(object instance, object Value)
        {
            ((global::Root.WinUI.Controls.RootTitleBox)instance).Title = (global::System.String)Value;
        }
        private object get_33_RootTitleBox_Subtitle(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootTitleBox)instance).Subtitle;
        }

        private void set_33_RootTitleBox_Subtitle(object instance, object Value)
        {
            ((global::Root.WinUI.Controls.RootTitleBox)instance).Subtitle = (global::System.String)Value;
        }
        private object get_34_RootTitleBox_ActionContent(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootTitleBox)instance).ActionContent;
        }

        private void set_34_RootTitleBox_ActionContent(object instance, object Value)
        {
            ((global::Root.WinUI.Controls.RootTitleBox)instance).ActionContent = (global::System.Object)Value;
        }
        private object get_35_RootTitleBox_IconContent(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootTitleBox)instance).IconContent;
        }

        private void set_35_RootTitleBox_IconContent(object instance, object Value)
        {
            ((global::Root.WinUI.Controls.RootTitleBox)instance).IconContent = (global::System.Object)Value;
        }
        private object get_36_RootTitleBox_FullHeightContent(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootTitleBox)instance).FullHeightContent;
        }

        private void set_36_RootTitleBox_FullHeightContent(object instance, object Value)
        {
            ((global::Root.WinUI.Controls.RootTitleBox)instance).FullHeightContent = (global::System.Object)Value;
        }
        private object get_37_RootTitleBox_FullHeightActionContent(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootTitleBox)instance).FullHeightActionContent;
        }

        private void set_37_RootTitleBox_FullHeightActionContent(object instance, object Value)
        {
            ((global::Root.WinUI.Controls.RootTitleBox)instance).FullHeightActionContent = (global::System.Object)Value;
        }
        private object get_38_RootTitleBox_RightContent(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootTitleBox)instance).RightContent;
        }

        private void set_38_RootTitleBox_RightContent(object instance, object Value)
        {
            ((global::Root.WinUI.Controls.RootTitleBox)instance).RightContent = (global::System.Object)Value;
        }
        private object get_39_RootTitleBox_DragRegion(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootTitleBox)instance).DragRegion;
        }

        private object get_40_RootTitleBox_FirstSecondaryButton(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootTitleBox)instance).FirstSecondaryButton;
        }

        private object get_41_RootTitleBox_SecondSecondaryButton(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootTitleBox)instance).SecondSecondaryButton;
        }

        private object get_42_RootTitleBox_ThirdSecondaryButton(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootTitleBox)instance).ThirdSecondaryButton;
        }

        private object get_43_RootTitleBox_FullHeightButton(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootTitleBox)instance).FullHeightButton;
        }
        private object get_44_NumberBox_Minimum(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).Minimum;
        }

        private void set_44_NumberBox_Minimum(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).Minimum = (global::System.Double)Value;
        }
        private object get_45_NumberBox_SpinButtonPlacementMode(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).SpinButtonPlacementMode;
        }

        private void set_45_NumberBox_SpinButtonPlacementMode(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).SpinButtonPlacementMode = (global::Microsoft.UI.Xaml.Controls.NumberBoxSpinButtonPlacementMode)Value;
        }
        private object get_46_NumberBox_AcceptsExpression(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).AcceptsExpression;
        }

        private void set_46_NumberBox_AcceptsExpression(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).AcceptsExpression = (global::System.Boolean)Value;
        }
        private object get_47_NumberBox_Description(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).Description;
        }

        private void set_47_NumberBox_Description(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).Description = (global::System.Object)Value;
        }
        private object get_48_NumberBox_Header(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).Header;
        }

        private void set_48_NumberBox_Header(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).Header = (global::System.Object)Value;
        }
        private object get_49_NumberBox_HeaderTemplate(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).HeaderTemplate;
        }

        private void set_49_NumberBox_HeaderTemplate(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).HeaderTemplate = (global::Microsoft.UI.Xaml.DataTemplate)Value;
        }
        private object get_50_NumberBox_IsWrapEnabled(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).IsWrapEnabled;
        }

        private void set_50_NumberBox_IsWrapEnabled(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).IsWrapEnabled = (global::System.Boolean)Value;
        }
        private object get_51_NumberBox_LargeChange(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).LargeChange;
        }

        private void set_51_NumberBox_LargeChange(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).LargeChange = (global::System.Double)Value;
        }
        private object get_52_NumberBox_Maximum(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).Maximum;
        }

        private void set_52_NumberBox_Maximum(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).Maximum = (global::System.Double)Value;
        }
        private object get_53_NumberBox_NumberFormatter(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).NumberFormatter;
        }

        private void set_53_NumberBox_NumberFormatter(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).NumberFormatter = (global::Windows.Globalization.NumberFormatting.INumberFormatter2)Value;
        }
        private object get_54_NumberBox_PlaceholderText(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).PlaceholderText;
        }

        private void set_54_NumberBox_PlaceholderText(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).PlaceholderText = (global::System.String)Value;
        }
        private object get_55_NumberBox_PreventKeyboardDisplayOnProgrammaticFocus(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).PreventKeyboardDisplayOnProgrammaticFocus;
        }

        private void set_55_NumberBox_PreventKeyboardDisplayOnProgrammaticFocus(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).PreventKeyboardDisplayOnProgrammaticFocus = (global::System.Boolean)Value;
        }
        private object get_56_NumberBox_SelectionFlyout(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).SelectionFlyout;
        }

        private void set_56_NumberBox_SelectionFlyout(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).SelectionFlyout = (global::Microsoft.UI.Xaml.Controls.Primitives.FlyoutBase)Value;
        }
        private object get_57_NumberBox_SelectionHighlightColor(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).SelectionHighlightColor;
        }

        private void set_57_NumberBox_SelectionHighlightColor(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).SelectionHighlightColor = (global::Microsoft.UI.Xaml.Media.SolidColorBrush)Value;
        }
        private object get_58_NumberBox_SmallChange(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).SmallChange;
        }

        private void set_58_NumberBox_SmallChange(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).SmallChange = (global::System.Double)Value;
        }
        private object get_59_NumberBox_Text(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).Text;
        }

        private void set_59_NumberBox_Text(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).Text = (global::System.String)Value;
        }
        private object get_60_NumberBox_TextReadingOrder(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).TextReadingOrder;
        }

        private void set_60_NumberBox_TextReadingOrder(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).TextReadingOrder = (global::Microsoft.UI.Xaml.TextReadingOrder)Value;
        }
        private object get_61_NumberBox_ValidationMode(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).ValidationMode;
        }

        private void set_61_NumberBox_ValidationMode(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).ValidationMode = (global::Microsoft.UI.Xaml.Controls.NumberBoxValidationMode)Value;
        }
        private object get_62_NumberBox_Value(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).Value;
        }

        private void set_62_NumberBox_Value(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.NumberBox)instance).Value = (global::System.Double)Value;
        }
        private object get_63_BuildingArticleEditorWindow_SavedArticleId(object instance)
        {   
            return ((global::BrileTra.Views.BuildingArticleEditorWindow)instance).SavedArticleId;
        }
        private object get_64_BuildingArticleEditorWindow_SavedArticle(object instance)
        {   
            return ((global::BrileTra.Views.BuildingArticleEditorWindow)instance).SavedArticle;
        }
        private object get_65_JToken_Parent(object instance)
        {   
            return ((global::Newtonsoft.Json.Linq.JToken)instance).Parent;
        }
        private object get_66_JToken_Root(object instance)
        {   
            return ((global::Newtonsoft.Json.Linq.JToken)instance).Root;
        }
        private object get_67_JToken_Type(object instance)
        {   
            return ((global::Newtonsoft.Json.Linq.JToken)instance).Type;
        }
        private object get_68_JToken_HasValues(object instance)
        {   
            return ((global::Newtonsoft.Json.Linq.JToken)instance).HasValues;
        }
        private object get_69_JToken_Next(object instance)
        {   
            return ((global::Newtonsoft.Json.Linq.JToken)instance).Next;
        }
        private object get_70_JToken_Previous(object instance)
        {   
            return ((global::Newtonsoft.Json.Linq.JToken)instance).Previous;
        }
        private object get_71_JToken_Path(object instance)
        {   
            return ((global::Newtonsoft.Json.Linq.JToken)instance).Path;
        }
        private object get_72_JToken_First(object instance)
        {   
            return ((global::Newtonsoft.Json.Linq.JToken)instance).First;
        }
        private object get_73_JToken_Last(object instance)
        {   
            return ((global::Newtonsoft.Json.Linq.JToken)instance).Last;
        }
        private object get_74_BuildingArticlePickerWindow_SelectedArticle(object instance)
        {   
            return ((global::BrileTra.Views.BuildingArticlePickerWindow)instance).SelectedArticle;
        }
        private object get_75_BuildingArticlePickerWindow_SelectionCommitted(object instance)
        {   
            return ((global::BrileTra.Views.BuildingArticlePickerWindow)instance).SelectionCommitted;
        }
        private object get_76_RootDatePickerButton_SelectedDate(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootDatePickerButton)instance).SelectedDate;
        }

        private void set_76_RootDatePickerButton_SelectedDate(object instance, object Value)
        {
            ((global::Root.WinUI.Controls.RootDatePickerButton)instance).SelectedDate = (global::System.DateTimeOffset)Value;
        }
        private object get_77_RootDatePickerButton_LanguageCode(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootDatePickerButton)instance).LanguageCode;
        }

        private void set_77_RootDatePickerButton_LanguageCode(object instance, object Value)
        {
            ((global::Root.WinUI.Controls.RootDatePickerButton)instance).LanguageCode = (global::System.String)Value;
        }
        private object get_78_RootDatePickerButton_HasSelectedDate(object instance)
        {   
            return ((global::Root.WinUI.Controls.RootDatePickerButton)instance).HasSelectedDate;
        }
        private object get_79_BuildingSupplierPickerWindow_SelectedSupplierId(object instance)
        {   
            return ((global::BrileTra.Views.BuildingSupplierPickerWindow)instance).SelectedSupplierId;
        }
        private object get_80_BuildingSupplierPickerWindow_SelectionCommitted(object instance)
        {   
            return ((global::BrileTra.Views.BuildingSupplierPickerWindow)instance).SelectionCommitted;
        }
        private object get_81_InfoBar_Content(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).Content;
        }

        private void set_81_InfoBar_Content(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).Content = (global::System.Object)Value;
        }
        private object get_82_InfoBar_IsClosable(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).IsClosable;
        }

        private void set_82_InfoBar_IsClosable(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).IsClosable = (global::System.Boolean)Value;
        }
        private object get_83_InfoBar_IsOpen(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).IsOpen;
        }

        private void set_83_InfoBar_IsOpen(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).IsOpen = (global::System.Boolean)Value;
        }
        private object get_84_InfoBar_ActionButton(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).ActionButton;
        }

        private void set_84_InfoBar_ActionButton(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).ActionButton = (global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)Value;
        }
        private object get_85_InfoBar_CloseButtonCommand(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).CloseButtonCommand;
        }

        private void set_85_InfoBar_CloseButtonCommand(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).CloseButtonCommand = (global::System.Windows.Input.ICommand)Value;
        }
        private object get_86_InfoBar_CloseButtonCommandParameter(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).CloseButtonCommandParameter;
        }

        private void set_86_InfoBar_CloseButtonCommandParameter(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).CloseButtonCommandParameter = (global::System.Object)Value;
        }
        private object get_87_InfoBar_CloseButtonStyle(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).CloseButtonStyle;
        }

        private void set_87_InfoBar_CloseButtonStyle(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).CloseButtonStyle = (global::Microsoft.UI.Xaml.Style)Value;
        }
        private object get_88_InfoBar_ContentTemplate(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).ContentTemplate;
        }

        private void set_88_InfoBar_ContentTemplate(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).ContentTemplate = (global::Microsoft.UI.Xaml.DataTemplate)Value;
        }
        private object get_89_InfoBar_IconSource(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).IconSource;
        }

        private void set_89_InfoBar_IconSource(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).IconSource = (global::Microsoft.UI.Xaml.Controls.IconSource)Value;
        }
        private object get_90_InfoBar_IsIconVisible(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).IsIconVisible;
        }

        private void set_90_InfoBar_IsIconVisible(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).IsIconVisible = (global::System.Boolean)Value;
        }
        private object get_91_InfoBar_Message(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).Message;
        }

        private void set_91_InfoBar_Message(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).Message = (global::System.String)Value;
        }
        private object get_92_InfoBar_Severity(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).Severity;
        }

        private void set_92_InfoBar_Severity(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).Severity = (global::Microsoft.UI.Xaml.Controls.InfoBarSeverity)Value;
        }
        private object get_93_InfoBar_TemplateSettings(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).TemplateSettings;
        }
        private object get_94_InfoBar_Title(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).Title;
        }

        private void set_94_InfoBar_Title(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Controls.InfoBar)instance).Title = (global::System.String)Value;
        }
        private object get_95_AcrylicBrush_TintColor(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Media.AcrylicBrush)instance).TintColor;
        }

        private void set_95_AcrylicBrush_TintColor(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Media.AcrylicBrush)instance).TintColor = (global::Windows.UI.Color)Value;
        }
        private object get_96_AcrylicBrush_TintOpacity(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Media.AcrylicBrush)instance).TintOpacity;
        }

        private void set_96_AcrylicBrush_TintOpacity(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Media.AcrylicBrush)instance).TintOpacity = (global::System.Double)Value;
        }
        private object get_97_AcrylicBrush_TintLuminosityOpacity(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Media.AcrylicBrush)instance).TintLuminosityOpacity;
        }

        private void set_97_AcrylicBrush_TintLuminosityOpacity(object instance, object Value)
        {
            ((global::Microsoft.UI.Xaml.Media.AcrylicBrush)instance).TintLuminosityOpacity = (global::System.Nullable<global::System.Double>)Value;
        }
        private object get_98_AcrylicBrush_AlwaysUseFallback(object instance)
        {   
            return ((global::Microsoft.UI.Xaml.Media.AcrylicBrush)instance).AlwaysUseFallback;
        }
    }
}
