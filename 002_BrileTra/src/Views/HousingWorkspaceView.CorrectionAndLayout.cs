/*
 * Opens the editor section and control that a queued correction target points to, and lays out the
 * workspace editors. QueueDetailedCorrection takes _detailedCorrection once on the dispatcher
 * queue and switches _section. It loads or creates the record or document to be corrected, maps
 * the requested field name to a field that can be filled now, and focuses the matching control;
 * any failure is shown in _status. ArrangeWorkspaceEditors and ArrangeInlineEditor restructure the
 * editor tree that BuildSection produces. UpdateSectionNavigation syncs the toolbar toggles with
 * _section, while SettingsRow and SettingsGroup build resizable settings rows and captioned cards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.UI;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Input;
using Microsoft.UI.Text;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Data;
using Microsoft.UI.Xaml.Documents;
using Windows.Foundation;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using BrileTra.Infrastructure;
using BrileTra.Services;
using root;
using Windows.Graphics;

namespace BrileTra.Views;

public sealed partial class HousingWorkspaceView : UserControl
{
    void QueueDetailedCorrection()
    {
        // This guard runs before queuing, and the callback checks again because the view may
        // unload or start work before the low-priority callback runs.
        if(_busy || !_workspaceLoaded || _detailedCorrection is null)return;
        DispatcherQueue.TryEnqueue(DispatcherQueuePriority.Low,async()=>
        {
            if(_busy||!IsLoaded||_detailedCorrection is null)return;
            // The target is cleared before any work, so a failing correction is reported once and
            // not retried.
            var target=_detailedCorrection;_detailedCorrection=null;
            try
            {
                var field=target.Field;
                Control? exactField=null;
                if(target.Section=="settings")
                {
                    _section="settings";BuildSection();
                    // A blank license number value leads to the number field. A license valid
                    // until today or later leads to the reference field, and anything else leads
                    // to the expiry date. For example, a set number valid until tomorrow focuses
                    // manager_license_reference.
                    if(field=="license")field=string.IsNullOrWhiteSpace(S(_settingsDraft!,"manager_license_number"))?"manager_license_number":Dt(_settingsDraft!,"manager_license_until") is {} licenseMissingUntil&&licenseMissingUntil.Date>=DateTime.Today?"manager_license_reference":"manager_license_until";
                    // A retention of zero or less years must be fixed before the data basis.
                    if(field=="privacy")field=I(_settingsDraft!,"retention_years")<=0?"retention_years":"data_basis";
                }
                else if(target.Section=="records")
                {
                    // Archived rows are skipped. A positive RecordId selects by id, otherwise rows
                    // are matched by kind.
                    var recordRows=Rows("housing_records").Where(r=>S(r,"status")!="archived"&&(target.RecordId>0?I(r,"id")==target.RecordId:S(r,"kind")==target.Kind)).ToList();
                    var existingRecord=target.RecordId>0
                        ? recordRows.SingleOrDefault()!
                        : target.Kind=="maintenance_plan"&&field!="number"
                            ? recordRows.Where(r=>S(r,"status")=="final").OrderByDescending(r=>I(r,"id")).FirstOrDefault(r=>{var body=JObject.Parse(S(r,"body_json"));return (Dt(body,"start_date") is not {} start||start<=DateTime.Today)&&(Dt(body,"end_date")is not {}end||end>=DateTime.Today);})!
                            : target.Kind=="financial_report"&&field=="handover_reference"
                                ? recordRows.Where(r=>S(r,"status")=="final").Select(r=>(record:r,body:JObject.Parse(S(r,"body_json")))).Where(r=>S(r.body,"report_kind")=="annual"&&Dt(r.body,"date") is {}date&&date<=DateTime.Today&&Dt(r.body,"end_date") is {}end&&end>=DateTime.Today.AddYears(-1)).OrderByDescending(r=>Dt(r.body,"end_date")!.Value).Select(r=>r.record).FirstOrDefault()!
                                : recordRows.Where(r=>S(r,"status")=="draft").OrderByDescending(r=>I(r,"id")).FirstOrDefault()!;
                    if(target.RecordId>0&&existingRecord is null)throw new InvalidOperationException(T("Записот повеќе не постои. Освежете ги недостатоците.","The record no longer exists. Refresh deficiencies."));
                    // When nothing matches, a new record of the target kind is started, or a
                    // maintenance plan if the kind is empty.
                    if(existingRecord is null)NewRecord(target.Kind.Length>0?target.Kind:"maintenance_plan");
                    else _record=JObject.Parse(S(existingRecord,"body_json"));
                    // A final record is not edited in place. It becomes a new draft with id and
                    // version 0 that points back to the old id through supersedes_id, with an
                    // empty change reason for the user to fill in.
                    if(S(_record!,"status")=="final")
                    {
                        _record!["supersedes_id"]=I(_record,"id");_record["id"]=0;_record["version"]=0;_record["status"]="draft";_record["change_reason"]="";
                    }
                    if(target.Kind=="financial_report")_record!["report_kind"]="annual";
                    // The requested field is redirected to its prerequisite. An end date needs a
                    // start date, and a document reference needs a date that is not in the future.
                    // A filled handover reference needs a handover date that is present and not in
                    // the future.
                    if(field=="end_date"&&Dt(_record!,"start_date") is null)field="start_date";
                    if(field=="document_reference"&&(Dt(_record!,"date") is not {}recordDate||recordDate>DateTime.Today))field="date";
                    if(field=="handover_reference"&&S(_record!,"handover_reference").Length>0&&(Dt(_record!,"handover_date") is not {}handoverDate||handoverDate>DateTime.Today))field="handover_date";
                    if(field=="measures")
                    {
                        // One empty planned measure is added if the list is empty, so that a name
                        // field exists to focus.
                        if(A(_record!,"measures").Count==0)A(_record!,"measures").Add(new JObject{["name"]="",["fund_kind"]="reserve",["status"]="planned"});
                        field="name";
                    }
                    // BuildSection runs only after _record is final, so the editor shows the
                    // prepared draft.
                    _section="records";BuildSection();
                }
                else if(target.Section=="cost"||target.Section=="document")
                {
                    // For cost and document targets, RecordId is the id of a cost row, not of a
                    // document.
                    var cost=Rows("costs").FirstOrDefault(c=>I(c,"id")==target.RecordId);
                    if(cost is null)throw new InvalidOperationException(T("Распределбата повеќе не е активна. Освежете ги недостатоците.","The allocation is no longer active. Refresh deficiencies."));
                    var row=Rows("managed_object_incoming_documents").FirstOrDefault(d=>I(d,"id")==I(cost,"document_id"));
                    // The section follows the source document's kind. Without a source document, a
                    // new expense document is opened.
                    if(row!=null){_document=await ReadDocument(row);_section=S(row,"document_kind");}
                    else{_section="expense";NewDocument();}
                    BuildSection();
                    // For a period issue, a negative amount comes first, then a missing
                    // period_from, then period_to. Otherwise, a numbered document whose status is
                    // not active needs confirmation, and anything else goes to the document
                    // number.
                    field=target.Field=="period"?(D(cost,"amount") is < 0 ? "amount" :Dt(cost,"period_from") is null?"period_from":"period_to"):(row!=null&&S(row,"document_number").Length>0&&S(row,"status")!="active"?"confirm_document":"document_number");
                    if(target.Field=="period"&&cost!=null)
                    {
                        // The line is found by line_number, falling back to position line_number
                        // minus one, clamped at zero.
                        var item=A(_document!,"items").OfType<JObject>().FirstOrDefault(i=>I(i,"line_number")==I(cost,"line_number"))??A(_document!,"items").OfType<JObject>().ElementAtOrDefault(Math.Max(0,I(cost,"line_number")-1));
                        // The allocation is matched by equal period bounds and amount, because the
                        // cost row carries no allocation id.
                        var allocation=A(item!,"allocations").OfType<JObject>().FirstOrDefault(a=>Dt(a,"period_from")==Dt(cost,"period_from")&&Dt(a,"period_to")==Dt(cost,"period_to")&&D(a,"amount")==D(cost,"amount"));
                        // Matching by reference identity picks this allocation's own control,
                        // since several allocations share the same field name.
                        if(allocation!=null)exactField=_contextCorrectionFields.FirstOrDefault(c=>ReferenceEquals(c.Target,allocation)&&c.Field==field).Control;
                    }
                }
                else if(target.Section=="payout")
                {
                    _section="ledger";BuildSection();
                    // The ledger is fetched after the section is built, because the payout choices
                    // are filled into the combo boxes created for that section.
                    var ledger=await _gateway.HousingAsync(_connection,"ledger",_building.ID);
                    // The reverse_payout action is preselected because a posted payout is
                    // corrected by reversal.
                    if(_correctionLedgerAction is not null)_correctionLedgerAction.SelectedItem=_correctionLedgerAction.Items.OfType<ComboBoxItem>().FirstOrDefault(i=>i.Tag as string=="reverse_payout");
                    if(_correctionLedgerChoice is not null)
                    {
                        foreach(var p in A(ledger,"payouts").OfType<JObject>())_correctionLedgerChoice.Items.Add(new ComboBoxItem{Content=$"{S(p,"date")} · {D(p,"amount"):N2}",Tag=("payouts",I(p,"id"))});
                        // Each option's Tag is a ("payouts", id) tuple, so the option whose id
                        // equals RecordId is selected.
                        _correctionLedgerChoice.SelectedItem=_correctionLedgerChoice.Items.OfType<ComboBoxItem>().FirstOrDefault(i=>i.Tag is ValueTuple<string,int> tag&&tag.Item2==target.RecordId);
                    }
                    _status.Text=T("Заведена исплата се коригира со сторнирање и нов правилен запис. Внесете причина; ништо не е сторнирано автоматски.","Correct a posted payout by reversing it and entering a correct record. Enter a reason; no reversal has been performed automatically.");
                    field="reason";
                }
                // A control found for the exact allocation takes priority over the generic lookup
                // by field name.
                _correctionFields.TryGetValue(field,out var control);control=exactField??control;
                // The exception is caught below, so a missing control ends up as a message in
                // _status.
                if(control is null)throw new InvalidOperationException(T("Полето за корекција не е достапно: ","Correction field is unavailable: ")+field);
                HousingCorrectionFocus.Focus(control);
            }
            catch(Exception ex){_status.Text=ex.GetBaseException().Message;}
        });
    }
    void ArrangeWorkspaceEditors()
    {
        // Only vertical StackPanels are regrouped. Borders are entered, and other containers are
        // not searched.
        void Arrange(DependencyObject node)
        {
            if(node is StackPanel panel&&panel.Orientation==Orientation.Vertical)
            {
                // A copy is iterated because EmitGroup changes panel.Children.
                var children=panel.Children.ToList();
                // Children are arranged first, so nested panels are complete before this level
                // groups its own fields.
                foreach(var child in children)Arrange(child);
                var fields=new List<FrameworkElement>();
                foreach(var child in children)
                {
                    // Consecutive input controls form a run. Any other child ends the run and
                    // emits it.
                    if(child is TextBox||child is NumberBox||child is ComboBox||child is CalendarDatePicker)fields.Add((FrameworkElement)child);
                    else EmitGroup();
                }
                void EmitGroup()
                {
                    // A single field stays where it is, and only runs of two or more become a grid
                    // row.
                    if(fields.Count<2){fields.Clear();return;}
                    // An element has one parent, so the fields leave the panel before joining the grid.
                    var at=panel.Children.IndexOf(fields[0]);
                    foreach(var field in fields)panel.Children.Remove(field);
                    var grid=new Grid{ColumnSpacing=16,RowSpacing=12,HorizontalAlignment=HorizontalAlignment.Stretch};
                    // The preferred width becomes a star weight: Width if set, else MinWidth, else
                    // 280. Widths 200 and 400 give columns in the ratio 1:2.
                    var widths=fields.Select(f=>f.Width>0&&!double.IsNaN(f.Width)?f.Width:f.MinWidth>0?f.MinWidth:280).ToArray();
                    for(var i=0;i<fields.Count;i++)
                    {
                        grid.ColumnDefinitions.Add(new ColumnDefinition{Width=new GridLength(widths[i],GridUnitType.Star)});
                        // Removing MaxWidth lets each field fill its star column.
                        var field=fields[i];field.HorizontalAlignment=HorizontalAlignment.Stretch;field.MaxWidth=double.PositiveInfinity;
                        Grid.SetColumn(field,i);grid.Children.Add(field);
                    }
                    panel.Children.Insert(at,grid);
                    fields.Clear();
                }
                // The last call emits a run that reaches the end of the panel.
                EmitGroup();panel.Spacing=12;return;
            }
            if(node is Border b&&b.Child is not null)Arrange(b.Child);
        }
        // The inline layout replaces grouping, and the settings section is skipped because its
        // rows come from SettingsRow.
        if(_inline){ArrangeInlineEditor();return;}
        if(_section=="settings")return;
        _editor.MaxWidth=1100;_editor.HorizontalAlignment=HorizontalAlignment.Left;
        Arrange(_editor);
    }
    void ArrangeInlineEditor()
    {
        void StackActions(DependencyObject node)
        {
            if(node is StackPanel panel)
            {
                if(panel.Orientation==Orientation.Horizontal)panel.Orientation=Orientation.Vertical;
                foreach(var child in panel.Children)StackActions(child);
            }
            else if(node is Border border&&border.Child is not null)StackActions(border.Child);
        }
        // Every body child is hidden first. If no ScrollViewer exists, the method returns with all
        // of them collapsed.
        if(!_inline)return;foreach(var child in _body.Children)child.Visibility=Visibility.Collapsed;
        var scroll=_body.Children.OfType<ScrollViewer>().LastOrDefault();if(scroll==null)return;
        // The last ScrollViewer is shown alone in a single full-width star column.
        scroll.Visibility=Visibility.Visible;Grid.SetColumn(scroll,0);
        _body.ColumnDefinitions.Clear();_body.ColumnDefinitions.Add(new ColumnDefinition{Width=new GridLength(1,GridUnitType.Star)});
        _editor.HorizontalAlignment=HorizontalAlignment.Stretch;_editor.MaxWidth=double.PositiveInfinity;
        // Horizontal panels, including nested ones inside Borders, are turned vertical so their
        // contents stack in the narrow inline view.
        StackActions(_editor);
    }
    void UpdateSectionNavigation()
    {
        var accent=ThemePalette.AccentBrush(1);
        // The cast requires AccentBrush to return a SolidColorBrush.
        var color=((SolidColorBrush)accent).Color;
        // The weights add up to 1000, so 160000 means a weighted brightness of 160 out of 255. For
        // an accent of (0,120,215) the sum is 94950, which gives white text.
        var foreground=new SolidColorBrush(299*color.R+587*color.G+114*color.B>160000?Colors.Black:Colors.White);
        foreach(var button in _toolbar.Children.OfType<ToggleButton>())
        {
            var active=(button.Tag as string)==_section;
            button.IsChecked=active;
            // The checked state's normal, hover and pressed resources are all overridden, so the
            // accent stays while the pointer interacts.
            button.Resources["ToggleButtonBackgroundChecked"]=accent;
            button.Resources["ToggleButtonBackgroundCheckedPointerOver"]=accent;
            button.Resources["ToggleButtonBackgroundCheckedPressed"]=accent;
            button.Resources["ToggleButtonForegroundChecked"]=foreground;
            button.Resources["ToggleButtonForegroundCheckedPointerOver"]=foreground;
            button.Resources["ToggleButtonForegroundCheckedPressed"]=foreground;
            button.FontWeight=active?FontWeights.SemiBold:FontWeights.Normal;
        }
    }
    /// <summary>
    /// A positive proportion is a fixed pixel width and a negative one is a star weight.
    /// </summary>
    Grid SettingsRow(params (FrameworkElement field,double proportion)[] fields)
    {
        var row=new Grid{ColumnSpacing=16,RowSpacing=12,HorizontalAlignment=HorizontalAlignment.Stretch};
        foreach(var (field,_) in fields){field.HorizontalAlignment=HorizontalAlignment.Stretch;row.Children.Add(field);}
        bool? layoutStacked=null;
        void Layout(double width)
        {
            // Rows whose proportions add up to more than 4 stack below 1100 pixels, others below
            // 900. A width of 0, before measurement, never stacks.
            var stacked=width>0&&width<(fields.Sum(f=>f.proportion)>4?1100:900);
            // The grid is rebuilt only when the mode changes, so repeated SizeChanged events with
            // the same mode cost nothing.
            if(layoutStacked==stacked)return;layoutStacked=stacked;row.ColumnDefinitions.Clear();
            if(stacked)
            {
                // In stacked mode, the first field goes to row 0, column 0 and the last to row 1,
                // column 1. A lone field spans both columns.
                Grid.SetRow(fields[0].field,0);Grid.SetRow(fields[^1].field,1);
                Grid.SetColumn(fields[0].field,0);Grid.SetColumn(fields[^1].field,fields.Length>1?1:0);
                Grid.SetColumnSpan(fields[0].field,fields.Length>1?1:2);Grid.SetColumnSpan(fields[^1].field,1);
                row.ColumnDefinitions.Add(new ColumnDefinition{Width=new GridLength(1,GridUnitType.Star)});
                row.ColumnDefinitions.Add(new ColumnDefinition{Width=new GridLength(1,GridUnitType.Star)});
                row.RowDefinitions.Clear();row.RowDefinitions.Add(new RowDefinition{Height=GridLength.Auto});row.RowDefinitions.Add(new RowDefinition{Height=GridLength.Auto});
                return;
            }
            // In side-by-side mode, every field goes to row 0 with a span of 1 and gets one column
            // each.
            row.RowDefinitions.Clear();foreach(var (field,_) in fields){Grid.SetRow(field,0);Grid.SetColumnSpan(field,1);}
            for(var i=0;i<fields.Length;i++)
            {
                // As in ArrangeRow: a positive proportion is a fixed width, a negative one a star weight.
                row.ColumnDefinitions.Add(new ColumnDefinition{Width=fields[i].proportion>0?new GridLength(fields[i].proportion):new GridLength(-fields[i].proportion,GridUnitType.Star)});
                Grid.SetColumn(fields[i].field,i);
            }
        }
        // The first layout uses the view width minus 100, or 1000 before the view has a width, and
        // SizeChanged then switches mode as the row resizes.
        row.SizeChanged+=(_,e)=>Layout(e.NewSize.Width);Layout(ActualWidth>0?ActualWidth-100:1000);
        return row;
    }
    /// <summary>
    /// The caption is T(mk, en). The rows are stacked 14 pixels apart inside a rounded card that
    /// uses the theme's raised-surface and border brushes.
    /// </summary>
    Border SettingsGroup(string mk,string en,params FrameworkElement[] rows)
    {
        var panel=new StackPanel{Spacing=14};
        panel.Children.Add(new TextBlock{Text=T(mk,en),FontSize=16,FontWeight=FontWeights.SemiBold,TextWrapping=TextWrapping.Wrap});
        foreach(var row in rows)panel.Children.Add(row);
        return new Border{Padding=new Thickness(16),CornerRadius=new CornerRadius(8),Background=ThemePalette.Brush(this,"VelriMexSurfaceRaisedBrush"),BorderBrush=ThemePalette.Brush(this,"VelriMexBorderBrush"),BorderThickness=new Thickness(1),Child=panel};
    }
}
