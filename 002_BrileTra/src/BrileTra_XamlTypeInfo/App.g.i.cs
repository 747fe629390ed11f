#pragma warning disable 1591

namespace BrileTra.BrileTra_XamlTypeInfo
{
    using global::System;
    using global::System.CodeDom.Compiler;
    using global::System.Collections;
    using global::System.Collections.Generic;
    using global::System.Diagnostics;
    using global::System.Linq;
    using global::Microsoft.UI.Xaml;
    using global::Microsoft.UI.Xaml.Automation;
    using global::Microsoft.UI.Xaml.Controls;
    using global::Microsoft.UI.Xaml.Controls.Primitives;
    using global::Microsoft.UI.Xaml.Data;
    using global::Microsoft.UI.Xaml.Documents;
    using global::Microsoft.UI.Xaml.Input;
    using global::Microsoft.UI.Xaml.Interop;
    using global::Microsoft.UI.Xaml.Markup;
    using global::Microsoft.UI.Xaml.Media;
    using global::Microsoft.UI.Xaml.Media.Animation;
    using global::Root.WinUI.Controls;
    using global::BrileTra.Controls;
    using global::BrileTra.Converters;
    using global::BrileTra.Helpers;
    using global::BrileTra.Media;
    using global::BrileTra.Models;
    using global::BrileTra.Services;
    using global::BrileTra.Services.Api;
    using global::BrileTra.Services.Api.Contracts;
    using global::BrileTra.Services.Building;
    using global::BrileTra.Services.Billing;
    using global::BrileTra.Services.Sessions;
    using global::BrileTra.Services.Srr;
    using global::BrileTra.ViewModels;
    using global::BrileTra.ViewModels.Root.Windows;
    using global::BrileTra.Views;
    using global::Root.WinUI.Core.Media;
    using global::Root.WinUI.Controls.Navigation;
    using global::BrileTra.Views.Account;

    /// <summary>
    /// XamlTypeInfoProvider provides XML mapping type information for generated components.
    /// </summary>
    partial class XamlTypeInfoProvider
    {
        private global::Microsoft.UI.Xaml.Markup.IXamlMember CreateXamlMember(string longMemberName)
        {
            global::BrileTra.BrileTra_XamlTypeInfo.XamlMember member = null;
            switch (longMemberName)
            {
                case "Microsoft.UI.Xaml.Controls.XamlControlsResources.UseCompactResources":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.XamlControlsResources");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "UseCompactResources", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_0_XamlControlsResources_UseCompactResources;
                    member.Setter = set_0_XamlControlsResources_UseCompactResources;
                    break;
                case "Windows.UI.Color.A":
                    _ = (XamlUserType)GetXamlTypeByName("Windows.UI.Color");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "A", "Byte");
                    member.Getter = get_1_Color_A;
                    member.Setter = set_1_Color_A;
                    break;
                case "Windows.UI.Color.R":
                    _ = (XamlUserType)GetXamlTypeByName("Windows.UI.Color");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "R", "Byte");
                    member.Getter = get_2_Color_R;
                    member.Setter = set_2_Color_R;
                    break;
                case "Windows.UI.Color.G":
                    _ = (XamlUserType)GetXamlTypeByName("Windows.UI.Color");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "G", "Byte");
                    member.Getter = get_3_Color_G;
                    member.Setter = set_3_Color_G;
                    break;
                case "Windows.UI.Color.B":
                    _ = (XamlUserType)GetXamlTypeByName("Windows.UI.Color");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "B", "Byte");
                    member.Getter = get_4_Color_B;
                    member.Setter = set_4_Color_B;
                    break;
                case "Microsoft.UI.Xaml.Media.MicaBackdrop.Kind":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Media.MicaBackdrop");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Kind", "Microsoft.UI.Composition.SystemBackdrops.MicaKind");
                    member.SetIsDependencyProperty();
                    member.Getter = get_5_MicaBackdrop_Kind;
                    member.Setter = set_5_MicaBackdrop_Kind;
                    break;
                case "BrileTra.Controls.VelriMexTitleBar.Title":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.VelriMexTitleBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Title", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_6_VelriMexTitleBar_Title;
                    member.Setter = set_6_VelriMexTitleBar_Title;
                    break;
                case "BrileTra.Controls.VelriMexTitleBar.Subtitle":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.VelriMexTitleBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Subtitle", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_7_VelriMexTitleBar_Subtitle;
                    member.Setter = set_7_VelriMexTitleBar_Subtitle;
                    break;
                case "BrileTra.Controls.VelriMexTitleBar.ActionContent":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.VelriMexTitleBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "ActionContent", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_8_VelriMexTitleBar_ActionContent;
                    member.Setter = set_8_VelriMexTitleBar_ActionContent;
                    break;
                case "BrileTra.Controls.VelriMexTitleBar.FullHeightCommandContent":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.VelriMexTitleBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "FullHeightCommandContent", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_9_VelriMexTitleBar_FullHeightCommandContent;
                    member.Setter = set_9_VelriMexTitleBar_FullHeightCommandContent;
                    break;
                case "BrileTra.Controls.VelriMexTitleBar.DragRegion":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.VelriMexTitleBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "DragRegion", "Microsoft.UI.Xaml.FrameworkElement");
                    member.Getter = get_10_VelriMexTitleBar_DragRegion;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Controls.VelriMexTitleBar.FirstSecondaryButton":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.VelriMexTitleBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "FirstSecondaryButton", "Microsoft.UI.Xaml.Controls.Button");
                    member.Getter = get_11_VelriMexTitleBar_FirstSecondaryButton;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Controls.VelriMexTitleBar.FullHeightButtonStyle":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.VelriMexTitleBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "FullHeightButtonStyle", "Microsoft.UI.Xaml.Style");
                    member.Getter = get_12_VelriMexTitleBar_FullHeightButtonStyle;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.ProgressRing.IsActive":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.ProgressRing");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsActive", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_13_ProgressRing_IsActive;
                    member.Setter = set_13_ProgressRing_IsActive;
                    break;
                case "Microsoft.UI.Xaml.Controls.ProgressRing.IsIndeterminate":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.ProgressRing");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsIndeterminate", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_14_ProgressRing_IsIndeterminate;
                    member.Setter = set_14_ProgressRing_IsIndeterminate;
                    break;
                case "Microsoft.UI.Xaml.Controls.ProgressRing.Maximum":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.ProgressRing");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Maximum", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_15_ProgressRing_Maximum;
                    member.Setter = set_15_ProgressRing_Maximum;
                    break;
                case "Microsoft.UI.Xaml.Controls.ProgressRing.Minimum":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.ProgressRing");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Minimum", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_16_ProgressRing_Minimum;
                    member.Setter = set_16_ProgressRing_Minimum;
                    break;
                case "Microsoft.UI.Xaml.Controls.ProgressRing.TemplateSettings":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.ProgressRing");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "TemplateSettings", "Microsoft.UI.Xaml.Controls.ProgressRingTemplateSettings");
                    member.Getter = get_17_ProgressRing_TemplateSettings;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.ProgressRing.Value":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.ProgressRing");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Value", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_18_ProgressRing_Value;
                    member.Setter = set_18_ProgressRing_Value;
                    break;
                case "BrileTra.Controls.AnimatedActionButton.Text":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.AnimatedActionButton");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Text", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_19_AnimatedActionButton_Text;
                    member.Setter = set_19_AnimatedActionButton_Text;
                    break;
                case "BrileTra.Controls.AnimatedActionButton.IconGlyph":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.AnimatedActionButton");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IconGlyph", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_20_AnimatedActionButton_IconGlyph;
                    member.Setter = set_20_AnimatedActionButton_IconGlyph;
                    break;
                case "BrileTra.Controls.AnimatedActionButton.IsBusy":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.AnimatedActionButton");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsBusy", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_21_AnimatedActionButton_IsBusy;
                    member.Setter = set_21_AnimatedActionButton_IsBusy;
                    break;
                case "BrileTra.Controls.AnimatedActionButton.IsSecondary":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.AnimatedActionButton");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsSecondary", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_22_AnimatedActionButton_IsSecondary;
                    member.Setter = set_22_AnimatedActionButton_IsSecondary;
                    break;
                case "Microsoft.UI.Xaml.Thickness.Left":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Thickness");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Left", "Double");
                    member.Getter = get_23_Thickness_Left;
                    member.Setter = set_23_Thickness_Left;
                    break;
                case "Microsoft.UI.Xaml.Thickness.Top":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Thickness");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Top", "Double");
                    member.Getter = get_24_Thickness_Top;
                    member.Setter = set_24_Thickness_Top;
                    break;
                case "Microsoft.UI.Xaml.Thickness.Right":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Thickness");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Right", "Double");
                    member.Getter = get_25_Thickness_Right;
                    member.Setter = set_25_Thickness_Right;
                    break;
                case "Microsoft.UI.Xaml.Thickness.Bottom":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Thickness");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Bottom", "Double");
                    member.Getter = get_26_Thickness_Bottom;
                    member.Setter = set_26_Thickness_Bottom;
                    break;
                case "BrileTra.Controls.AnimatedTextField.Label":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.AnimatedTextField");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Label", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_27_AnimatedTextField_Label;
                    member.Setter = set_27_AnimatedTextField_Label;
                    break;
                case "BrileTra.Controls.AnimatedTextField.Hint":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.AnimatedTextField");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Hint", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_28_AnimatedTextField_Hint;
                    member.Setter = set_28_AnimatedTextField_Hint;
                    break;
                case "BrileTra.Controls.AnimatedTextField.Placeholder":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.AnimatedTextField");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Placeholder", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_29_AnimatedTextField_Placeholder;
                    member.Setter = set_29_AnimatedTextField_Placeholder;
                    break;
                case "BrileTra.Controls.AnimatedTextField.Text":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.AnimatedTextField");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Text", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_30_AnimatedTextField_Text;
                    member.Setter = set_30_AnimatedTextField_Text;
                    break;
                case "BrileTra.Controls.AnimatedTextField.IsPassword":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Controls.AnimatedTextField");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsPassword", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_31_AnimatedTextField_IsPassword;
                    member.Setter = set_31_AnimatedTextField_IsPassword;
                    break;
                case "Root.WinUI.Controls.RootTitleBox.Title":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Title", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_32_RootTitleBox_Title;
                    member.Setter = set_32_RootTitleBox_Title;
                    break;
                case "Root.WinUI.Controls.RootTitleBox.Subtitle":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Subtitle", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_33_RootTitleBox_Subtitle;
                    member.Setter = set_33_RootTitleBox_Subtitle;
                    break;
                case "Root.WinUI.Controls.RootTitleBox.ActionContent":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "ActionContent", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_34_RootTitleBox_ActionContent;
                    member.Setter = set_34_RootTitleBox_ActionContent;
                    break;
                case "Root.WinUI.Controls.RootTitleBox.IconContent":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IconContent", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_35_RootTitleBox_IconContent;
                    member.Setter = set_35_RootTitleBox_IconContent;
                    break;
                case "Root.WinUI.Controls.RootTitleBox.FullHeightContent":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "FullHeightContent", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_36_RootTitleBox_FullHeightContent;
                    member.Setter = set_36_RootTitleBox_FullHeightContent;
                    break;
                case "Root.WinUI.Controls.RootTitleBox.FullHeightActionContent":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "FullHeightActionContent", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_37_RootTitleBox_FullHeightActionContent;
                    member.Setter = set_37_RootTitleBox_FullHeightActionContent;
                    break;
                case "Root.WinUI.Controls.RootTitleBox.RightContent":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "RightContent", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_38_RootTitleBox_RightContent;
                    member.Setter = set_38_RootTitleBox_RightContent;
                    break;
                case "Root.WinUI.Controls.RootTitleBox.DragRegion":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "DragRegion", "Microsoft.UI.Xaml.FrameworkElement");
                    member.Getter = get_39_RootTitleBox_DragRegion;
                    member.SetIsReadOnly();
                    break;
                case "Root.WinUI.Controls.RootTitleBox.FirstSecondaryButton":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "FirstSecondaryButton", "Microsoft.UI.Xaml.Controls.Button");
                    member.Getter = get_40_RootTitleBox_FirstSecondaryButton;
                    member.SetIsReadOnly();
                    break;
                case "Root.WinUI.Controls.RootTitleBox.SecondSecondaryButton":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SecondSecondaryButton", "Microsoft.UI.Xaml.Controls.Button");
                    member.Getter = get_41_RootTitleBox_SecondSecondaryButton;
                    member.SetIsReadOnly();
                    break;
                case "Root.WinUI.Controls.RootTitleBox.ThirdSecondaryButton":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "ThirdSecondaryButton", "Microsoft.UI.Xaml.Controls.Button");
                    member.Getter = get_42_RootTitleBox_ThirdSecondaryButton;
                    member.SetIsReadOnly();
                    break;
                case "Root.WinUI.Controls.RootTitleBox.FullHeightButton":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "FullHeightButton", "Microsoft.UI.Xaml.Controls.Button");
                    member.Getter = get_43_RootTitleBox_FullHeightButton;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.Minimum":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Minimum", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_44_NumberBox_Minimum;
                    member.Setter = set_44_NumberBox_Minimum;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.SpinButtonPlacementMode":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SpinButtonPlacementMode", "Microsoft.UI.Xaml.Controls.NumberBoxSpinButtonPlacementMode");
                    member.SetIsDependencyProperty();
                    member.Getter = get_45_NumberBox_SpinButtonPlacementMode;
                    member.Setter = set_45_NumberBox_SpinButtonPlacementMode;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.AcceptsExpression":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "AcceptsExpression", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_46_NumberBox_AcceptsExpression;
                    member.Setter = set_46_NumberBox_AcceptsExpression;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.Description":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Description", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_47_NumberBox_Description;
                    member.Setter = set_47_NumberBox_Description;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.Header":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Header", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_48_NumberBox_Header;
                    member.Setter = set_48_NumberBox_Header;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.HeaderTemplate":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "HeaderTemplate", "Microsoft.UI.Xaml.DataTemplate");
                    member.SetIsDependencyProperty();
                    member.Getter = get_49_NumberBox_HeaderTemplate;
                    member.Setter = set_49_NumberBox_HeaderTemplate;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.IsWrapEnabled":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsWrapEnabled", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_50_NumberBox_IsWrapEnabled;
                    member.Setter = set_50_NumberBox_IsWrapEnabled;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.LargeChange":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "LargeChange", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_51_NumberBox_LargeChange;
                    member.Setter = set_51_NumberBox_LargeChange;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.Maximum":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Maximum", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_52_NumberBox_Maximum;
                    member.Setter = set_52_NumberBox_Maximum;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.NumberFormatter":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "NumberFormatter", "Windows.Globalization.NumberFormatting.INumberFormatter2");
                    member.SetIsDependencyProperty();
                    member.Getter = get_53_NumberBox_NumberFormatter;
                    member.Setter = set_53_NumberBox_NumberFormatter;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.PlaceholderText":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "PlaceholderText", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_54_NumberBox_PlaceholderText;
                    member.Setter = set_54_NumberBox_PlaceholderText;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.PreventKeyboardDisplayOnProgrammaticFocus":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "PreventKeyboardDisplayOnProgrammaticFocus", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_55_NumberBox_PreventKeyboardDisplayOnProgrammaticFocus;
                    member.Setter = set_55_NumberBox_PreventKeyboardDisplayOnProgrammaticFocus;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.SelectionFlyout":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectionFlyout", "Microsoft.UI.Xaml.Controls.Primitives.FlyoutBase");
                    member.SetIsDependencyProperty();
                    member.Getter = get_56_NumberBox_SelectionFlyout;
                    member.Setter = set_56_NumberBox_SelectionFlyout;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.SelectionHighlightColor":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectionHighlightColor", "Microsoft.UI.Xaml.Media.SolidColorBrush");
                    member.SetIsDependencyProperty();
                    member.Getter = get_57_NumberBox_SelectionHighlightColor;
                    member.Setter = set_57_NumberBox_SelectionHighlightColor;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.SmallChange":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SmallChange", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_58_NumberBox_SmallChange;
                    member.Setter = set_58_NumberBox_SmallChange;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.Text":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Text", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_59_NumberBox_Text;
                    member.Setter = set_59_NumberBox_Text;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.TextReadingOrder":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "TextReadingOrder", "Microsoft.UI.Xaml.TextReadingOrder");
                    member.SetIsDependencyProperty();
                    member.Getter = get_60_NumberBox_TextReadingOrder;
                    member.Setter = set_60_NumberBox_TextReadingOrder;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.ValidationMode":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "ValidationMode", "Microsoft.UI.Xaml.Controls.NumberBoxValidationMode");
                    member.SetIsDependencyProperty();
                    member.Getter = get_61_NumberBox_ValidationMode;
                    member.Setter = set_61_NumberBox_ValidationMode;
                    break;
                case "Microsoft.UI.Xaml.Controls.NumberBox.Value":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NumberBox");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Value", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_62_NumberBox_Value;
                    member.Setter = set_62_NumberBox_Value;
                    break;
                case "BrileTra.Views.BuildingArticleEditorWindow.SavedArticleId":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.BuildingArticleEditorWindow");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SavedArticleId", "Int32");
                    member.Getter = get_63_BuildingArticleEditorWindow_SavedArticleId;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.BuildingArticleEditorWindow.SavedArticle":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.BuildingArticleEditorWindow");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SavedArticle", "Newtonsoft.Json.Linq.JObject");
                    member.Getter = get_64_BuildingArticleEditorWindow_SavedArticle;
                    member.SetIsReadOnly();
                    break;
                case "Newtonsoft.Json.Linq.JToken.Parent":
                    _ = (XamlUserType)GetXamlTypeByName("Newtonsoft.Json.Linq.JToken");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Parent", "Newtonsoft.Json.Linq.JContainer");
                    member.Getter = get_65_JToken_Parent;
                    member.SetIsReadOnly();
                    break;
                case "Newtonsoft.Json.Linq.JToken.Root":
                    _ = (XamlUserType)GetXamlTypeByName("Newtonsoft.Json.Linq.JToken");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Root", "Newtonsoft.Json.Linq.JToken");
                    member.Getter = get_66_JToken_Root;
                    member.SetIsReadOnly();
                    break;
                case "Newtonsoft.Json.Linq.JToken.Type":
                    _ = (XamlUserType)GetXamlTypeByName("Newtonsoft.Json.Linq.JToken");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Type", "Newtonsoft.Json.Linq.JTokenType");
                    member.Getter = get_67_JToken_Type;
                    member.SetIsReadOnly();
                    break;
                case "Newtonsoft.Json.Linq.JToken.HasValues":
                    _ = (XamlUserType)GetXamlTypeByName("Newtonsoft.Json.Linq.JToken");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "HasValues", "Boolean");
                    member.Getter = get_68_JToken_HasValues;
                    member.SetIsReadOnly();
                    break;
                case "Newtonsoft.Json.Linq.JToken.Next":
                    _ = (XamlUserType)GetXamlTypeByName("Newtonsoft.Json.Linq.JToken");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Next", "Newtonsoft.Json.Linq.JToken");
                    member.Getter = get_69_JToken_Next;
                    member.SetIsReadOnly();
                    break;
                case "Newtonsoft.Json.Linq.JToken.Previous":
                    _ = (XamlUserType)GetXamlTypeByName("Newtonsoft.Json.Linq.JToken");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Previous", "Newtonsoft.Json.Linq.JToken");
                    member.Getter = get_70_JToken_Previous;
                    member.SetIsReadOnly();
                    break;
                case "Newtonsoft.Json.Linq.JToken.Path":
                    _ = (XamlUserType)GetXamlTypeByName("Newtonsoft.Json.Linq.JToken");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Path", "String");
                    member.Getter = get_71_JToken_Path;
                    member.SetIsReadOnly();
                    break;
                case "Newtonsoft.Json.Linq.JToken.First":
                    _ = (XamlUserType)GetXamlTypeByName("Newtonsoft.Json.Linq.JToken");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "First", "Newtonsoft.Json.Linq.JToken");
                    member.Getter = get_72_JToken_First;
                    member.SetIsReadOnly();
                    break;
                case "Newtonsoft.Json.Linq.JToken.Last":
                    _ = (XamlUserType)GetXamlTypeByName("Newtonsoft.Json.Linq.JToken");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Last", "Newtonsoft.Json.Linq.JToken");
                    member.Getter = get_73_JToken_Last;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.BuildingArticlePickerWindow.SelectedArticle":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.BuildingArticlePickerWindow");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectedArticle", "BrileTra.Views.BuildingArticleRow");
                    member.Getter = get_74_BuildingArticlePickerWindow_SelectedArticle;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.BuildingArticlePickerWindow.SelectionCommitted":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.BuildingArticlePickerWindow");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectionCommitted", "Boolean");
                    member.Getter = get_75_BuildingArticlePickerWindow_SelectionCommitted;
                    member.SetIsReadOnly();
                    break;
                case "Root.WinUI.Controls.RootDatePickerButton.SelectedDate":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootDatePickerButton");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectedDate", "System.DateTimeOffset");
                    member.SetIsDependencyProperty();
                    member.Getter = get_76_RootDatePickerButton_SelectedDate;
                    member.Setter = set_76_RootDatePickerButton_SelectedDate;
                    break;
                case "Root.WinUI.Controls.RootDatePickerButton.LanguageCode":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootDatePickerButton");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "LanguageCode", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_77_RootDatePickerButton_LanguageCode;
                    member.Setter = set_77_RootDatePickerButton_LanguageCode;
                    break;
                case "Root.WinUI.Controls.RootDatePickerButton.HasSelectedDate":
                    _ = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootDatePickerButton");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "HasSelectedDate", "Boolean");
                    member.Getter = get_78_RootDatePickerButton_HasSelectedDate;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.BuildingSupplierPickerWindow.SelectedSupplierId":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.BuildingSupplierPickerWindow");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectedSupplierId", "Int32");
                    member.Getter = get_79_BuildingSupplierPickerWindow_SelectedSupplierId;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.BuildingSupplierPickerWindow.SelectionCommitted":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.BuildingSupplierPickerWindow");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectionCommitted", "Boolean");
                    member.Getter = get_80_BuildingSupplierPickerWindow_SelectionCommitted;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.Content":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Content", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_81_InfoBar_Content;
                    member.Setter = set_81_InfoBar_Content;
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.IsClosable":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsClosable", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_82_InfoBar_IsClosable;
                    member.Setter = set_82_InfoBar_IsClosable;
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.IsOpen":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsOpen", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_83_InfoBar_IsOpen;
                    member.Setter = set_83_InfoBar_IsOpen;
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.ActionButton":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "ActionButton", "Microsoft.UI.Xaml.Controls.Primitives.ButtonBase");
                    member.SetIsDependencyProperty();
                    member.Getter = get_84_InfoBar_ActionButton;
                    member.Setter = set_84_InfoBar_ActionButton;
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.CloseButtonCommand":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "CloseButtonCommand", "System.Windows.Input.ICommand");
                    member.SetIsDependencyProperty();
                    member.Getter = get_85_InfoBar_CloseButtonCommand;
                    member.Setter = set_85_InfoBar_CloseButtonCommand;
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.CloseButtonCommandParameter":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "CloseButtonCommandParameter", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_86_InfoBar_CloseButtonCommandParameter;
                    member.Setter = set_86_InfoBar_CloseButtonCommandParameter;
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.CloseButtonStyle":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "CloseButtonStyle", "Microsoft.UI.Xaml.Style");
                    member.SetIsDependencyProperty();
                    member.Getter = get_87_InfoBar_CloseButtonStyle;
                    member.Setter = set_87_InfoBar_CloseButtonStyle;
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.ContentTemplate":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "ContentTemplate", "Microsoft.UI.Xaml.DataTemplate");
                    member.SetIsDependencyProperty();
                    member.Getter = get_88_InfoBar_ContentTemplate;
                    member.Setter = set_88_InfoBar_ContentTemplate;
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.IconSource":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IconSource", "Microsoft.UI.Xaml.Controls.IconSource");
                    member.SetIsDependencyProperty();
                    member.Getter = get_89_InfoBar_IconSource;
                    member.Setter = set_89_InfoBar_IconSource;
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.IsIconVisible":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsIconVisible", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_90_InfoBar_IsIconVisible;
                    member.Setter = set_90_InfoBar_IsIconVisible;
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.Message":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Message", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_91_InfoBar_Message;
                    member.Setter = set_91_InfoBar_Message;
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.Severity":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Severity", "Microsoft.UI.Xaml.Controls.InfoBarSeverity");
                    member.SetIsDependencyProperty();
                    member.Getter = get_92_InfoBar_Severity;
                    member.Setter = set_92_InfoBar_Severity;
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.TemplateSettings":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "TemplateSettings", "Microsoft.UI.Xaml.Controls.InfoBarTemplateSettings");
                    member.SetIsDependencyProperty();
                    member.Getter = get_93_InfoBar_TemplateSettings;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.InfoBar.Title":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Title", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_94_InfoBar_Title;
                    member.Setter = set_94_InfoBar_Title;
                    break;
                case "Microsoft.UI.Xaml.Media.AcrylicBrush.TintColor":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Media.AcrylicBrush");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "TintColor", "Windows.UI.Color");
                    member.SetIsDependencyProperty();
                    member.Getter = get_95_AcrylicBrush_TintColor;
                    member.Setter = set_95_AcrylicBrush_TintColor;
                    break;
                case "Microsoft.UI.Xaml.Media.AcrylicBrush.TintOpacity":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Media.AcrylicBrush");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "TintOpacity", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_96_AcrylicBrush_TintOpacity;
                    member.Setter = set_96_AcrylicBrush_TintOpacity;
                    break;
                case "Microsoft.UI.Xaml.Media.AcrylicBrush.TintLuminosityOpacity":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Media.AcrylicBrush");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "TintLuminosityOpacity", "System.Nullable`1<Double>");
                    member.SetIsDependencyProperty();
                    member.Getter = get_97_AcrylicBrush_TintLuminosityOpacity;
                    member.Setter = set_97_AcrylicBrush_TintLuminosityOpacity;
                    break;
                case "Microsoft.UI.Xaml.Media.AcrylicBrush.AlwaysUseFallback":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Media.AcrylicBrush");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "AlwaysUseFallback", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_98_AcrylicBrush_AlwaysUseFallback;
                    member.Setter = set_98_AcrylicBrush_AlwaysUseFallback;
                    break;
                case "Microsoft.UI.Xaml.Media.AcrylicBrush.TintTransitionDuration":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Media.AcrylicBrush");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "TintTransitionDuration", "TimeSpan");
                    member.SetIsDependencyProperty();
                    member.Getter = get_99_AcrylicBrush_TintTransitionDuration;
                    member.Setter = set_99_AcrylicBrush_TintTransitionDuration;
                    break;
                case "BrileTra.Views.BuildingWindow.BuildingId":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.BuildingWindow");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "BuildingId", "Int32");
                    member.Getter = get_100_BuildingWindow_BuildingId;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.BuildingWindow.PresentationParent":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.BuildingWindow");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "PresentationParent", "Microsoft.UI.Xaml.Window");
                    member.Getter = get_101_BuildingWindow_PresentationParent;
                    member.Setter = set_101_BuildingWindow_PresentationParent;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.IsSettingsVisible":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsSettingsVisible", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_102_NavigationView_IsSettingsVisible;
                    member.Setter = set_102_NavigationView_IsSettingsVisible;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.IsBackButtonVisible":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsBackButtonVisible", "Microsoft.UI.Xaml.Controls.NavigationViewBackButtonVisible");
                    member.SetIsDependencyProperty();
                    member.Getter = get_103_NavigationView_IsBackButtonVisible;
                    member.Setter = set_103_NavigationView_IsBackButtonVisible;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.IsPaneToggleButtonVisible":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsPaneToggleButtonVisible", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_104_NavigationView_IsPaneToggleButtonVisible;
                    member.Setter = set_104_NavigationView_IsPaneToggleButtonVisible;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.IsPaneOpen":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsPaneOpen", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_105_NavigationView_IsPaneOpen;
                    member.Setter = set_105_NavigationView_IsPaneOpen;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.PaneDisplayMode":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "PaneDisplayMode", "Microsoft.UI.Xaml.Controls.NavigationViewPaneDisplayMode");
                    member.SetIsDependencyProperty();
                    member.Getter = get_106_NavigationView_PaneDisplayMode;
                    member.Setter = set_106_NavigationView_PaneDisplayMode;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.OpenPaneLength":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "OpenPaneLength", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_107_NavigationView_OpenPaneLength;
                    member.Setter = set_107_NavigationView_OpenPaneLength;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.CompactPaneLength":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "CompactPaneLength", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_108_NavigationView_CompactPaneLength;
                    member.Setter = set_108_NavigationView_CompactPaneLength;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.MenuItems":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "MenuItems", "System.Collections.Generic.IList`1<Object>");
                    member.SetIsDependencyProperty();
                    member.Getter = get_109_NavigationView_MenuItems;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.AlwaysShowHeader":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "AlwaysShowHeader", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_110_NavigationView_AlwaysShowHeader;
                    member.Setter = set_110_NavigationView_AlwaysShowHeader;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.AutoSuggestBox":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "AutoSuggestBox", "Microsoft.UI.Xaml.Controls.AutoSuggestBox");
                    member.SetIsDependencyProperty();
                    member.Getter = get_111_NavigationView_AutoSuggestBox;
                    member.Setter = set_111_NavigationView_AutoSuggestBox;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.CompactModeThresholdWidth":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "CompactModeThresholdWidth", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_112_NavigationView_CompactModeThresholdWidth;
                    member.Setter = set_112_NavigationView_CompactModeThresholdWidth;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.ContentOverlay":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "ContentOverlay", "Microsoft.UI.Xaml.UIElement");
                    member.SetIsDependencyProperty();
                    member.Getter = get_113_NavigationView_ContentOverlay;
                    member.Setter = set_113_NavigationView_ContentOverlay;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.DisplayMode":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "DisplayMode", "Microsoft.UI.Xaml.Controls.NavigationViewDisplayMode");
                    member.SetIsDependencyProperty();
                    member.Getter = get_114_NavigationView_DisplayMode;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.ExpandedModeThresholdWidth":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "ExpandedModeThresholdWidth", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_115_NavigationView_ExpandedModeThresholdWidth;
                    member.Setter = set_115_NavigationView_ExpandedModeThresholdWidth;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.FooterMenuItems":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "FooterMenuItems", "System.Collections.Generic.IList`1<Object>");
                    member.SetIsDependencyProperty();
                    member.Getter = get_116_NavigationView_FooterMenuItems;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.FooterMenuItemsSource":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "FooterMenuItemsSource", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_117_NavigationView_FooterMenuItemsSource;
                    member.Setter = set_117_NavigationView_FooterMenuItemsSource;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.Header":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Header", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_118_NavigationView_Header;
                    member.Setter = set_118_NavigationView_Header;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.HeaderTemplate":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "HeaderTemplate", "Microsoft.UI.Xaml.DataTemplate");
                    member.SetIsDependencyProperty();
                    member.Getter = get_119_NavigationView_HeaderTemplate;
                    member.Setter = set_119_NavigationView_HeaderTemplate;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.IsBackEnabled":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsBackEnabled", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_120_NavigationView_IsBackEnabled;
                    member.Setter = set_120_NavigationView_IsBackEnabled;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.IsPaneVisible":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsPaneVisible", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_121_NavigationView_IsPaneVisible;
                    member.Setter = set_121_NavigationView_IsPaneVisible;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.IsTitleBarAutoPaddingEnabled":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsTitleBarAutoPaddingEnabled", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_122_NavigationView_IsTitleBarAutoPaddingEnabled;
                    member.Setter = set_122_NavigationView_IsTitleBarAutoPaddingEnabled;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.MenuItemContainerStyle":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "MenuItemContainerStyle", "Microsoft.UI.Xaml.Style");
                    member.SetIsDependencyProperty();
                    member.Getter = get_123_NavigationView_MenuItemContainerStyle;
                    member.Setter = set_123_NavigationView_MenuItemContainerStyle;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.MenuItemContainerStyleSelector":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "MenuItemContainerStyleSelector", "Microsoft.UI.Xaml.Controls.StyleSelector");
                    member.SetIsDependencyProperty();
                    member.Getter = get_124_NavigationView_MenuItemContainerStyleSelector;
                    member.Setter = set_124_NavigationView_MenuItemContainerStyleSelector;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.MenuItemTemplate":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "MenuItemTemplate", "Microsoft.UI.Xaml.DataTemplate");
                    member.SetIsDependencyProperty();
                    member.Getter = get_125_NavigationView_MenuItemTemplate;
                    member.Setter = set_125_NavigationView_MenuItemTemplate;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.MenuItemTemplateSelector":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "MenuItemTemplateSelector", "Microsoft.UI.Xaml.Controls.DataTemplateSelector");
                    member.SetIsDependencyProperty();
                    member.Getter = get_126_NavigationView_MenuItemTemplateSelector;
                    member.Setter = set_126_NavigationView_MenuItemTemplateSelector;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.MenuItemsSource":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "MenuItemsSource", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_127_NavigationView_MenuItemsSource;
                    member.Setter = set_127_NavigationView_MenuItemsSource;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.OverflowLabelMode":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "OverflowLabelMode", "Microsoft.UI.Xaml.Controls.NavigationViewOverflowLabelMode");
                    member.SetIsDependencyProperty();
                    member.Getter = get_128_NavigationView_OverflowLabelMode;
                    member.Setter = set_128_NavigationView_OverflowLabelMode;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.PaneCustomContent":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "PaneCustomContent", "Microsoft.UI.Xaml.UIElement");
                    member.SetIsDependencyProperty();
                    member.Getter = get_129_NavigationView_PaneCustomContent;
                    member.Setter = set_129_NavigationView_PaneCustomContent;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.PaneFooter":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "PaneFooter", "Microsoft.UI.Xaml.UIElement");
                    member.SetIsDependencyProperty();
                    member.Getter = get_130_NavigationView_PaneFooter;
                    member.Setter = set_130_NavigationView_PaneFooter;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.PaneHeader":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "PaneHeader", "Microsoft.UI.Xaml.UIElement");
                    member.SetIsDependencyProperty();
                    member.Getter = get_131_NavigationView_PaneHeader;
                    member.Setter = set_131_NavigationView_PaneHeader;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.PaneTitle":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "PaneTitle", "String");
                    member.SetIsDependencyProperty();
                    member.Getter = get_132_NavigationView_PaneTitle;
                    member.Setter = set_132_NavigationView_PaneTitle;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.PaneToggleButtonStyle":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "PaneToggleButtonStyle", "Microsoft.UI.Xaml.Style");
                    member.SetIsDependencyProperty();
                    member.Getter = get_133_NavigationView_PaneToggleButtonStyle;
                    member.Setter = set_133_NavigationView_PaneToggleButtonStyle;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.SelectedItem":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectedItem", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_134_NavigationView_SelectedItem;
                    member.Setter = set_134_NavigationView_SelectedItem;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.SelectionFollowsFocus":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectionFollowsFocus", "Microsoft.UI.Xaml.Controls.NavigationViewSelectionFollowsFocus");
                    member.SetIsDependencyProperty();
                    member.Getter = get_135_NavigationView_SelectionFollowsFocus;
                    member.Setter = set_135_NavigationView_SelectionFollowsFocus;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.SettingsItem":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SettingsItem", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_136_NavigationView_SettingsItem;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.ShoulderNavigationEnabled":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "ShoulderNavigationEnabled", "Microsoft.UI.Xaml.Controls.NavigationViewShoulderNavigationEnabled");
                    member.SetIsDependencyProperty();
                    member.Getter = get_137_NavigationView_ShoulderNavigationEnabled;
                    member.Setter = set_137_NavigationView_ShoulderNavigationEnabled;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationView.TemplateSettings":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "TemplateSettings", "Microsoft.UI.Xaml.Controls.NavigationViewTemplateSettings");
                    member.SetIsDependencyProperty();
                    member.Getter = get_138_NavigationView_TemplateSettings;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationViewItem.Icon":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationViewItem");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Icon", "Microsoft.UI.Xaml.Controls.IconElement");
                    member.SetIsDependencyProperty();
                    member.Getter = get_139_NavigationViewItem_Icon;
                    member.Setter = set_139_NavigationViewItem_Icon;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationViewItem.CompactPaneLength":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationViewItem");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "CompactPaneLength", "Double");
                    member.SetIsDependencyProperty();
                    member.Getter = get_140_NavigationViewItem_CompactPaneLength;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationViewItem.HasUnrealizedChildren":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationViewItem");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "HasUnrealizedChildren", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_141_NavigationViewItem_HasUnrealizedChildren;
                    member.Setter = set_141_NavigationViewItem_HasUnrealizedChildren;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationViewItem.InfoBadge":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationViewItem");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "InfoBadge", "Microsoft.UI.Xaml.Controls.InfoBadge");
                    member.SetIsDependencyProperty();
                    member.Getter = get_142_NavigationViewItem_InfoBadge;
                    member.Setter = set_142_NavigationViewItem_InfoBadge;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationViewItem.IsChildSelected":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationViewItem");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsChildSelected", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_143_NavigationViewItem_IsChildSelected;
                    member.Setter = set_143_NavigationViewItem_IsChildSelected;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationViewItem.IsExpanded":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationViewItem");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsExpanded", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_144_NavigationViewItem_IsExpanded;
                    member.Setter = set_144_NavigationViewItem_IsExpanded;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationViewItem.MenuItems":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationViewItem");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "MenuItems", "System.Collections.Generic.IList`1<Object>");
                    member.SetIsDependencyProperty();
                    member.Getter = get_145_NavigationViewItem_MenuItems;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationViewItem.MenuItemsSource":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationViewItem");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "MenuItemsSource", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_146_NavigationViewItem_MenuItemsSource;
                    member.Setter = set_146_NavigationViewItem_MenuItemsSource;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationViewItem.SelectsOnInvoked":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationViewItem");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectsOnInvoked", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_147_NavigationViewItem_SelectsOnInvoked;
                    member.Setter = set_147_NavigationViewItem_SelectsOnInvoked;
                    break;
                case "Microsoft.UI.Xaml.Controls.NavigationViewItemBase.IsSelected":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.NavigationViewItemBase");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsSelected", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_148_NavigationViewItemBase_IsSelected;
                    member.Setter = set_148_NavigationViewItemBase_IsSelected;
                    break;
                case "BrileTra.Views.BuildingWorkspaceWindow.BuildingId":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.BuildingWorkspaceWindow");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "BuildingId", "Int32");
                    member.Getter = get_149_BuildingWorkspaceWindow_BuildingId;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.DashboardView.SelectedBillingEntranceId":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.DashboardView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectedBillingEntranceId", "System.Nullable`1<Int32>");
                    member.Getter = get_150_DashboardView_SelectedBillingEntranceId;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.DashboardView.SelectedBillingInvoiceAmountText":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.DashboardView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectedBillingInvoiceAmountText", "String");
                    member.Getter = get_151_DashboardView_SelectedBillingInvoiceAmountText;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.DashboardView.CanCreateBillingInvoices":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.DashboardView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "CanCreateBillingInvoices", "Boolean");
                    member.Getter = get_152_DashboardView_CanCreateBillingInvoices;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.DashboardView.CanResolveBillingDocuments":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.DashboardView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "CanResolveBillingDocuments", "Boolean");
                    member.Getter = get_153_DashboardView_CanResolveBillingDocuments;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.DashboardView.BillingCreateStatusText":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.DashboardView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "BillingCreateStatusText", "String");
                    member.Getter = get_154_DashboardView_BillingCreateStatusText;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.DashboardView.BillingCreateToolTipText":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.DashboardView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "BillingCreateToolTipText", "String");
                    member.Getter = get_155_DashboardView_BillingCreateToolTipText;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.DashboardView.MissingBillingRequirements":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.DashboardView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "MissingBillingRequirements", "System.Collections.Generic.IReadOnlyList`1<BrileTra.Views.BillingView.MissingRequirement>");
                    member.Getter = get_156_DashboardView_MissingBillingRequirements;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.DashboardView.SelectedBillingAllocationMethod":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.DashboardView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectedBillingAllocationMethod", "String");
                    member.Getter = get_157_DashboardView_SelectedBillingAllocationMethod;
                    member.SetIsReadOnly();
                    break;
                case "BrileTra.Views.LoginView.Username":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.LoginView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Username", "String");
                    member.Getter = get_158_LoginView_Username;
                    member.Setter = set_158_LoginView_Username;
                    break;
                case "BrileTra.Views.LoginView.Password":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.LoginView");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Password", "String");
                    member.Getter = get_159_LoginView_Password;
                    member.Setter = set_159_LoginView_Password;
                    break;
                case "BrileTra.Views.UserProfileWindow.SelectedLanguage":
                    _ = (XamlUserType)GetXamlTypeByName("BrileTra.Views.UserProfileWindow");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "SelectedLanguage", "TranslateX.LanguageX");
                    member.Getter = get_160_UserProfileWindow_SelectedLanguage;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.TreeViewNode.Children":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Children", "System.Collections.Generic.IList`1<Microsoft.UI.Xaml.Controls.TreeViewNode>");
                    member.Getter = get_161_TreeViewNode_Children;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.TreeViewNode.Content":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Content", "Object");
                    member.SetIsDependencyProperty();
                    member.Getter = get_162_TreeViewNode_Content;
                    member.Setter = set_162_TreeViewNode_Content;
                    break;
                case "Microsoft.UI.Xaml.Controls.TreeViewNode.Depth":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Depth", "Int32");
                    member.SetIsDependencyProperty();
                    member.Getter = get_163_TreeViewNode_Depth;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.TreeViewNode.HasChildren":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "HasChildren", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_164_TreeViewNode_HasChildren;
                    member.SetIsReadOnly();
                    break;
                case "Microsoft.UI.Xaml.Controls.TreeViewNode.HasUnrealizedChildren":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "HasUnrealizedChildren", "Boolean");
                    member.Getter = get_165_TreeViewNode_HasUnrealizedChildren;
                    member.Setter = set_165_TreeViewNode_HasUnrealizedChildren;
                    break;
                case "Microsoft.UI.Xaml.Controls.TreeViewNode.IsExpanded":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "IsExpanded", "Boolean");
                    member.SetIsDependencyProperty();
                    member.Getter = get_166_TreeViewNode_IsExpanded;
                    member.Setter = set_166_TreeViewNode_IsExpanded;
                    break;
                case "Microsoft.UI.Xaml.Controls.TreeViewNode.Parent":
                    _ = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    member = new global::BrileTra.BrileTra_XamlTypeInfo.XamlMember(this, "Parent", "Microsoft.UI.Xaml.Controls.TreeViewNode");
                    member.Getter = get_167_TreeViewNode_Parent;
                    member.SetIsReadOnly();
                    break;
            }
            return member;
        }
    }
}
