/*
 * Manages one-off expenses for a billing entrance: it finds which expense documents apply to an
 * entrance, creates and deletes them, and builds the item editors and lower panels that show
 * shared and personal items. Saving reads or builds a structured expense document, fills in
 * per-unit allocations, stores it as an invoice draft and, when the entrance has parseable issue
 * and due dates, also registers it as an incoming document. Deletion removes the document and the
 * drafts linked to it. OneOffItemLock serializes the shared-item lookup, deletion and
 * non-refreshing saves, and LoadAsync reloads the view after changes. Item editors return reader
 * delegates that validate the inputs and write them back into the same JObjects when the caller
 * runs them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;
public sealed partial class BillingView : UserControl {
 /// <summary>
 /// Returns the id of the single non-archived shared item with the fixed name, and creates it first
 /// if it is missing. The work runs under OneOffItemLock, so concurrent callers cannot both see
 /// zero rows and insert duplicates. After inserting a zero-price, zero-tax documented row it reads
 /// the row back, because the insert result is not used for the id. If no positive id can be read,
 /// it throws instead of returning 0.
 /// </summary>
 async Task<int> EnsureOneOffItemAsync(){await OneOffItemLock.WaitAsync();try{var rows=await _gateway.ReadRowsAsync(_connection,"common_invoice_items","name='Еднократни трошоци' and coalesce(archived,0)=0","id","1");if(rows.Count==0){await _gateway.InsertAsync(_connection,"common_invoice_items",new Dictionary<string,object?>{["name"]="Еднократни трошоци",["price"]=0m,["tax"]=0m,["archived"]=0,["is_documented"]=1});rows=await _gateway.ReadRowsAsync(_connection,"common_invoice_items","name='Еднократни трошоци' and coalesce(archived,0)=0","id","1");}var id=rows.FirstOrDefault()?.Value<int>("id")??0;if(id<=0)throw new InvalidOperationException(T("Заедничката ставка не е потврдена во базата.","The shared item could not be confirmed in the database."));return id;}finally{OneOffItemLock.Release();}}

 /// <summary>
 /// Returns the expense documents that count as one-off for this entrance. Documents tied to the
 /// entrance, either through entrance_id or through its included_entrance_ids list, take
 /// precedence. Building-wide documents (entrance_id 0) are used only when no tied ones exist. The
 /// result is lazy, so it is re-evaluated against _expenseDocuments each time it is enumerated.
 /// </summary>
 private IEnumerable<JObject> OneOffExpenses(JObject entrance){
  int entranceId=I(entrance,"id");
  var custom=_expenseDocuments.Where(d=>d.Value<string>("document_kind")=="expense"&&IsEntranceOneOff(entrance,d)&&(I(d,"entrance_id")==entranceId||JsonContains(d,"included_entrance_ids",entranceId)));
  if(custom.Any())return custom;
  // The fallback needs the entrance's resident status. For a "late" status, only building-wide
  // documents whose actual_charge reaches CondominiumInvoiceCalculator.LateFeeThreshold are kept.
  var data=ParseJsonObject(S(entrance,"condo_data_json"));
  var status=ResidentStatus(data);
  return _expenseDocuments.Where(d=>d.Value<string>("document_kind")=="expense"&&IsEntranceOneOff(entrance,d)&&I(d,"entrance_id")==0&&(status!="late"||D(d,"actual_charge")>=CondominiumInvoiceCalculator.LateFeeThreshold));
 }
 /// <summary>
 /// Re-reads one active expense row scoped to the entrance's object. It throws a user-facing
 /// "changed or deleted" error when the row is gone, so callers never work on a stale document.
 /// </summary>
 private async Task<JObject> ReadOneOffDocumentAsync(JObject entrance,int id)=>(await _gateway.ReadRowsAsync(_connection,"managed_object_incoming_documents",$"id={id} and object_id={I(entrance,"object_id")} and document_kind='expense' and status='active'","","1")).FirstOrDefault()??throw new InvalidOperationException(T("Трошокот е изменет или избришан. Освежете ја листата.","The expense was changed or deleted. Refresh the list."));
 /// <summary>
 /// Deletes an expense under OneOffItemLock. It re-reads the row first, then deletes it, then
 /// deletes any drafts with the same non-blank source_document_id. The entrance's own draft is
 /// deleted too when its source_document_id matches the document's source id, or the document's id
 /// when that is null. LoadAsync runs after the lock is released.
 /// </summary>
 private async Task DeleteOneOffExpenseAsync(JObject entrance,int id){await OneOffItemLock.WaitAsync();try{var document=await ReadOneOffDocumentAsync(entrance,id);await _gateway.ExecuteAsync(_connection,"DELETE FROM managed_object_incoming_documents WHERE id=@id and object_id=@object and document_kind='expense' and status='active'", new Dictionary<string,object?>{["id"]=id,["object"]=I(document,"object_id")} );if(document.Value<string>("source_document_id")is string source&&!string.IsNullOrWhiteSpace(source))await _gateway.ExecuteAsync(_connection,"DELETE FROM managed_object_invoice_drafts WHERE object_id=@object AND invoice='Влезна' AND source_document_id=@source", new Dictionary<string,object?>{["object"]=I(entrance,"object_id"),["source"]=source});if(S(entrance,"source_document_id")==(document.Value<string>("source_document_id")??S(document,"id")))await _gateway.ExecuteAsync(_connection,"DELETE FROM managed_object_invoice_drafts WHERE id=@draft AND object_id=@object", new Dictionary<string,object?>{["draft"]=I(entrance,"id"),["object"]=I(entrance,"object_id")});}finally{OneOffItemLock.Release();}await LoadAsync();}
 /// <summary>
 /// Builds the JSON to save from a row. It uses structured_json when present and otherwise a deep
 /// clone, so the row is not mutated, and it always copies id and version. A row without an items
 /// array gets one gross-priced item and is marked billing_legacy_expense. The tax percent is
 /// derived from net: a total of 1180 with tax 180 gives net 1000 and 18%, and a net of 0 or less
 /// gives 0%.
 /// </summary>
 private JObject ExpenseDocumentForSave(JObject source){var document=string.IsNullOrWhiteSpace(S(source,"structured_json"))?(JObject)source.DeepClone():JObject.Parse(S(source,"structured_json"));document["id"]=I(source,"id");document["version"]=I(source,"version");if(document["items"] is not JArray){document["billing_legacy_expense"]=true;decimal gross=D(source,"total_amount");decimal net=gross-D(source,"tax_amount");document["items"]=new JArray(new JObject{["name"]=S(source,"description").Length>0?S(source,"description"):T("Трошок","Expense"),["quantity"]=1,["unit_price"]=gross,["price_basis"]="gross",["tax_percent"]=net>0m?Math.Round(D(source,"tax_amount")/net*100m,2):0m,["allocations"]=new JArray()});}return document;}
 /// <summary>
 /// Saves a one-off expense draft for the entrance and period and returns the document id. Only
 /// when refreshAfterSave is false does it take OneOffItemLock and skip LoadAsync; the finally
 /// block releases the lock under the same condition.
 /// </summary>
 private async Task<int?> SaveOneOffExpenseDraftAsync(JObject entrance,DateTime period,int? documentId=null,int? personalUnitId=null,int? standardItemId=null,bool refreshAfterSave=true){
  if(!refreshAfterSave)await OneOffItemLock.WaitAsync();
  try{JObject entering=documentId is int editing?await ReadOneOffDocumentAsync(entrance,editing):ExpenseDocumentForSave(entrance);
   // An empty or missing item list is replaced by one placeholder item, so allocation and
   // registration always have at least one item to work on.
   JArray items=entering["items"]as JArray??new JArray();if(!items.Any()){items=new JArray {new JObject{["name"]=null,["quantity"]=1m,["unit_price"]=0m,["price_basis"]="gross",["tax_percent"]=0m,["allocations"]=new JArray()}};entering["items"]=items;}
   // Allocation targets are rows in the same object and entrance whose status is "owner" or
   // "resident".
   var residents=_rows.Where(r=>I(r,"object_id")==I(entrance,"object_id")&&ResidentStatus(ParseJsonObject(S(r,"condo_data_json")))is "owner"or"resident"&&I(r,"entrance_id")==I(entrance,"id")).ToList();
   // This is the net total over all items. Gross prices are divided by 1+VAT, and net prices are
   // multiplied and divided by it, which leaves quantity times price. For example, 2 × 118 gross
   // at 18% gives 236 / 1.18 = 200.00, with each item rounded to cents.
   decimal fixedTotal=items.OfType<JObject>().Sum(i=>decimal.Round((D(i,"quantity")*D(i,"unit_price")*(S(i,"price_basis")=="net"?1+(D(i,"tax_percent")/100m):1))/(1+(D(i,"tax_percent")/100m)),2));
   string currentPeriod=period.ToString("MM.yyyy");
   foreach(var item in items.OfType<JObject>()){
    var allocations=item["allocations"]as JArray ?? new JArray();
    // A personal unit gets an allocation of quantity × unit_price covering the whole calendar
    // month of period; period_to is the day before the next month's first day, so February in a
    // leap year ends on the 29th.
    if(personalUnitId is int personalId){allocations.Add(new JObject{["unit_id"]=personalId,["entrance_id"]=I(entrance,"id"),["period"]=currentPeriod,["amount"]=D(item,"quantity")*D(item,"unit_price"),["period_from"]=new DateTime(period.Year,period.Month,1),["period_to"]=new DateTime(period.Year,period.Month,1).AddMonths(1).AddDays(-1),["customized"]=true,["participation_numerator"]=D(item,"quantity"),["participation_denominator"]=Math.Max(1,D(item,"quantity"))});}
    if(allocations.Count==0){
     // An item whose name is exactly the current period in MM.yyyy gets one allocation of the
     // whole fixedTotal. It goes to the first resident's unit_id, or that row's id, or 0 when
     // there are no residents.
     if(DateTime.TryParseExact(S(item,"name"),"MM.yyyy",System.Globalization.CultureInfo.InvariantCulture,System.Globalization.DateTimeStyles.None,out var onlyPeriod)&&onlyPeriod.Year==period.Year&&onlyPeriod.Month==period.Month){
      allocations.Add(new JObject{["unit_id"]=residents.Select(r=>r.Value<int?>("unit_id")is int unitId?unitId:I(r,"id")).FirstOrDefault(),["entrance_id"]=I(entrance,"id"),["period"]=currentPeriod,["amount"]=fixedTotal,["period_from"]=new DateTime(onlyPeriod.Year,onlyPeriod.Month,1),["period_to"]=new DateTime(onlyPeriod.Year,onlyPeriod.Month,1).AddMonths(1).AddDays(-1)});
     } else if(residents.Count>0){
      // In every other case fixedTotal is split evenly, floored to cents, and the last resident
      // takes the remainder, so the shares add up exactly: 100.00 over 3 residents gives 33.33,
      // 33.33 and 34.34 − 0.99… that is, 33.33, 33.33 and 33.34. With no residents, nothing is
      // allocated.
      decimal baseAmount=decimal.Floor(fixedTotal/residents.Count*100m)/100m;
      for(int r=0;r<residents.Count;r++)allocations.Add(new JObject{["unit_id"]=residents[r].Value<int?>("unit_id")is int unitId?unitId:I(residents[r],"id"),["entrance_id"]=I(entrance,"id"),["period"]=currentPeriod,["amount"]=r<residents.Count-1?baseAmount:fixedTotal-baseAmount*(residents.Count-1)});
     }
    }
   }
   // The draft is saved with the whole modified document serialized as compact JSON.
   SaveResult saved=await _gateway.SaveManagedObjectInvoiceDraftAsync(_connection.LoginUser,I(entrance,"object_id"),"Входна","Фактура",entering.ToString(Formatting.None));
   // An edited document keeps its id. A new one takes the numeric RecordId returned by the save,
   // or null when the save returns no record id.
   int? id = documentId ?? (saved.RecordId is { Length:>0 } s?int.Parse(s):(int?)null);
   // The incoming document is registered only when both dates parse as dd.MM.yyyy; otherwise this
   // step is skipped without an error. When at most one one-off expense applies, the total is
   // recomputed per item with the net formula; otherwise fixedTotal is used. Items are mapped with
   // their VAT basis and allocations, and the currency is fixed to MKD.
   if(DateTime.TryParseExact(S(entrance,"issue_date"),"dd.MM.yyyy",System.Globalization.CultureInfo.InvariantCulture,System.Globalization.DateTimeStyles.None,out var issueDate)&&DateTime.TryParseExact(S(entrance,"due_date"),"dd.MM.yyyy",System.Globalization.CultureInfo.InvariantCulture,System.Globalization.DateTimeStyles.None,out var dueDate)){decimal totalExpense=OneOffExpenses(entrance).Count()<=1?items.OfType<JObject>().Sum(i=>decimal.Round((D(i,"quantity")*D(i,"unit_price")*(S(i,"price_basis")=="net"?1+(D(i,"tax_percent")/100m):1))/(1+(D(i,"tax_percent")/100m)),2)):fixedTotal;string sourceDocumentId=saved.RecordId is { Length:>0 } recordId?recordId:I(entrance,"source_document_id").ToString();var normalized=new BrileTra.NormalizedExpenseDocument{IsValid=true,IsValidCondominiumExpense=true,Items=items.OfType<JObject>().Select(i=>new BrileTra.IncomingDocumentItem(S(i,"name"),"ШТ",D(i,"quantity"),D(i,"unit_price"),"Входен Трошок",S(i,"price_basis")=="net"?BrileTra.CondominiumServiceBasis.NetPlusTax:BrileTra.CondominiumServiceBasis.GrossIncludesTax,D(i,"tax_percent"),Allocations: ((i["allocations"]as JArray)??new JArray()).OfType<JObject>().Select(a=>new BrileTra.IncomingPeriodAllocation(a.Value<int?>("unit_id")??0,a.Value<int?>("entrance_id")??0,S(a,"period"),a.Value<decimal?>("amount"),a.Value<DateTime?>("period_from"),a.Value<DateTime?>("period_to"))))).ToList(),Currency="MKD",File=S(entrance,"file_name"),OriginalText=S(entrance,"original_text"),FileType=Path.GetExtension(S(entrance,"file_name")),TextData=S(entrance,"source_text_preview"),Note=S(entrance,"notes"),OriginalTotalAmount=totalExpense,SourceDocumentId=sourceDocumentId,DocumentKind="expense"};_=await _gateway.RegisterIncomingDocumentAsync(_connection,I(entrance,"object_id"),normalized,issueDate,dueDate,DateTime.Now);}if(refreshAfterSave)await LoadAsync();return id;
  }finally{if(!refreshAfterSave)OneOffItemLock.Release();}
 }
 /// <summary>
 /// Depth-first search of the visual tree that returns the first FrameworkElement with the given
 /// Name, checking the root before its children, or null if none matches.
 /// </summary>
 private static FrameworkElement? FindExpenseDialogElement(DependencyObject root,string name){if(root is FrameworkElement f&&f.Name==name)return f;for(int i=0;i<VisualTreeHelper.GetChildrenCount(root);i++){var found=FindExpenseDialogElement(VisualTreeHelper.GetChild(root,i),name);if(found is not null)return found;}return null;}
 /// <summary>
 /// Adds one card per item, with inputs for description, quantity, price, VAT (0–100) and price
 /// basis (index 0 gross, 1 net). Nothing is written right away. Each card adds a reader that the
 /// caller runs later; the reader throws InvalidOperationException on a blank name, a NaN (empty)
 /// or out-of-range value, or a non-positive quantity, and otherwise writes the values into the
 /// item. Each allocation also gets an amount box labeled with its month and its entrance code, or
 /// "entire building" when entrance_id is 0. Its reader requires a positive amount and rounds it to
 /// cents, away from zero.
 /// </summary>
 private void AddExpenseItemEditors(StackPanel panel,JArray items,List<Action> readers){int n=0;foreach(var item in items.OfType<JObject>()){StackPanel card=new(){Spacing=8,Margin=new Thickness(0,8,0,0)};panel.Children.Add(card);card.Children.Add(DetailText($"{T("Ставка","Item")} {++n}",14,false));TextBox name=new(){Header=T("Опис на ставка","Item description"),Text=S(item,"name")};NumberBox quantity=new(){Header=T("Количина","Quantity"),Value=(double)D(item,"quantity"),Minimum=0,SpinButtonPlacementMode=NumberBoxSpinButtonPlacementMode.Hidden};NumberBox price=new(){Header=T("Единечна цена (MKD)","Unit price (MKD)"),Value=(double)D(item,"unit_price"),Minimum=0,SpinButtonPlacementMode=NumberBoxSpinButtonPlacementMode.Hidden};NumberBox vat=new(){Header=T("ДДВ (%)","VAT (%)"),Value=(double)D(item,"tax_percent"),Minimum=0,Maximum=100,SpinButtonPlacementMode=NumberBoxSpinButtonPlacementMode.Hidden};ComboBox basis=new(){Header=T("Цена","Price"),HorizontalAlignment=HorizontalAlignment.Stretch};basis.Items.Add(T("Со ДДВ","Including VAT"));basis.Items.Add(T("Без ДДВ","Excluding VAT"));basis.SelectedIndex=S(item,"price_basis")=="net"?1:0;foreach(FrameworkElement element in new FrameworkElement[]{name,quantity,price,vat,basis})card.Children.Add(element);readers.Add(()=>{if(string.IsNullOrWhiteSpace(name.Text)||!double.IsFinite(quantity.Value)||quantity.Value<=0||!double.IsFinite(price.Value)||price.Value<0||!double.IsFinite(vat.Value)||vat.Value<0||vat.Value>100)throw new InvalidOperationException(T("Проверете опис, количина, цена и ДДВ на ставките.","Check item descriptions, quantities, prices and VAT."));item["name"]=name.Text.Trim();item["quantity"]=(decimal)quantity.Value;item["unit_price"]=(decimal)price.Value;item["tax_percent"]=(decimal)vat.Value;item["price_basis"]=basis.SelectedIndex==1?"net":"gross";});foreach(JObject line in((item["allocations"]as JArray)??new JArray()).OfType<JObject>()){var start=line.Value<DateTime?>("period_from");string label=$"{start:MM.yyyy} • {(I(line,"entrance_id")!=0?T("Влез","Entrance")+" "+(_rows.FirstOrDefault(r=>I(r,"id")==I(line,"entrance_id"))is JObject e?S(e,"code"):I(line,"entrance_id").ToString()):T("Цела зграда","Entire building"))}";card.Children.Add(DetailText(label,13,true));var allocated=new NumberBox{Header=T("Износ за распределба (MKD)","Allocation amount (MKD)"),Value=(double)D(line,"amount"),Minimum=0,SpinButtonPlacementMode=NumberBoxSpinButtonPlacementMode.Hidden};card.Children.Add(allocated);readers.Add(()=>{if(!double.IsFinite(allocated.Value)||allocated.Value<=0)throw new InvalidOperationException(T("Распределениот износ мора да биде позитивен.","Allocation amount must be positive."));line["amount"]=Math.Round((decimal)allocated.Value,2,MidpointRounding.AwayFromZero);});}}}

 /// <summary>
 /// Collects allocations in this entrance's units that cover exactly the selected month.
 /// period_from must equal _period and period_to must be the day before _period plus one month.
 /// </summary>
 private IReadOnlyList<PersonalExpense> PersonalExpenses(JObject entrance){
// Documents with blank or malformed structured_json are skipped. A matching allocation on a
// document whose non-blank currency is not MKD (compared case-insensitively) throws instead of
// being skipped.
HashSet<int> entranceUnits=_units.Where(unit=>I(unit,"object_id")==I(entrance,"object_id")&&I(unit,"entrance_id")==I(entrance,"id")).Select(unit=>I(unit,"id")).ToHashSet();List<PersonalExpense> result=new();	foreach(var document in _expenseDocuments.Where(document=>I(document,"object_id")==I(entrance,"object_id"))){if(string.IsNullOrWhiteSpace(S(document,"structured_json")))continue;JObject structured;try{structured=JObject.Parse(S(document,"structured_json"));}catch(JsonReaderException){continue;}foreach(var item in(structured["items"]as JArray??new JArray()).OfType<JObject>())foreach(var allocation in(item["allocations"]as JArray??new JArray()).OfType<JObject>())if(entranceUnits.Contains(I(allocation,"unit_id"))&&allocation.Value<DateTime?>("period_from")?.Date==_period.Date&&allocation.Value<DateTime?>("period_to")?.Date==_period.AddMonths(1).AddDays(-1).Date){if(!string.IsNullOrWhiteSpace(S(document,"currency"))&&!S(document,"currency").Equals("MKD",StringComparison.OrdinalIgnoreCase))throw new InvalidOperationException(T("Личните ставки мора да бидат во MKD.","Personal items must be in MKD."));result.Add(new PersonalExpense(document,I(allocation,"unit_id"),S(item,"name"),D(allocation,"amount")));}}return result;}
 private FrameworkElement CreateBillingLowerPanels(JObject entrance,string? personKey)
 {
  // The view is split into two equal rows: the shared-items overview, or the resident's invoice
  // when a person is selected, on top, and the personal items panel below.
  Grid outer=new();outer.RowDefinitions.Add(new(){Height=new(1,GridUnitType.Star)});outer.RowDefinitions.Add(new(){Height=new(1,GridUnitType.Star)});FrameworkElement invoice=personKey is null?CreateSharedInvoiceOverview(entrance):CreateResidentInvoicePanel(entrance,personKey);outer.Children.Add(invoice);FrameworkElement personal=CreatePersonalItemsPanel(entrance,personKey);Grid.SetRow(personal,1);outer.Children.Add(personal);return outer;
 }
 /// <summary>
 /// Shows a fixed header row, a list of shared draft lines and a total bar. Each line shows the sum
 /// of its per-unit amounts as the entrance total and their average as the per-invoice amount. A
 /// non-interactive text block sits over the list in the same cell and is shown only when there are
 /// no lines or when CalculateDraftLines throws InvalidOperationException, in which case it shows
 /// that exception's message.
 /// </summary>
 private FrameworkElement CreateSharedInvoiceOverview(JObject entrance){Grid root=new();root.RowDefinitions.Add(new(){Height=GridLength.Auto});root.RowDefinitions.Add(new(){Height=new(1,GridUnitType.Star)});root.RowDefinitions.Add(new(){Height=GridLength.Auto});var title=DetailText(T("Заеднички ставки во фактурата","Shared invoice items"),16,false);title.FontWeight=Microsoft.UI.Text.FontWeights.SemiBold;title.Margin=new Thickness(12,10,12,8);root.Children.Add(title);Grid shared=new()	{Margin=new Thickness(12,0,12,12)};shared.RowDefinitions.Add(new(){Height=GridLength.Auto});shared.RowDefinitions.Add(new(){Height=new(1,GridUnitType.Star)});shared.Children.Add(new Border	{Padding=new Thickness(14,10,14,10),CornerRadius=new CornerRadius(8,8,0,0),Background=ThemePalette.Brush(this,"VelriMexSurfaceRaisedBrush"),BorderBrush=ThemePalette.Brush(this,"VelriMexBorderBrush"),BorderThickness=new Thickness(1),Child=SummaryRow(T("Ставка / документ","Item / document"),T("Вкупно за влезот (MKD)","Entrance total (MKD)"),T("По фактура (MKD)","Per invoice (MKD)"),true)});Style rowStyle=new(typeof(ListViewItem));rowStyle.Setters.Add(new Setter(Control.HorizontalContentAlignmentProperty,HorizontalAlignment.Stretch));rowStyle.Setters.Add(new Setter(Control.PaddingProperty,new Thickness(14,8,14,8)));ListView details=new ListView	{SelectionMode=ListViewSelectionMode.Single,ItemContainerStyle=rowStyle	};	Grid detailHost=new();	detailHost.Children.Add(details);	TextBlock empty=DetailText(string.Empty,13,true);	empty.Margin=new Thickness(24);	empty.HorizontalAlignment=HorizontalAlignment.Center;	empty.VerticalAlignment=VerticalAlignment.Center;	empty.TextAlignment=Microsoft.UI.Xaml.TextAlignment.Center;	empty.IsHitTestVisible=false;	empty.Visibility=Visibility.Collapsed;	detailHost.Children.Add(empty);	try	{		var lines=CalculateDraftLines(entrance,false);		foreach(var line in lines)		{			decimal perInvoice=line.UnitAmounts.Values.Average();			details.Items.Add(new ListViewItem			{				Content=SummaryRow(SharedItemName(line.Name,line.SourceDocument),				$"{line.UnitAmounts.Values.Sum():N2}",$"{perInvoice:N2}",false)			});		}		if(lines.Count==0){empty.Text=T("Нема заеднички ставки за овој месец.","No shared items for this month.");		empty.Visibility=Visibility.Visible;}	}	catch(InvalidOperationException exception)	{		empty.Text=exception.Message;		empty.Visibility=Visibility.Visible;	}	Border detailsBorder= new()	{		BorderBrush=ThemePalette.Brush(this,"VelriMexBorderBrush"),		BorderThickness=new Thickness(1,0,1,1),		CornerRadius=new CornerRadius(0,0,8,8),		Child=detailHost	};	Grid.SetRow(detailsBorder,1);	shared.Children.Add(detailsBorder);	Grid.SetRow(shared,1);root.Children.Add(shared);var totalText=DetailText(T("Вкупно по фактура","Total per invoice")+": "+SelectedInvoiceAmountText,14,false);totalText.TextAlignment=TextAlignment.Right;totalText.FontWeight=Microsoft.UI.Text.FontWeights.SemiBold;Border totalBar=new(){Padding=new Thickness(12,8,12,8),BorderBrush=ThemePalette.Brush(this,"VelriMexBorderBrush"),BorderThickness=new Thickness(0,1,0,0),Child=totalText};Grid.SetRow(totalBar,2);root.Children.Add(totalBar);return new Border{Background=ThemePalette.Brush(this,"VelriMexSurfaceBrush"),Child=root};}
}
