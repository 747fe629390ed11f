/*
 * Renders the housing record editor into the body panel, saves records and settings through the
 * gateway, and drives billing preview, issuing and statement output. RenderRecord rebuilds every
 * control from the shared `_record` JObject, and the button handlers call Read() before they
 * change `_record` and rebuild. Settings are saved and then checked by reading them back from the
 * server. Billing uses two steps: a preview creates a preview hash and a request id, and issuing
 * sends both. Any change to the billing inputs clears the preview and disables the issue button
 * until a new preview is made.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Documents;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
using WinRT.Interop;
namespace BrileTra.Views;

public sealed partial class HousingWorkspaceView : UserControl
{
    /// <summary>
    /// Rebuilds the whole editor for the current `_record`. It shows the fields every kind shares,
    /// then the fields for its kind, then the note and the action buttons. The readers and
    /// correction-field lists are cleared first, so closures from the previous render do not write
    /// into the record.
    /// </summary>
    private void RenderRecord()
    {
        // Only the child at index 1 is removed; the first child of `_body` stays, and the new
        // editor is expected to take its place.
        if (_body.Children.Count > 1) _body.Children.RemoveAt(1);
        _readers.Clear(); _correctionFields.Clear(); _contextCorrectionFields.Clear();
        var p = ScrollEditor();
        // First() throws if the record's kind is not among RecordKinds(), so each stored kind must
        // have an entry there.
        var kind = RecordKinds().First(x => x.Key == S(_record,"kind"));
        Heading(p, kind.Mk, kind.En);
        Text(p,_record,"number","Број","Number");Text(p,_record,"title","Наслов","Title");DateBox(p,_record,"date","Датум","Date");
        Text(p,_record,"document_reference","Потпишан документ / доказ","Signed document / evidence",true);
        Text(p,_record,"legal_basis","Правна основа / член / клаузула","Legal grounds / article / clause",true);
        // A record can only supersede a finalized record of the same kind, so an amendment or next
        // stage always points at confirmed data.
        Lookup(p,_record,"supersedes_id","Оригинален запис за анекс / следна фаза","Original record for amendment / next stage","housing_records",x=>S(x,"status")=="final"&&S(x,"kind")==kind.Key,"id");
        Text(p,_record,"change_reason","Причина за анекс / следна фаза","Amendment / next-stage reason");
        // Re-rendering after Attach makes the new attachment appear in the name list below.
        Button(p,"Прикачи доказ","Attach evidence",async()=>{Read();await Attach(_record);RenderRecord();});
        Detail(p,string.Join(", ",A(_record,"attachments").Select(x=>S(x,"name"))));
        switch(kind.Key)
        {
            case "maintenance_plan":
                DateBox(p,_record,"start_date","План од","Plan from");DateBox(p,_record,"end_date","План до","Plan to");Decision(p);
                // The measures are copied with ToList so the remove handlers below can change the
                // live array while this loop's data stays fixed. Each handler captures its own `m`
                // and removes that exact token.
                foreach(var m in A(_record,"measures").OfType<JObject>().ToList())
                {
                    var b=new StackPanel{Spacing=6,Margin=new(12)};p.Children.Add(b);
                    Text(b,m,"name","Мерка / работа","Measure / work");DateBox(b,m,"due_date","Рок","Due date");Number(b,m,"budget","Проценети средства","Estimated funds");
                    Codes(b,m,"fund_kind","Извор на финансирање","Funding source",("regular","Редовен фонд","Regular fund"),("reserve","Резервен фонд","Reserve fund"));
                    Text(b,m,"responsible","Одговорно лице / изведувач","Responsible person / contractor");
                    Codes(b,m,"status","Реализација","Progress",("planned","Планирано","Planned"),("in_progress","Во тек","In progress"),("completed","Извршено","Completed"));
                    Text(b,m,"completion_reference","Доказ за извршување","Completion evidence");Button(b,"Отстрани мерка","Remove measure",()=>{Read();A(_record,"measures").Remove(m);RenderRecord();return Task.CompletedTask;});
                }
                // A new measure starts as planned, paid from the reserve fund, and due on the
                // plan's end date. If the plan has no end date yet, that token may be null.
                Button(p,"Додај мерка","Add measure",()=>{Read();A(_record,"measures").Add(new JObject{["fund_kind"]="reserve",["status"]="planned",["due_date"]=_record["end_date"]});RenderRecord();return Task.CompletedTask;});
                break;
            case "offer":
                Lookup(p,_record,"supplier_id","Добавувач","Supplier","managed_object_suppliers",null,"id");Number(p,_record,"amount","Понуден износ","Offered amount");
                DateBox(p,_record,"valid_until","Важи до","Valid until");Text(p,_record,"services","Опис и спецификација","Description and specification",true);break;
            case "supplier_contract":
                Lookup(p,_record,"supplier_id","Добавувач / изведувач","Supplier / contractor","managed_object_suppliers",null,"id");
                DateBox(p,_record,"start_date","Почеток","Start");DateBox(p,_record,"end_date","Крај","End");
                Text(p,_record,"services","Работи / услуги / динамика","Works / services / schedule",true);Text(p,_record,"selection_reason","Споредба и критериум за избор","Comparison and selection criteria",true);
                Lookup(p,_record,"management_contract_id","Договор за управување","Management contract","managed_object_governance",x=>S(x,"kind")=="management_contract"&&S(x,"status")=="final","id");
                // Per the label, 0 means the contract sets no minimum number of bidders.
                Number(p,_record,"required_offer_count","Договорен број понудувачи (0 = нема договорен услов)","Contractual bidder count (0 = no contractual requirement)");
                Text(p,_record,"offer_clause","Клаузула за прибирање понуди","Tender clause");
                Text(p,_record,"joint_selection_reference","Доказ за заеднички избор со претставниците","Joint selection evidence with owner representatives");
                Text(p,_record,"guarantee","Гаранција / рок / услови","Warranty / duration / terms",true);Decision(p);
                Heading(p,"Поврзани понуди","Linked offers");var ids=new List<CheckBox>();
                // Only finalized offer records are listed. Each checkbox label comes from the
                // record's parsed `body_json`.
                foreach(var r in Rows("housing_records").Where(x=>S(x,"kind")=="offer"&&S(x,"status")=="final"))
                {
                    // A box starts checked when its record id already appears in `offer_ids`.
                    int id=I(r,"id");var c=new CheckBox{Content=Label(JObject.Parse(S(r,"body_json"))),Tag=id,IsChecked=A(_record,"offer_ids").Any(x=>x.Value<int>()==id)};p.Children.Add(c);ids.Add(c);
                }
                // On Read, this reader replaces `offer_ids` with only the checked ids. For
                // example, if offers 3, 5 and 7 are shown and only 3 and 7 are checked, the result
                // is [3,7], and 5 is dropped even if it was linked before.
                _readers.Add(()=>_record["offer_ids"]=new JArray(ids.Where(x=>x.IsChecked==true).Select(x=>(int)x.Tag)));
                break;
            case "insurance":
                Text(p,_record,"insurer","Осигурител","Insurer");DateBox(p,_record,"start_date","Покритие од","Coverage from");DateBox(p,_record,"end_date","Покритие до","Coverage to");
                Text(p,_record,"coverage","Ризици / осигурени делови / сума","Risks / insured parts / amount",true);Number(p,_record,"premium","Премија","Premium");
                break;
            case "collection":
                Number(p,_record,"notice_fee","Дополнителен надоместок за опомена (мора да е 0)","Additional notice fee (must be 0)");
                Lookup(p,_record,"unit_id","Посебен дел","Special unit","managed_object_units",x=>S(x,"legal_part_kind")=="special","id");
                // Unpaid invoices are picked from issued snapshots and stored by `invoice_uid`,
                // not by numeric id.
                Lookup(p,_record,"invoice_uid","Неплатена фактура","Unpaid invoice","snapshots",x=>S(x,"status")=="issued","invoice_uid");
                Codes(p,_record,"fund_kind","Вид на долг","Debt category",("regular","Редовни надоместоци","Regular charges"),("reserve","Резервен фонд","Reserve fund"));
                DateBox(p,_record,"notice_date","Датум на писмена опомена","Written demand date");
                DateBox(p,_record,"notice_received_date","Датум на прием на повикот","Demand receipt date");
                Text(p,_record,"notice_reference","Доказ за доставена опомена","Demand delivery evidence");
                Text(p,_record,"electronic_notice_reference","Доказ за електронска опомена","Electronic demand evidence");
                // The stages follow the collection path: written demand, then notary procedure,
                // then inspector notification.
                Codes(p,_record,"stage","Фаза","Stage",("notice","Писмена опомена","Written demand"),("notary","Нотарска постапка","Notary procedure"),("inspector","Известен инспектор","Inspector notified"));
                Text(p,_record,"notary_reference","Нотарски предмет / доказ","Notary case / evidence");
                Text(p,_record,"inspector_reference","Известување до инспектор / доказ","Inspector notice / evidence");
                break;
            case "ownership_transfer":
                Lookup(p,_record,"unit_id","Посебен дел","Special unit","managed_object_units",x=>S(x,"legal_part_kind")=="special","id");
                Number(p,_record,"old_owner_id","ID на стар сопственик","Former owner ID");Number(p,_record,"new_owner_id","ID на нов сопственик","New owner ID");
                Text(p,_record,"debt_certificate_reference","Потврда за неплатени обврски","Unpaid obligations certificate");Check(p,_record,"joint_liability_consent","Писмена согласност за преземање стари обврски","Written consent to assume prior obligations");
                Text(p,_record,"consent_reference","Писмена изјава / доказ","Written declaration / evidence");break;
            case "municipal_submission":
                Text(p,_record,"authority","Општина / РКД / надлежен орган","Municipality / RKD / authority");Text(p,_record,"delivery_reference","Доказ за доставување / прием / архивски број","Delivery / receipt evidence / archive number");Text(p,_record,"submitted_changes","Доставени записи и промени","Submitted records and changes",true);break;
            case "data_access":
                Text(p,_record,"requester","Барател / овластено лице","Requester / authorized person");Text(p,_record,"purpose","Намена / опфат / обработени записи","Purpose / scope / records processed",true);
                DateBox(p,_record,"retention_until","Чување на доказот до","Evidence retained until");break;
            case "financial_report":
                Codes(p,_record,"report_kind","Вид на извештај","Report kind",("monthly","Месечен","Monthly"),("annual","Годишен","Annual"),("final","Завршен / примопредавање","Final / handover"));
                DateBox(p,_record,"start_date","Период од","Period from");DateBox(p,_record,"end_date","Период до","Period to");
                Text(p,_record,"handover_reference","Прием / примопредавање / доставување","Receipt / handover / delivery");DateBox(p,_record,"handover_date","Датум на примопредавање","Handover date");
                Text(p,_record,"successor","Нов управител / заедница / претставник","Successor manager / community / representative");Text(p,_record,"fund_transfer_reference","Доказ за пренос на средствата","Fund transfer evidence");
                break;
        }
        Text(p,_record,"note","Забелешка","Note",true);
        var a=new StackPanel{Orientation=Orientation.Horizontal,Spacing=8};
        // One save button per target status: draft, final or archived. Each posts the same record
        // and changes only its status.
        foreach(var(s,h,e)in new[]{("draft","Зачувај нацрт","Save draft"),("final","Потврди со докази","Finalize with evidence"),("archived","Архивирај нацрт","Archive draft")})
        {
            // The server's returned record replaces `_record`, so the assigned id and version are
            // used from then on. If the call throws, `_record` keeps the new status locally but is
            // not replaced. The workspace is reloaded before re-rendering so lookups show the
            // saved state.
            var status=s;Button(a,h,e,async()=>{Read();_record["status"]=status;_record=await _gateway.HousingAsync(_connection,"save_record",_building.ID,new JObject{["record"]=_record});DataSaved?.Invoke();_workspace=await _gateway.HousingAsync(_connection,"workspace",_building.ID);RenderRecord();_status.Text=T("Записот и историјата се зачувани.","Record and history saved.");});
        }
        // Starts an amendment in memory only. It deep-clones the record (attachments included),
        // links it to the original id, resets id and version to 0, and clears the reason. Nothing
        // is saved until one of the save buttons is used.
        Button(a,"Нов анекс / следна фаза","New amendment / next stage",()=>{Read();int origin=I(_record,"id");_record=(JObject)_record.DeepClone();_record["supersedes_id"]=origin;_record["id"]=0;_record["version"]=0;_record["status"]="draft";_record["change_reason"]="";RenderRecord();return Task.CompletedTask;});
        p.Children.Add(a);ArrangeWorkspaceEditors();
    }
    /// <summary>
    /// Offers only finalized decision records from governance for linking.
    /// </summary>
    private void Decision(StackPanel p)=>Lookup(p,_record,"decision_id","Поврзана потврдена одлука","Linked final decision","managed_object_governance",x=>S(x,"kind")=="decision"&&S(x,"status")=="final","id");
    /// <summary>
    /// Saves in two phases. First it saves with `allow_incomplete`, so unfinished settings still
    /// persist as a draft. Then it reloads the data and compares it with the server's reply. A
    /// failure in the first phase leaves the local draft untouched; once that phase succeeds, the
    /// draft and the section are already replaced before verification runs.
    /// </summary>
    private async Task SaveSettingsAsync(JObject settings)
    {
        JObject saved;
        try{Read();saved=await _gateway.HousingAsync(_connection,"save_settings",_building.ID,new JObject{["settings"]=settings.DeepClone(),["allow_incomplete"]=true});}
        catch(Exception ex){await SettingsSaveMessage(T("Зачувувањето не е потврдено","Save not confirmed"),ex.Message);return;}
        // The server's copy becomes the local draft, so values the server normalized or added show
        // up at once.
        DataSaved?.Invoke();_settingsDraft=(JObject)saved.DeepClone();StoreSettingsDraft(_settingsDraft);BuildSection();
        try
        {
            // Verification reads the first `housing_settings` row after a full Load and parses its
            // `body_json`.
            await Load();var verified=Rows("housing_settings").FirstOrDefault();var verifiedJson=verified==null?null:JObject.Parse(S(verified,"body_json"));
            // Only the version and the issuer tax number are compared. A mismatch is thrown so the
            // catch below reports it as a failed read-back.
            if(I(verifiedJson,"version")!=I(saved,"version")||S(verifiedJson,"issuer_tax_number")!=S(saved,"issuer_tax_number")) throw new InvalidOperationException(T("Подесувањата се променети по зачувувањето. Освежете и проверете ги податоците.","Settings changed after saving. Refresh and check the data."));
        }
        catch(Exception ex){await SettingsSaveMessage(T("Серверот го потврди зачувувањето","Server confirmed the save"),T("Не успеа потврдата со повторно читање. Не зачувувајте повторно пред освежување.","Read-back verification failed. Refresh before saving again.")+"\n\n"+ex.Message);return;}
        // Draft state is taken from the server's `configuration_status`, not from local checks.
        // The server's `validation_message` then lists what is still required.
        bool draft=S(saved,"configuration_status")=="draft";
        string message=draft?T("Внесените податоци се зачувани како нацрт и ќе останат при повторно отворање. Фактурирањето останува блокирано до дополнување на подесувањата.","Your entries were saved as a draft and will remain when reopened. Billing stays blocked until the settings are complete.")+"\n\n"+T("За дополнување: ","Still required: ")+S(saved,"validation_message"):T("Подесувањата се зачувани и потврдени со повторно читање од серверот.","Settings saved and verified by reading them back from the server.");
        _status.Text=draft?T("Зачуван нацрт — потребно е дополнување.","Draft saved — completion required."):T("Подесувањата се зачувани.","Settings saved.");
        await SettingsSaveMessage(draft?T("Нацртот е зачуван","Draft saved"):T("Подесувањата се зачувани","Settings saved"),message);
    }
    /// <summary>
    /// The message sits in a width-limited scroll viewer with selectable text, so long server
    /// errors stay readable and can be copied.
    /// </summary>
    private async Task SettingsSaveMessage(string title,string message){var d=new ContentDialog{XamlRoot=XamlRoot,Title=title,Content=new ScrollViewer{MaxWidth=680,Content=new TextBlock{Text=message,TextWrapping=TextWrapping.Wrap,IsTextSelectionEnabled=true}},CloseButtonText=T("Во ред","OK")};await d.ShowAsync().AsTask();}
    /// <summary>
    /// The manager licence counts as missing when it has no date or has expired before today. For
    /// example, if it ended yesterday, it is missing. The four numeric keys count as missing when
    /// their value is 0 or less. Every other key is missing when blank. A null date makes the first
    /// comparison false, so the explicit null check is what catches it.
    /// </summary>
    private bool IsSettingMissing(string key)=>key=="manager_license_until"?Dt(_settingsDraft,key)?.Date<DateTime.Today||Dt(_settingsDraft,key)==null:(key=="management_contract_id"||key=="payment_due_days"||key=="retention_years"||key=="construction_year"?I(_settingsDraft,key)<=0:string.IsNullOrWhiteSpace(S(_settingsDraft,key)));
    private async void OnRefreshClick(object sender, RoutedEventArgs e) => await Run(Load);
    private void FlushSettingsGroup(Panel panel,List<FrameworkElement> fields)
    {
        // `fields[0]` must already be a child of `panel`; its index marks where the card is
        // inserted after all grouped fields are removed.
        if(fields.Count==0)return;int index=panel.Children.IndexOf(fields[0]);foreach(FrameworkElement e in fields)panel.Children.Remove(e);
        // Fields are paired into rows of two. Five fields, for example, give rows of 2, 2 and 1.
        StackPanel col=new StackPanel{Spacing=12};for(int i=0;i<fields.Count;i+=2)col.Children.Add(SettingsRow(fields.Skip(i).Take(2).Select(f=>(f,-1.0)).ToArray()));
        // Clearing the list lets the caller reuse it for the next group.
        panel.Children.Insert(index,new Border{Padding=new(14),CornerRadius=new(8),Background=ThemePalette.Brush(this,"VelriMexSurfaceRaisedBrush"),BorderBrush=ThemePalette.Brush(this,"VelriMexBorderBrush"),BorderThickness=new(1),Child=col});fields.Clear();
    }
    /// <summary>
    /// Matches an entrance item by its Tag against the draft's `entrance_id`.
    /// </summary>
    private bool IsSelectedEntrance(ComboBoxItem x) =>Convert.ToInt32(x.Tag)==I(_billingDraft,"entrance_id");
    /// <summary>
    /// Any change to the billing inputs throws away the preview and creates a new request id. The
    /// issue button is disabled, so an old preview hash can never be issued.
    /// </summary>
    private void ResetPreview(){_preview=null;_requestId=Guid.NewGuid().ToString();if(_issue!=null)_issue.IsEnabled=false;}
    private void OnFirstNumberChanged(NumberBox sender, NumberBoxValueChangedEventArgs e) => ResetPreview();
    private void OnSecondNumberChanged(NumberBox sender, NumberBoxValueChangedEventArgs e) => ResetPreview();
    private void OnBillingSelectionChanged(object sender, SelectionChangedEventArgs e) => ResetPreview();
    private async Task PreviewAsync()
    {
        _preview = await _gateway.HousingAsync(_connection, "preview", _building.ID, BillingData());
        _requestId = Guid.NewGuid().ToString();
        RenderPreview();
        // Issuing is enabled only when the preview finds at least one new invoice to create.
        _issue.IsEnabled = I(_preview, "new_count") > 0;
    }
    private async Task IssueAsync()
    {
        // Without a preview there is no hash to send, so nothing is issued.
        if (_preview == null) return;
        var d = BillingData();
        d["preview_hash"] = S(_preview, "preview_hash");
        // The request id was set when the preview was made and is sent with the preview hash.
        // Counts of issued and previously issued invoices come back in the result.
        d["request_id"] = _requestId;
        _lastSeries = await _gateway.HousingAsync(_connection, "issue", _building.ID, d);
        _status.Text = $"{T("Издадени", "Issued")}: {I(_lastSeries, "issued_count")} · {T("Веќе издадени", "Previously issued")}: {I(_lastSeries, "skipped_count")}";
        _issue.IsEnabled = false;
        _workspace = await _gateway.HousingAsync(_connection, "workspace", _building.ID);
        // After issuing, the workspace is reloaded and the preview is rebuilt so the list reflects
        // what was issued. The issue button stays disabled until the next PreviewAsync.
        _preview = await _gateway.HousingAsync(_connection, "preview", _building.ID, BillingData());
        RenderPreview();
    }
    /// <summary>
    /// Statements are fetched again with the current billing data each time. Non-object entries in
    /// `invoices` are skipped.
    /// </summary>
    private async Task PrintStatementsAsync() => await PrintInvoicesAsync(A(await _gateway.HousingAsync(_connection, "statements", _building.ID, BillingData()), "invoices").OfType<JObject>().ToList());
    private async Task ExportStatementsAsync() => await ExportPdf(A(await _gateway.HousingAsync(_connection, "statements", _building.ID, BillingData()), "invoices").OfType<JObject>().ToList());
    /// <summary>
    /// Preflight checks start only when the workspace readiness reports complete; a missing flag
    /// counts as false. The status reports a failure if any started job has failed. The selected
    /// preview is re-rendered either way.
    /// </summary>
    private async Task RefreshChecksAsync() => await Run(async () => { _workspace = await _gateway.HousingAsync(_connection, "workspace", _building.ID); if ((_workspace["readiness"]["is_complete"] ?? false).Value<bool>()) { var jobs = await _gateway.HousingAsync(_connection, "run_preflight", _building.ID); var failed = A(jobs, "started").OfType<JObject>().Any(j => S(j, "preflight_status") == "failed"); _status.Text = failed ? T("Има нови неуспешни провери.", "New failed checks were found.") : T("Системски проверки се подготвени.", "System checks are queued."); } RenderSelectedPreview(); });
    private void OnPreviewSelectionChanged(object sender, SelectionChangedEventArgs e) => RenderSelectedPreview();
    /// <summary>
    /// Used to escape text before it is inserted into generated HTML.
    /// </summary>
    internal static string Html(string s) => System.Net.WebUtility.HtmlEncode(s);
}
