/*
 * Loads one month's billing data for all managed buildings, turns one entrance's data into draft
 * invoice lines, and derives the state and texts of the create-invoices command. LoadAsync fills
 * the shared fields (_units, _invoiceHolders, _standardItemMaps, _expenseDocuments and others).
 * CalculateDraftLines, CreateInvoicesErrorTextAsync and the Can… properties later read those
 * fields, so they reflect whatever the last finished load stored. A failed load leaves _error set
 * and _rows empty. After any load, a pending requested selection is applied to the entrance list
 * if it can be matched.
 */
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using root;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading.Tasks;
using TranslateX;
using Windows.ApplicationModel.DataTransfer;
using Windows.Foundation;
using Windows.Security.Cryptography;
using Windows.Storage;
using Windows.System;
using Windows.UI;
using Windows.UI.Text;


namespace BrileTra.Views
{
public sealed partial class BillingView:UserControl{
    /// <summary>
    /// The column never grows wider than the control. Before layout, while ActualWidth is still 0,
    /// the configured width is used as it is.
    /// </summary>
    void UpdatePanelWidth()=>_panelColumn.Width=new GridLength(ActualWidth>0?Math.Min(_panelWidth,ActualWidth):_panelWidth);
    private async Task LoadAsync()
    {
        // _loading stops a second load from starting while one is still awaiting. It is cleared in
        // finally, so a failed load does not block later ones.
        if(_loading)return;
        _loading=true;
        try
        {
            _monthSelector.IsEnabled=false;
            _error=null;_busy.IsActive=true;_busy.Visibility=Visibility.Visible;RefreshTexts();
            // from is the period's date and to is one month later. The filters below keep a dated
            // row when its validity starts before to and ends on or after from, that is, when it
            // overlaps the month.
            var from=_period.ToString("yyyy-MM-dd",CultureInfo.InvariantCulture);
            var to=_period.AddMonths(1).ToString("yyyy-MM-dd",CultureInfo.InvariantCulture);
            // The result rows are taken by position, so the order of these queries must match the
            // Rows(0)…Rows(10) indexes below. Settings rows are limited to the billing section and
            // to this month's standard-map keys (yyyyMM in the key). Cost lines must span exactly
            // the month, ending the day before to.
            var read=await _gateway.ReadTablesAsync(_connection,
                new TableReadQuery("managed_objects","(status is null or status <> 'archived')","name,id"),
                new TableReadQuery("managed_object_entrances","status='active'","sort_order,code,id"),
                new TableReadQuery("managed_object_units","status='active' and legal_part_kind='special'",""),
                new TableReadQuery("managed_object_unit_parties","status in ('active','archived') and role in ('owner','tenant') and (valid_from is null or valid_from<'"+to+"') and (valid_to is null or valid_to>='"+from+"')",""),
                new TableReadQuery("outgoing_invoices","coalesce(period_from,date)>='"+from+"' and coalesce(period_from,date)<'"+to+"' and coalesce(status,'') not in ('archived','cancelled')",""),
                new TableReadQuery("managed_object_unit_invoice_holders","status in ('active','archived') and (valid_from is null or valid_from<'"+to+"') and (valid_to is null or valid_to>='"+from+"')",""),
                new TableReadQuery("my_settings","section='velrimex.billing' and (key0 like 'velrimex.standard_item.%.amount_scope' or key0 like 'velrimex.building.%.allocation_method' or key0 like 'velrimex.building.%.entrance.%.month."+_period.ToString("yyyyMM")+".standard_map.%')",""),
                new TableReadQuery("common_invoice_items_map","","object_id,item_id,id"),
                new TableReadQuery("common_invoice_items","","name,id"),
                new TableReadQuery("managed_object_incoming_documents","document_kind='expense' and status='active' and coalesce(service_period_from,document_date)<'"+to+"' and coalesce(service_period_to,service_period_from,document_date)>='"+from+"'",""),
                new TableReadQuery("housing_cost_lines","status='active' and period_from='"+from+"' and period_to='"+_period.AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd")+"'",""));
            // Buildings are kept as id → name. Entrances of buildings not loaded here, such as
            // archived ones, are dropped from _rows below.
            var buildings=read.Rows(0);_buildings=buildings.ToDictionary(row=>row.Value<int>("id"),row=>row.Value<string>("name")??string.Empty);
            var entrances=read.Rows(1);_units=read.Rows(2);_parties=read.Rows(3);_invoices=read.Rows(4);_invoiceHolders=read.Rows(5);_allocationDefaults=read.Rows(6);_standardItemMaps=read.Rows(7);_standardItems=read.Rows(8);_expenseDocuments=read.Rows(9);
            var loadedDocumentIds=_expenseDocuments.Select(document=>I(document,"id")).ToHashSet();
            // Cost lines can point at expense documents whose dates fall outside the month, so the
            // query above did not load them. Those ids are fetched separately and appended; id 0
            // and ids already loaded are skipped.
            var missingDocumentIds=read.Rows(10).Select(line=>I(line,"document_id")).Distinct().Where(id=>id>0&&!loadedDocumentIds.Contains(id)).ToList();
            if(missingDocumentIds.Count>0)_expenseDocuments=_expenseDocuments.Concat(await _gateway.ReadRowsAsync(_connection,"managed_object_incoming_documents","id in ("+string.Join(',',missingDocumentIds)+") and document_kind='expense' and status='active'","","")).ToList();
            var invoiceIds=_invoices.Select(invoice=>I(invoice,"uid")).Distinct().Where(uid=>uid>0).ToList();
            // With no invoice uid the query is skipped, since "uid in ()" would have an empty
            // list.
            _items=invoiceIds.Count==0?Array.Empty<JObject>():await _gateway.ReadRowsAsync(_connection,"outgoing_invoice_items","uid in ("+string.Join(',',invoiceIds)+") and coalesce(archived,0)=0","","");
            // OrderBy is stable, so within one building the entrances keep the query's sort_order,
            // code, id order.
            _rows=entrances.Where(row=>_buildings.ContainsKey(row.Value<int>("object_id")))
                .OrderBy(row=>_buildings[row.Value<int>("object_id")],StringComparer.CurrentCultureIgnoreCase).ToList();
            // This is set only when every read succeeded.
            _loadedPeriod=_period;
        }
        catch(Exception exception){_error=exception.Message;_rows=Array.Empty<JObject>();}
        finally
        {
            _loading=false;_monthSelector.IsEnabled=true;_busy.IsActive=false;_busy.Visibility=Visibility.Collapsed;RefreshTexts();
            // A requested selection (building id, entrance id) is applied only when a list item
            // with that entrance id exists and the loaded rows show it belongs to that building.
            // Otherwise it stays pending for a later load.
            if(_requestedSelection is {} requested)
            {
                var item=_entrances.Items.OfType<ListViewItem>().FirstOrDefault(i=>i.Tag is int id&&id==requested.Item2&&_rows.Any(r=>I(r,"id")==id&&I(r,"object_id")==requested.Item1));
                if(item!=null){_entrances.SelectedItem=item;_requestedSelection=null;}
            }
        }
    }
    /// <summary>
    /// Without a document the name is returned unchanged. With one, the document's number and its
    /// total (two decimals, MKD) are appended.
    /// </summary>
    string SharedItemName(string name,JObject? document)=>document==null?name:$"{name} • {T("Док","Doc")}: {S(document,"document_number")} • {T("Износ","Amount")}: {D(document,"total_amount"):N2} MKD";
    /// <summary>
    /// Builds one line per expense, each holding an amount per unit id; personal lines are flagged
    /// true. Throws when the entrance has no active special units or the share basis is incomplete.
    /// Passing includePersonal as false leaves out the personal items and their rounding line.
    /// </summary>
    IReadOnlyList<DraftInvoiceLine> CalculateDraftLines(JObject entrance,bool includePersonal=true)
    {
        var units=_units.Where(unit=>I(unit,"entrance_id")==I(entrance,"id")&&I(unit,"object_id")==I(entrance,"object_id")).OrderBy(unit=>I(unit,"id")).ToList();
        if(units.Count==0)throw new InvalidOperationException(T("Нема активни станови во влезот.","No active units in this entrance."));
        var byShare=BrileTra.Services.EntranceAllocationDefaults.Method(_allocationDefaults,I(entrance,"object_id"),I(entrance,"id"))=="ownership_share";
        // When the method is ownership_share but no unit has a positive share, the area in m² is
        // used as the basis instead.
        var useArea=byShare&&units.All(unit=>D(unit,"ownership_share")<=0m);
        // The basis must be positive for every unit, not just in total. A single zero would leave
        // that unit out of the split without any error. Equal parts need no basis.
        if(byShare&&units.Any(unit=>useArea?D(unit,"area_m2")<=0m:D(unit,"ownership_share")<=0m))throw new InvalidOperationException(T("Недостига удел или површина за распределба на трошоците.","Share or area is missing for allocating expenses."));
        var denominator=units.Sum(unit=>useArea?D(unit,"area_m2"):D(unit,"ownership_share"));
        var result=new List<DraftInvoiceLine>();
        // Each expense is split by the entrance's method: by share (or area) or one part per unit.
        var split=new ExpenseSplit{view=this,entrance=entrance,units=units,result=result,byShare=byShare,denominator=byShare?denominator:units.Count,weightOf=unit=>byShare?(useArea?D(unit,"area_m2"):D(unit,"ownership_share")):1m};
        void Add(string name,decimal amount,JObject? sourceDocument,bool perUnit)=>split.AddExpense(name,amount,sourceDocument,perUnit);
        // Only maps of the entrance's building that are enabled for this entrance become lines.
        // The item name comes from common_invoice_items, then from the map, then from a fallback.
        foreach(var map in _standardItemMaps.Where(map=>I(map,"object_id")==I(entrance,"object_id")&&StandardEnabled(entrance,map)))
        {
            var item=_standardItems.FirstOrDefault(source=>I(source,"id")==I(map,"item_id"));
            var name=item==null?S(map,"name"):S(item,"name");
            if(string.IsNullOrWhiteSpace(name))name=T("Стандардна ставка","Standard item");
            // A required document is attached only when exactly one matches. With none or several,
            // the line is still added without a source, and the tooltip below reports it as
            // missing. The per-unit scope applies only to items that need no document.
            var documents=StandardRequiresDocument(map)?StandardDocuments(entrance,map):Array.Empty<JObject>();
            Add(name,StandardMonthAmount(entrance,map),
                documents.Length==1?documents[0]:null,
                !StandardRequiresDocument(map)&&StandardItemAmountScope.PerUnit(_allocationDefaults,I(map,"item_id")));
        }
        foreach(var document in OneOffExpenses(entrance))
        {
            // A blank currency is accepted. Any currency other than MKD stops the whole
            // calculation.
            if(S(document,"currency").Trim() is { Length: > 0 } currency&&!currency.Equals("MKD",StringComparison.OrdinalIgnoreCase))throw new InvalidOperationException(T("Нацрт-пресметката бара трошоци во MKD.","Draft calculation requires expenses in MKD."));
            var name=S(document,"description");
            if(string.IsNullOrWhiteSpace(name))name=T("Еднократен трошок","One-off expense");
            // The loaded expense document is preferred as the source. The expense row itself is
            // used when no loaded document has the same id.
            var source=_expenseDocuments.FirstOrDefault(candidate=>I(candidate,"id") == I(document,"id"));
            Add(name,D(document,"total_amount"),source??document,false);
        }
        // What rounds each unit's total so far up to a whole denar: 12.30 gives 0.70, a whole
        // total 0.
        var displayed=units.ToDictionary(unit=>I(unit,"id"),split.CeilingGap);
        // The rounding line is computed before personal items are added, so it covers only shared
        // expenses. It is added only when some unit needs rounding.
        if(displayed.Values.Any(amount=>amount>0))result.Add(new(T("Заокружување на цел денар нагоре","Round up to a whole denar"),displayed,false));
        if(includePersonal){foreach(var expense in PersonalExpenses(entrance))result.Add(new(expense.Name,units.ToDictionary(unit=>I(unit,"id"),unit=>I(unit,"id")==expense.UnitId?expense.Amount:0m),true));
            // Personal items use each unit's own missing_to_whole value as their rounding rather
            // than a computed gap.
            var personalRows=units.ToDictionary(unit=>I(unit,"id"),unit=>D(unit,"missing_to_whole"));
            if(personalRows.Values.Any(amount=>amount>0))result.Add(new(T("Заокружување на личните ставки","Personal items rounding"),personalRows,true));}
        return result;
    }
    /// <summary>
    /// Filled by CreateInvoicesErrorTextAsync and reset to empty at the start of each call.
    /// </summary>
    public IReadOnlyList<MissingRequirement> MissingRequirements{get;private set;}=Array.Empty<MissingRequirement>();
    /// <summary>
    /// Always returns the exception message unchanged. Its work is the side effect of refilling
    /// MissingRequirements from the readiness service, plus a local holder check. Any failure there
    /// is swallowed and leaves the list empty.
    /// </summary>
    public async Task<string> CreateInvoicesErrorTextAsync(Exception exception)
    {
        var text=exception.Message;
        MissingRequirements=Array.Empty<MissingRequirement>();
        // With no building selected, no requirements are listed.
        if(SelectedBuildingId is not{} buildingId)return text;
        try
        {
            var readiness=await _gateway.HousingAsync(_connection,"readiness",buildingId);
            var periodEnd=_period.AddMonths(1).AddDays(-1);
            // A unit of the selected entrance counts as covered only by an active holder with a
            // positive share fraction whose validity overlaps the month. A missing date is treated
            // as open-ended.
            var missingHolderUnit=_units.FirstOrDefault(unit=>I(unit,"entrance_id")==SelectedEntranceId&&!_invoiceHolders.Any(holder=>I(holder,"object_id")==I(unit,"object_id")&&I(holder,"entrance_id")==I(unit,"entrance_id")&&I(holder,"unit_id")==I(unit,"id")&&holder.Value<string>("status")=="active"&&D(holder,"share_numerator")>0&&D(holder,"share_denominator")>0&&(((holder["valid_from"] as JValue)?.Value as DateTime?)??DateTime.MinValue)<=periodEnd&&(((holder["valid_to"] as JValue)?.Value as DateTime?)??DateTime.MaxValue)>=_period));
            // A check counts only when it is a billing requirement and ready is not true, so a
            // missing ready flag counts as not ready. An object id that is 0 or absent falls back
            // to the selected building, and entrance and unit ids of 0 become null. Blank labels
            // are dropped, and Distinct removes duplicates by MissingRequirement's equality.
            var issues=((readiness["checks"] as JArray)??[]).OfType<JObject>()
                .Where(check=>check.Value<bool?>("billing_requirement")==true&&check.Value<bool?>("ready")!=true)
                .Select(check=>{var actionId=check.Value<string>("action_id")??string.Empty;var identifier=TryId(check["action_object_id"])??buildingId;var actionEntrance=TryId(check["action_entrance_id"]);var actionUnit=TryId(check["action_unit_id"]);var actionMonth=check.Value<DateTime?>("action_month");return new MissingRequirement(actionId,HousingReadinessNavigation.Label(check,_localization),identifier==0?buildingId:identifier,actionMonth,actionEntrance==0?null:actionEntrance,actionUnit==0?null:actionUnit);})
                .Where(issue=>!string.IsNullOrWhiteSpace(issue.Label))
                .Distinct()
                .ToList();
            // The holder gap is added locally only when the readiness service has not already
            // reported a holders issue ("holders" or "invoice_holders"). This avoids listing it twice.
            if(missingHolderUnit!=null&&issues.All(issue=>issue.Code is not("holders" or "invoice_holders")))issues.Add(new("holders",T("Избери носител на фактура за месецот","Select an invoice holder for the month"),buildingId,_period,SelectedEntranceId,I(missingHolderUnit,"id")));
            // Assigned last, so a failure earlier keeps the empty list set above.
            MissingRequirements=issues;
        }
        catch{}
        return text;
    }
    /// <summary>
    /// False when no entrance is selected or its row is not among the loaded rows.
    /// </summary>
    bool SelectedEntranceMissingDocuments=>_rows.FirstOrDefault(row=>I(row,"id")==SelectedEntranceId) is JObject entrance&&MissingRequiredStandardDocuments(entrance);
    /// <summary>
    /// CanCreateInvoices and CanResolveMissingDocuments share every condition except the
    /// missing-document one, so at most one of them is true.
    /// </summary>
    public bool CanCreateInvoices=>!_loading&&!_issuing&&!_resolvingMissingDocuments&&SelectedEntranceId.HasValue&&!SelectedEntranceMissingDocuments;
    public bool CanResolveMissingDocuments=>!_loading&&!_issuing&&!_resolvingMissingDocuments&&SelectedEntranceId.HasValue&&SelectedEntranceMissingDocuments;
    /// <summary>
    /// Issuing takes priority over a missing document. Otherwise the text is the month name,
    /// formatted in the server language's culture.
    /// </summary>
    public string CreateInvoicesStatusText=>_issuing?T("Се креираат…","Creating…"):SelectedEntranceMissingDocuments?T("Недостига документ","Document missing"):_period.ToString("MMMM yyyy",CultureInfo.GetCultureInfo(_localization.ServerLanguageCode));
    public string CreateInvoicesToolTipText
    {
        get
        {
            if(_rows.FirstOrDefault(row=>I(row,"id")==SelectedEntranceId) is not JObject entrance)return T("Креирај фактури","Create invoices");
            // Lists each enabled, document-bound standard item of the selected entrance whose
            // document count is not exactly one. This is the same rule that decides whether
            // CalculateDraftLines attaches a source. Names are resolved as they are there, then
            // deduplicated.
            var missing=_standardItemMaps.Where(map=>I(map,"object_id")==I(entrance,"object_id")&&StandardEnabled(entrance,map)&&StandardRequiresDocument(map)&&StandardDocuments(entrance,map).Length!=1).Select(map=>{var item=_standardItems.FirstOrDefault(item=>I(item,"id") == I(map,"item_id"));var name=item==null?S(map,"name"):S(item,"name");return string.IsNullOrWhiteSpace(name)?T("Стандардна ставка","Standard item"):name;}).Distinct().ToList();
            var period=_period.ToString("MMMM yyyy",CultureInfo.GetCultureInfo(_localization.ServerLanguageCode));
            // With nothing missing, the tooltip has three lines: the label, the status text and
            // the rules. Otherwise it names the month and lists the missing items as bullets.
            return missing.Count<=0?T("Креирај фактури","Create invoices")+"\n"+CreateInvoicesStatusText+"\n"+T("Задолжителни се одделните фондовски сметки и важечкиот носител. Другите недостатоци остануваат за корекција. Ако нема внесен рок, доспевањето е на датумот на издавање.","Separate fund accounts and a valid invoice holder are required. Other deficiencies remain for correction. Without an entered payment term, payment is due on the issue date."):T("Недостига документ за","Document missing for")+" "+period+":\n"+"• "+string.Join("\n• ",missing);
        }
    }
}
}
