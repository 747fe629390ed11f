/*
 * Handles section navigation, jumps from readiness items and editing of a housing document's line
 * items and period allocations. Each edit first calls Read to pull the edited values into the
 * JSON, changes _document, then calls RenderDocument to rebuild the UI from it. Saving sends the
 * document through the gateway, reloads the workspace and rebuilds the current section. Window
 * reactivation reloads settings only after a management-contract correction was opened elsewhere.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;

public sealed partial class HousingWorkspaceView:UserControl
{
/// <summary>
/// Set on deactivation so that only the next activation after leaving the window can trigger a
/// refresh.
/// </summary>
bool _wasInactive;
/// <summary>
/// Skipped while busy or not loaded, which leaves _wasInactive set for a later activation;
/// otherwise the reload runs only if ReadinessItemClick flagged a correction, and the flag is
/// cleared afterwards.
/// </summary>
async void OnWindowActivated(object? sender,WindowActivatedEventArgs args){if(args.WindowActivationState==WindowActivationState.Deactivated){_wasInactive=true;return;}if(!_wasInactive||!IsLoaded||_busy)return;_wasInactive=false;await Run(async()=>{if(_refreshSettingsAfterCorrection){Read();RememberBilling();_workspace=await _gateway.HousingAsync(_connection,"workspace",_building.ID);_refreshSettingsAfterCorrection=false;BuildSection();if(_section=="settings")RequestCorrectionFocus("settings");}});}
RoutedEventHandler SectionClick(string selected)=>async(s,e)=>
	{
		// Clicking the current section only refreshes the navigation state instead of rebuilding
		// the section.
		if(_section==selected){UpdateSectionNavigation();return;}
		await Run(()=>{NavigateToSection(selected);return Task.CompletedTask;});
	};
/// <summary>
/// Settings, license and privacy codes open the settings section; maintenance plan and municipality
/// codes open records and load the first non-final record of the matching kind, or start a new one.
/// Any other code goes to the external readiness flow.
/// </summary>
RoutedEventHandler ReadinessItemClick(string code)=>async(sender,e)=>await Run(async()=>{if(code=="settings"||code=="license"||code=="privacy"||code=="maintenance_plan"||code=="municipality"){NavigateToSection(code=="maintenance_plan"||code=="municipality"?"records":"settings");if(code=="maintenance_plan"||code=="municipality"){Read();string kind=code=="municipality"?"municipal_submission":"maintenance_plan";var row=Rows("housing_records").FirstOrDefault(x=>S(x,"kind")==kind&&S(x,"status")!="final");if(row!=null)_record=JObject.Parse(S(row,"body_json"));else NewRecord(kind);RenderRecord();}RequestCorrectionFocus(code);return;}
		// The contract is edited outside this view, so settings are reloaded on the next window
		// activation.
		if(code=="management_contract")_refreshSettingsAfterCorrection=true;
		await BrileTra.Services.HousingReadinessNavigation.OpenAsync(_localization,_gateway,_connection,_building.ID,code,_window);
	});
/// <summary>
/// Disabled items never match, even when their tag equals the stored contract id.
/// </summary>
static bool IsSelectedContract(ComboBoxItem x,JObject settings)=>x.IsEnabled&&Convert.ToInt32(x.Tag)==I(settings,"management_contract_id");
/// <summary>
/// With no selection, 0 is stored.
/// </summary>
static void StoreSelectedContract(ComboBox choice,JObject settings)=>settings["management_contract_id"]=Convert.ToInt32((choice.SelectedItem as ComboBoxItem)?.Tag??0);
bool IsSectionDocument(JObject x)=>S(x,"document_kind")==_section;
async Task AttachToDocumentAsync(){Read();await Attach(_document);RenderDocument();}
/// <summary>
/// Example with quantity 2, unit price 50, tax 18% and net basis: amount = round(100 × 1.18) =
/// 118.00 and tax = round(118 − 118/1.18) = 18.00. Gross-basis prices are taken as already
/// including tax. Allocations are summed without rounding.
/// </summary>
void ShowDocumentTotals(TextBlock totals){decimal gross=0,tax=0,allocated=0;foreach(var item in A(_document,"items")){decimal rate=D(item,"tax_percent")/100m;decimal amount=Math.Round(D(item,"quantity")*D(item,"unit_price")*(S(item,"price_basis")=="net"?1m+rate:1m),2,MidpointRounding.AwayFromZero);gross+=amount;tax+=Math.Round(amount-amount/(1m+rate),2,MidpointRounding.AwayFromZero);allocated+=A(item,"allocations").Sum(x=>D(x,"amount"));}totals.Text=$"{T("Основица","Net")}: {gross-tax:N2} · {T("ДДВ","VAT")}: {tax:N2} · {T("Вкупно","Total")}: {gross:N2} MKD\n{T("Распределено","Allocated")}: {allocated:N2} · {T("Нераспределен остаток","Unallocated remainder")}: {gross-allocated:N2} MKD";}
Task RefreshDocumentTotals(TextBlock totals){Read();ShowDocumentTotals(totals);return Task.CompletedTask;}
Task AddDocumentItem(){Read();A(_document,"items").Add(new JObject{["name"]="",["quantity"]=1,["unit_price"]=0,["tax_percent"]=0,["price_basis"]="gross",["allocations"]=new JArray()});RenderDocument();return Task.CompletedTask;}
/// <summary>
/// The new allocation covers the whole previous calendar month; for example, on 15 March it runs
/// from 1 February to the last day of February. Its amount defaults to quantity × unit price,
/// without tax.
/// </summary>
Task AddItemAllocation(JObject item){Read();var from=new DateTime(DateTime.Today.Year,DateTime.Today.Month,1).AddMonths(-1);A(item,"allocations").Add(new JObject{["period_from"]=from,["period_to"]=from.AddMonths(1).AddDays(-1),["amount"]=D(item,"quantity")*D(item,"unit_price"),["allocation_method"]="ownership_share",["fund_kind"]="regular"});RenderDocument();return Task.CompletedTask;}
Task RemoveDocumentItem(JObject item){Read();A(_document,"items").Remove(item);RenderDocument();return Task.CompletedTask;}
void RemoveItemAllocation(JObject item,JObject allocation){Read();A(item,"allocations").Remove(allocation);RenderDocument();}
/// <summary>
/// _document is replaced by the version the gateway returns, and the workspace is reloaded so the
/// section lists reflect the save.
/// </summary>
async Task SaveDocumentStatus(string status){Read();_document["status"]=status;_document=await _gateway.HousingAsync(_connection,"save_document",_building.ID,new JObject{["document"]=_document});DataSaved?.Invoke();_workspace=await _gateway.HousingAsync(_connection,"workspace",_building.ID);BuildSection();_status.Text=T("Документот и распределбите се зачувани заедно.","Document and allocations saved together.");}
/// <summary>
/// Under 740 pixels wide, each field gets its own row; otherwise all fields share one row. A
/// positive width is in pixels, and a negative one gives star units, so -2 becomes 2*.
/// </summary>
static void ArrangeRow(Grid row,(FrameworkElement Element,double Width)[] fields)
{bool? layoutStacked=null;void Apply(double available){bool stacked=available<740;if(layoutStacked==stacked)return;layoutStacked=stacked;row.ColumnDefinitions.Clear();row.RowDefinitions.Clear();if(stacked){row.ColumnDefinitions.Add(new ColumnDefinition());for(int i=0;i<fields.Length;i++){row.RowDefinitions.Add(new RowDefinition{Height=GridLength.Auto});Grid.SetColumn(fields[i].Element,0);Grid.SetRow(fields[i].Element,i);}return;}row.RowDefinitions.Add(new RowDefinition{Height=GridLength.Auto});for(int i=0;i<fields.Length;i++){row.ColumnDefinitions.Add(new ColumnDefinition{Width=fields[i].Width>0?new GridLength(fields[i].Width):new GridLength(-fields[i].Width,GridUnitType.Star)});Grid.SetColumn(fields[i].Element,i);Grid.SetRow(fields[i].Element,0);}}
// Layout is first applied on the first size change, and layoutStacked skips rebuilding while the
// mode stays the same.
row.SizeChanged+=(_,args)=>Apply(args.NewSize.Width);}
Control CorrectionControl(string key)=>_correctionFields[key];
}
