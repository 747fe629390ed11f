/*
 * Lists the active entrances for one billing month and shows, for each, its occupant count,
 * allocation method, invoice count and amount; it also works out the amount text for the selected
 * entrance. All data sits in flat JObject lists (entrances, units, parties, invoices, invoice
 * items, allocation settings), which are filtered by id on every render rather than indexed.
 * RenderRows rebuilds the list from those lists, restores the previous selection by entrance id,
 * sizes the detail column to the widest text, then calls RenderDetails. RequestSelection changes
 * the period through QueueMonthReload, which defers LoadAsync to the dispatcher.
 */
using System;using System.Collections.Generic;using System.Globalization;
using System.Linq;using System.Net.Http;
using System.Text.Json;
using BrileTra.Infrastructure;using BrileTra.Services;
using Microsoft.UI.Text;using Microsoft.UI.Dispatching;using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;using Microsoft.UI.Xaml.Controls;using Microsoft.UI.Xaml.Documents;using Microsoft.UI.Xaml.Media;using Newtonsoft.Json;using Newtonsoft.Json.Linq;
using root;using Windows.Foundation;using Windows.UI;
namespace BrileTra.Views;public sealed partial class BillingView:UserControl
{(int BuildingId,int EntranceId)? _requestedSelection;IReadOnlyList<JObject> _allocationDefaults=Array.Empty<JObject>();
 readonly LocalizationService _localization;readonly User_Connection _connection;readonly RootGateway _gateway;
 readonly TextBlock _status;readonly ListView _entrances;readonly ProgressRing _busy;
 IReadOnlyList<JObject> _rows=Array.Empty<JObject>();Dictionary<int,string> _buildings=new();const double SearchHeight=36;
 readonly ComboBox _monthSelector;readonly TextBox _search;IReadOnlyList<JObject> _units=Array.Empty<JObject>();
 IReadOnlyList<JObject> _parties=Array.Empty<JObject>();
 IReadOnlyList<JObject> _invoiceHolders=Array.Empty<JObject>();string? _residentQuery;string? _selectedInvoiceUnitKey;int? _residentEntranceId;
 IReadOnlyList<JObject> _invoices=Array.Empty<JObject>();IReadOnlyList<JObject> _items=Array.Empty<JObject>();
 IReadOnlyList<JObject> _standardItemMaps=Array.Empty<JObject>();
 IReadOnlyList<JObject> _standardItems=Array.Empty<JObject>();
 IReadOnlyList<JObject> _expenseDocuments=Array.Empty<JObject>();
 DateTime _period=new(DateTime.Today.Year,DateTime.Today.Month,1);bool _updatingPeriod;bool _renderingRows;
 readonly Grid _details;readonly ColumnDefinition _panelColumn;double _panelWidth;bool _loading;string? _error;bool _monthReloadQueued;DateTime? _loadedPeriod;
 bool _issuing;bool _resolvingMissingDocuments;readonly Dictionary<string,JObject> _pendingIssues=new();
 public event Action<bool>? EntranceSelectionChanged;
 /// <summary>
 /// Finds the selected entrance and its units. If a billing unit key is selected and matching
 /// holders exist, it sums their issued invoices, or the draft amounts for their units when none
 /// are issued. Otherwise it shows the lowest and highest draft total per unit: per-unit totals
 /// 12.50, 12.50 and 18.00 give "12.50 – 18.00 MKD". A selected key with no matching holders falls
 /// through to the range. An InvalidOperationException from the draft calculation shows "—".
 /// </summary>
 public string SelectedInvoiceAmountText{get{var entrance=_rows.FirstOrDefault(row=>I(row,"id")==SelectedEntranceId);if(entrance is null)return "—";
  var units=_units.Where(unit=>I(unit,"object_id")==I(entrance,"object_id")&&I(unit,"entrance_id")==I(entrance,"id")).OrderBy(unit=>I(unit,"id")).ToList();
  if(units.Count==0)return "—";
  if(_selectedInvoiceUnitKey is not null){var unitIds=units.Select(unit=>I(unit,"id")).ToHashSet();
   var holders=InvoiceHoldersByUnit(entrance).Where(party=>BillingUnitKey(party)==_selectedInvoiceUnitKey&&unitIds.Contains(I(party,"unit_id"))).ToList();
   if(holders.Count>0){var invoices=UnitInvoices(entrance,holders);
   if(invoices.Count>0)return $"{invoices.Sum(InvoiceAmount):N2} MKD";
   var selectedUnits=holders.Select(party=>I(party,"unit_id")).ToHashSet();
   try{return $"{CalculateDraftLines(entrance,true).Sum(line=>line.UnitAmounts.Where(pair=>selectedUnits.Contains(pair.Key)).Sum(pair=>pair.Value)):N2} MKD";}
   catch(InvalidOperationException){return "—";}}}
  IReadOnlyList<DraftInvoiceLine> lines;try{lines=CalculateDraftLines(entrance,false);}catch(InvalidOperationException){return "—";}
  var totals=units.Select(unit=>lines.Sum(line=>line.UnitAmounts.GetValueOrDefault(I(unit,"id")))).ToList();
  var low=totals.Min();var high=totals.Max();return low==high?$"{low:N2} MKD":$"{low:N2} – {high:N2} MKD";}}
 /// <summary>
 /// Reports no selection while loading, so callers never see an entrance from the previous month's
 /// list.
 /// </summary>
 public int? SelectedEntranceId=>_loading?null:(_entrances.SelectedItem as ListViewItem)?.Tag as int?;
 /// <summary>
 /// The period is cut to the first of its month so it compares equal to _loadedPeriod. If the
 /// control is not loaded or a load is running, the request is only stored.
 /// </summary>
 internal void RequestSelection(int buildingId,int entranceId,DateTime period){_requestedSelection=(buildingId,entranceId);
  _period=new DateTime(period.Year,period.Month,1);if(IsLoaded&&!_loading)QueueMonthReload();}
 public int? SelectedBuildingId=>_rows.FirstOrDefault(row=>I(row,"id")==SelectedEntranceId)?.Value<int?>("object_id");
 public string SelectedEntranceAllocationMethod{get{var buildingId=SelectedBuildingId;var entranceId=SelectedEntranceId;
  return buildingId is null||entranceId is null?"per_unit":EntranceAllocationDefaults.Method(_allocationDefaults,(int)buildingId,(int)entranceId);}}
 /// <summary>
 /// Changes only the local settings list: any row with the same key is replaced, so each entrance
 /// keeps one method, and the rows are re-rendered.
 /// </summary>
 public void ApplySavedEntranceAllocation(int buildingId,int entranceId,string method){var key=EntranceAllocationDefaults.SettingKey(buildingId,entranceId);
  var rows=_allocationDefaults.Where(row=>S(row,"key0")!=key).ToList();
  rows.Add(new JObject{["section"]="velrimex.billing",["key0"]=key,["value"]=method});
  _allocationDefaults=rows;RenderRows();}
 /// <summary>
 /// Stores the TryEnqueue result in the flag, so a failed enqueue does not block later requests.
 /// The callback checks again and skips the load while the month drop-down is open or the period
 /// already matches.
 /// </summary>
 void QueueMonthReload(){if(_monthReloadQueued||_loading||_loadedPeriod==_period)return;
  _monthReloadQueued=DispatcherQueue.TryEnqueue(async()=>{_monthReloadQueued=false;
   if(IsLoaded&&!_monthSelector.IsDropDownOpen&&!_loading&&_loadedPeriod!=_period)await LoadAsync();});}
 /// <summary>
 /// _updatingPeriod stays true while this method adds and selects month items, and the finally
 /// block resets it even if the culture lookup throws.
 /// </summary>
 public void RefreshTexts(){_updatingPeriod=true;try{var culture=CultureInfo.GetCultureInfo(_localization.ServerLanguageCode);
  // The items are built only once: 84 months starting in January five years back, so in 2025 they
  // run from January 2020 to December 2026. Later calls only re-translate the existing items.
  if(_monthSelector.Items.Count==0)for(var offset=0;offset<84;offset++){var month=new DateTime(DateTime.Today.Year-5,1,1).AddMonths(offset);
   _monthSelector.Items.Add(new ComboBoxItem{Content=month.ToString("MMMM yyyy",culture),Tag=month});}
  foreach(var item in _monthSelector.Items.OfType<ComboBoxItem>()){if(item.Tag is not DateTime month)continue;
   var text=month.ToString("MMMM yyyy",culture);if(!Equals(item.Content,text))item.Content=text;
   if(month==_period&&_monthSelector.SelectedItem!=item)_monthSelector.SelectedItem=item;}}
 finally{_updatingPeriod=false;}
 _search.PlaceholderText=T("Пребарај влез или зграда","Search entrance or building");
 ToolTipService.SetToolTip(_monthSelector,T("Месец за фактурирање","Billing month"));
 // Priority is loading, then error, then no rows; otherwise the text is empty and the status is
 // collapsed.
 _status.Text=_loading?_localization.Translate("Се вчитува...","Loading..."):_error is not null?_localization.Translate("Не успеа вчитувањето: ","Loading failed: ")+_error:_rows.Count==0?_localization.Translate("Нема активни влезови.","No active entrances."):string.Empty;
 _status.Visibility=string.IsNullOrEmpty(_status.Text)?Visibility.Collapsed:Visibility.Visible;RenderRows();}
 string T(string mk,string en)=>_localization.Translate(mk,en);
 /// <summary>
 /// A missing or null field reads as 0, an empty string or 0m, so a row without an id matches other
 /// rows that also lack one.
 /// </summary>
 static int I(JObject row,string key)=>row.Value<int?>(key)??0;static string S(JObject row,string key)=>row.Value<string>(key)??string.Empty;
 static decimal D(JObject row,string key)=>row.Value<decimal?>(key)??0m;
 /// <summary>
 /// Any method string other than these three is shown as not configured.
 /// </summary>
 string AllocationLabel(string method)=>method switch
 {
  "ownership_share"=>T("по удел","by share"),
  "area_m2"=>T("по м²","by m²"),
  "per_unit"=>T("рамномерно","equally"),
  _=>T("не е зададено","not configured")
 };

 StackPanel Lines(string first,string second,string query="")
 {
  var panel=new StackPanel{Spacing=3,VerticalAlignment=VerticalAlignment.Center};
  panel.Children.Add(SearchText(first,query,14,false));
  panel.Children.Add(SearchText(second,query,12,true));
  ToolTipService.SetToolTip(panel,first+"\n"+second);
  return panel;
 }

 /// <summary>
 /// Splits the value into runs in the order the matches are returned: matched parts are orange and
 /// semibold, and the text between and after them stays plain.
 /// </summary>
 TextBlock SearchText(string value,string query,double fontSize,bool muted)
 {
  var text=new TextBlock{FontSize=fontSize,TextTrimming=TextTrimming.CharacterEllipsis,Foreground=ThemePalette.Brush(this,muted?"VelriMexMutedTextBrush":"VelriMexTextBrush")};
  var index=0;
  foreach(var match in VelriMexModuleView.FindSearchMatches(value,query))
  {
   if(match.Start>index)text.Inlines.Add(new Run{Text=value[index..match.Start]});
   text.Inlines.Add(new Run{Text=value.Substring(match.Start,match.Length),Foreground=new SolidColorBrush(Microsoft.UI.Colors.Orange),FontWeight=FontWeights.SemiBold});
   index=match.Start+match.Length;
  }
  if(index<value.Length)text.Inlines.Add(new Run{Text=value[index..]});
  return text;
 }

 void RenderRows()
 {
  // The selection is kept by entrance id. If that entrance is filtered out by the search, nothing
  // is selected after the rebuild.
  var selected=(_entrances.SelectedItem as ListViewItem)?.Tag;_renderingRows=true;_entrances.Items.Clear();
  var query=_search.Text.Trim();
  var columns=new List<ColumnDefinition>();
  var detailWidth=20d;
  foreach(var row in _rows)
  {
   var building=_buildings.GetValueOrDefault(row.Value<int>("object_id"),string.Empty);
   var entrance=row.Value<string>("name");
   var entranceText=T("Влез","Entrance")+" "+S(row,"code");
   var secondary=string.Join(" • ",new[]{building,entrance}.Where(value=>!string.IsNullOrWhiteSpace(value)));
   // A row is kept if the query matches either its "Entrance code" line or its building and name
   // line.
   if(query.Length>0&&!VelriMexModuleView.SearchMatches(entranceText,query)&&!VelriMexModuleView.SearchMatches(secondary,query))continue;
   var id=I(row,"id");var buildingId=I(row,"object_id");
   var units=_units.Where(unit=>I(unit,"entrance_id")==id).ToList();
   var unitIds=units.Select(unit=>I(unit,"id")).ToHashSet();
   // Parties are counted once per legacy resident (or per party when there is none). So r7 on two
   // units plus p15 counts as 2.
   var occupants=_parties.Where(party=>unitIds.Contains(I(party,"unit_id")))
    .Select(party=>I(party,"legacy_resident_id")>0?"r"+I(party,"legacy_resident_id"):"p"+I(party,"id")).Distinct().Count();
   var invoices=EntranceInvoices(row);
   var method=AllocationLabel(BrileTra.Services.EntranceAllocationDefaults.Method(_allocationDefaults,buildingId,id));
   var combined=EntranceCombinedAmount(row);
   var grid=new Grid{ColumnSpacing=12};
   grid.ColumnDefinitions.Add(new ColumnDefinition{Width=new GridLength(220)});
   var detailColumn=new ColumnDefinition();grid.ColumnDefinitions.Add(detailColumn);columns.Add(detailColumn);
   grid.Children.Add(Lines(entranceText,secondary,query));
   var amountText=combined.HasValue?combined.Value.ToString("N2",CultureInfo.CurrentCulture):"—";
   var detail=Lines($"#{occupants} - {method}",$"{T("док","docs")}: {invoices.Count}, {T("износ","amount")} {amountText}");
   Grid.SetColumn(detail,1);grid.Children.Add(detail);
   detail.Measure(new Size(double.PositiveInfinity,double.PositiveInfinity));
   // Every detail column gets the widest measured detail plus 20, at least 20, so the columns line
   // up across rows.
   detailWidth=Math.Max(detailWidth,Math.Ceiling(detail.DesiredSize.Width)+20);
   var item=new ListViewItem{Content=grid,Tag=row.Value<int>("id")};_entrances.Items.Add(item);
   if(Equals(item.Tag,selected))_entrances.SelectedItem=item;}
  foreach(var column in columns)column.Width=new GridLength(detailWidth);
  // The panel is the 220 name column, the detail width, 12 spacing and 28 more, at least 360. For
  // example, a 150 detail width gives 410.
  _panelWidth=Math.Max(360,220+detailWidth+12+28);UpdatePanelWidth();
  _renderingRows=false;
  RenderDetails();}
 /// <summary>
 /// An invoice must belong to the entrance's building. Invoices with a unit match on that unit.
 /// Invoices without one map client_id to units through the parties' legacy resident id and count
 /// only if those units all lie in this one entrance, so a resident across two entrances counts for
 /// neither.
 /// </summary>
 List<JObject> EntranceInvoices(JObject entrance)
 {
  var entranceId=I(entrance,"id");var buildingId=I(entrance,"object_id");
  var unitIds=_units.Where(unit=>I(unit,"object_id")==buildingId&&I(unit,"entrance_id")==entranceId).Select(unit=>I(unit,"id")).ToHashSet();
  return _invoices.Where(invoice=>{
   if(I(invoice,"subject_id")!=buildingId)return false;
   if(I(invoice,"unit_id")>0)return unitIds.Contains(I(invoice,"unit_id"));
   var residentId=I(invoice,"client_id");if(residentId<=0)return false;
   var residentUnits=_parties.Where(party=>I(party,"legacy_resident_id")==residentId).Select(party=>I(party,"unit_id")).ToHashSet();
   var entranceIds=_units.Where(unit=>I(unit,"object_id")==buildingId&&residentUnits.Contains(I(unit,"id")))
    .Select(unit=>I(unit,"entrance_id")).Distinct().ToList();
   return entranceIds.Count==1&&entranceIds[0]==entranceId;
  }).ToList();
 }
 /// <summary>
 /// Sums quantity times price_out over the items that share the invoice's uid, and uses
 /// total_amount only when the invoice has no items.
 /// </summary>
 decimal InvoiceAmount(JObject invoice)
 {
  var rows=_items.Where(item=>I(item,"uid")==I(invoice,"uid")).ToList();
  return rows.Count>0?rows.Sum(item=>D(item,"quantity")*D(item,"price_out")):D(invoice,"total_amount");
 }
}
