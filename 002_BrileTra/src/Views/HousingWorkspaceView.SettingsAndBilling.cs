/*
 * Builds three sections of the housing workspace: a settings editor, a monthly invoice series
 * screen and a report export screen. Settings are edited in one JObject draft kept in
 * _settingsDraft and mirrored into _workspace. Adding or removing a recurring item calls Read(),
 * stores the draft and rebuilds through BuildSection(). Billing builds its request through
 * BillingData and fetches a preview from the gateway. Issuing and cancelling send that preview's
 * hash with a request id, then reload both the workspace and the preview. Reports post a date
 * range to the gateway and save the answer as HTML or JSON.
 */
using WinRT;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
namespace BrileTra.Views;
public sealed partial class HousingWorkspaceView:UserControl{
/// <summary>
/// The draft comes from three places, in order: the existing _settingsDraft, then the body_json of
/// the first housing_settings row, then a set of defaults. It is stored back in _settingsDraft so
/// later rebuilds edit the same object. With no draft and no row, the defaults are the building's
/// construction year (or the type's default value when unset), reserve rate 0, retention 10 years
/// and an empty recurring array.
/// </summary>
void BuildSettings(){var e=ScrollEditor();var raw=Rows("housing_settings").FirstOrDefault();JObject s=_settingsDraft??(raw==null?new JObject{["construction_year"]=_building.Construction_Year.GetValueOrDefault(),
["construction_kind"]="reinforced",["reconstruction_kind"]="none",["reserve_rate"]=0,["retention_years"]=10,["data_basis"]="Закон за домување, член 19; сметководствена евиденција",["recurring"]=new JArray()}:JObject.Parse(S(raw,"body_json")));_settingsDraft=s;
Heading(e,"Законска пресметка и договорна основа","Statutory calculation and agreement grounds");
// Issuer fields are seeded only while issuer_name is absent. Company details are preferred over
// the connection's own name and address. The tax number becomes an empty string when there is no
// company.
if(s["issuer_name"]==null){s["issuer_name"]=_connection.Company?.Whole_Name??_connection.Short_Name;s["issuer_address"]=_connection.Company?.Address??_connection.Address;s["issuer_tax_number"]=_connection.Company?.Tax_Number??"";}
Text(e,s,"issuer_name","Назив на издавач","Issuer name");Text(e,s,"issuer_address","Адреса на издавач","Issuer address");Text(e,s,"issuer_tax_number","Даночен број на издавач","Issuer tax number");
Number(e,s,"payment_due_days","Договорен рок за плаќање (денови)","Contractual payment term (days)",0);Text(e,s,"payment_due_clause","Точна договорна клаузула за рокот","Exact agreement clause for payment term");
Number(e,s,"construction_year","Година на изградба/употреба","Construction/occupancy year",0);
Codes(e,s,"construction_kind","Конструкција","Construction",("reinforced","Челична / армирано-бетонска / комбинирана (1,2)","Steel / reinforced / combined (1.2)"),("masonry_concrete","Ѕидана со бетонска меѓукатна конструкција (1,1)","Masonry with concrete floors (1.1)"),("masonry_wood","Ѕидана со дрвена меѓукатна конструкција (1,0)","Masonry with timber floors (1.0)"),("bondruk","Бондручна (0,9)","Timber frame (0.9)"),("wood","Дрвена / монтажна (0,8)","Wood / prefabricated (0.8)"));
Codes(e,s,"reconstruction_kind","Реконструкција","Reconstruction",("none","Нема","None"),("full","Целосна","Full"),("partial","Делумна","Partial"));
Number(e,s,"reconstruction_year","Година на реконструкција","Reconstruction year",0);Text(e,s,"reconstruction_reference","Доказ за реконструкција","Reconstruction evidence");
Number(e,s,"reserve_rate","Договорена стапка по m² (0 = законски минимум)","Agreed rate per m² (0 = statutory minimum)",0);
ManagementContractChoice(e,s);
// Only governance records of kind decision with status final are offered here.
Lookup(e,s,"reserve_decision_id","Одлука за повисок резервен придонес","Decision for increased reserve contribution","managed_object_governance",x=>S(x,"kind")=="decision"&&S(x,"status")=="final");
// Only housing records of kind maintenance_plan with status final are offered here.
Lookup(e,s,"reserve_plan_id","План за повисок резервен придонес","Plan for increased reserve contribution","housing_records",x=>S(x,"kind")=="maintenance_plan"&&S(x,"status")=="final");
Text(e,s,"manager_license_number","Број на лиценца на управител","Manager license number");
DateBox(e,s,"manager_license_until","Лиценца важи до","License valid until");
Text(e,s,"manager_license_reference","Доказ за лиценца / РКД","License / RKD evidence");
Number(e,s,"retention_years","Рок за чување записи (години)","Record retention (years)",0);Text(e,s,"data_basis","Правна основа за лични податоци и рок за чување","Personal data and retention legal basis",true);
// Counts the editor's children before the recurring-items part is added, so ArrangeSettings
// receives where the statutory controls end.
int before=e.Children.Count;
Heading(e,"Договорни месечни ставки","Recurring contractual items");
Detail(e,T("Реалните набавки и сметки се внесуваат во влезни документи. Тука се внесуваат само договорни фиксни услуги; резервниот фонд е автоматски.","Enter actual purchases and bills as incoming documents. This section is for contractual fixed services only; reserve contributions are automatic."));
// Loops over a copied list of the recurring array. Each item gets its own panel, and every field
// in it edits that item's JObject directly. Only objects in the array get a panel; other token
// kinds are skipped.
foreach(JObject line in A(s,"recurring").OfType<JObject>().ToList()){var box=new StackPanel{Spacing=6,Margin=new Thickness(0,12,0,12)};e.Children.Add(box);Text(box,line,"name","Услуга","Service");Number(box,line,"amount","Месечен износ за целиот опфат","Monthly amount for the entire scope",0);Lookup(box,line,"standard_item_id","Стандардна ставка","Standard item","common_invoice_items");Codes(box,line,"fund_kind","Категорија","Category",("manager","Управувачка услуга","Management service"),("regular","Редовно одржување","Regular maintenance"),("other","Други плаќања","Other payments"));Codes(box,line,"allocation_method","Распределба","Allocation",("ownership_share","По удел","Ownership share"),("area_m2","По m²","By area"),("per_unit","Еднакво по посебен дел","Equal per unit"));Lookup(box,line,"entrance_id","Влез (без избор = цела зграда)","Entrance (none = entire building)","managed_object_entrances");Lookup(box,line,"agreement_id","Потврден договор","Final agreement","managed_object_governance",x=>S(x,"status")=="final");Text(box,line,"agreement_clause","Клаузула за услугата и распределбата","Service and allocation clause");
// Removal is by object reference through JArray.Remove. Read() runs before the draft changes, and
// the section is rebuilt so the panels are regenerated from the updated draft.
Button(box,"Отстрани договорна ставка","Remove recurring item",()=>{Read();A(s,"recurring").Remove(line);StoreSettingsDraft(s);BuildSection();return Task.CompletedTask;});ArrangeRecurringSettings(box);}
// A new item starts with the management fund kind and ownership-share allocation; all other keys
// stay absent until edited.
Button(e,"Додај договорна ставка","Add recurring item",()=>{Read();A(s,"recurring").Add(new JObject{["fund_kind"]="manager",["allocation_method"]="ownership_share"});StoreSettingsDraft(s);BuildSection();return Task.CompletedTask;});
Button(e,"Зачувај подесувања","Save settings",()=>SaveSettingsAsync(s));
ArrangeSettings(e,before);
}
/// <summary>
/// Replaces housing_settings with a single row whose body_json is the compact serialized draft.
/// BuildSettings can therefore parse it back from the row if _settingsDraft is ever null.
/// </summary>
void StoreSettingsDraft(JObject settings){_workspace["housing_settings"]=new JArray{new JObject{["body_json"]=settings.ToString(Newtonsoft.Json.Formatting.None)}};}
void BuildBilling(){
 // The billing controls sit in a vertically scrolling panel with horizontal scrolling turned off.
 Split();var panel=new StackPanel{Spacing=10};_body.Children.Add(new ScrollViewer{Content=panel,VerticalScrollBarVisibility=ScrollBarVisibility.Auto,HorizontalScrollMode=ScrollMode.Disabled,HorizontalScrollBarVisibility=ScrollBarVisibility.Disabled});
 Heading(panel,"Сериски месечни фактури","Monthly invoice series");
 // Without a draft, the period defaults to the previous month, so in January it is December of the
 // previous year. With a draft, the remembered year and month are restored. The year is limited to
 // 2000–2100 and the month to 1–12.
 DateTime defaultMonth=DateTime.Today.AddMonths(-1);_year=new NumberBox{Header=T("Година","Year"),Value=_billingDraft==null?defaultMonth.Year:I(_billingDraft,"year"),Minimum=2000,Maximum=2100,SpinButtonPlacementMode=NumberBoxSpinButtonPlacementMode.Hidden};_month=new NumberBox{Header=T("Месец","Month"),Value=_billingDraft==null?defaultMonth.Month:I(_billingDraft,"month"),Minimum=1,Maximum=12,SpinButtonPlacementMode=NumberBoxSpinButtonPlacementMode.Hidden};
 // Tag 0 stands for the whole building; BillingData sends it as entrance_id.
 panel.Children.Add(_year);panel.Children.Add(_month);_entrance=new ComboBox{Header=T("Цела зграда / избран влез","Entire building / selected entrance"),HorizontalAlignment=HorizontalAlignment.Stretch};_entrance.Items.Add(new ComboBoxItem{Content=T("Цела зграда","Entire building"),Tag=0});
 // Archived entrances are left out of the choice.
 foreach(var x in Rows("managed_object_entrances").Where(x=>S(x,"status")!="archived"))_entrance.Items.Add(new ComboBoxItem{Content=Label(x),Tag=I(x,"id")});
 // Restores the draft's entrance by matching tags. When nothing matches, the first item, the whole
 // building, is selected.
 _entrance.SelectedItem=_entrance.Items.Cast<ComboBoxItem>().FirstOrDefault(x=>Convert.ToInt32(x.Tag)==I(_billingDraft,"entrance_id"))??_entrance.Items[0];panel.Children.Add(_entrance);
 // Every change is copied into _billingDraft, so rebuilding the section restores the chosen period
 // and entrance.
 _year.ValueChanged+=(_,_)=>RememberBilling();_month.ValueChanged+=(_,_)=>RememberBilling();_entrance.SelectionChanged+=(_,_)=>RememberBilling();
 // Each new preview gets a fresh request id, so retrying Issue after an uncertain network result
 // reuses the same id. Issue becomes enabled only when the preview reports new_count above 0.
 Button(panel,"Пресметај и прегледај","Calculate and review",async()=>{_preview=await _gateway.HousingAsync(_connection,"preview",_building.ID,BillingData());_requestId=Guid.NewGuid().ToString();RenderPreview();_issue.IsEnabled=I(_preview,"new_count")>0;});
 // Does nothing without a preview. It sends the reviewed preview_hash and the stored request_id
 // along with the period data.
 _issue=Button(panel,"Издај ги преостанатите фактури","Issue remaining invoices",async()=>{if(_preview==null)return;var data=BillingData();data["preview_hash"]=S(_preview,"preview_hash");data["request_id"]=_requestId;_lastSeries=await _gateway.HousingAsync(_connection,"issue",_building.ID,data);
   // Shows issued and skipped counts, then disables Issue until a new preview is calculated.
   _status.Text=$"{T("Издадени","Issued")}: {I(_lastSeries,"issued_count")} · {T("Веќе издадени","Previously issued")}: {I(_lastSeries,"skipped_count")}";_issue.IsEnabled=false;
   // Reloads the workspace and then the preview for the same period, so the list shows which
   // invoices now exist.
   _workspace=await _gateway.HousingAsync(_connection,"workspace",_building.ID);_preview=await _gateway.HousingAsync(_connection,"preview",_building.ID,BillingData());RenderPreview();});
 _issue.IsEnabled=false;
 // Printing and PDF export both fetch the issued statements for the current period selection,
 // independently of the preview.
 Button(panel,"Печати серија","Print series",async()=>{var x=await _gateway.HousingAsync(_connection,"statements",_building.ID,BillingData());await PrintInvoicesAsync(A(x,"invoices").OfType<JObject>().ToList());});
 Button(panel,"Извези серија PDF","Export series PDF",async()=>{var x=await _gateway.HousingAsync(_connection,"statements",_building.ID,BillingData());await ExportPdf(A(x,"invoices").OfType<JObject>().ToList());});
 // The list index maps straight into the preview's invoices array, because RenderPreview adds one
 // list entry per invoice in the same order. An existing_uid of 0 or less means the invoice has
 // not been issued.
 Button(panel,"Сторнирај избрана фактура","Cancel selected invoice",async()=>{if(_list.SelectedIndex<0||_preview==null)return;var selected=A(_preview,"invoices")[_list.SelectedIndex];if(I(selected,"existing_uid")<=0){_status.Text=T("Избраната фактура уште не е издадена.","The selected invoice has not been issued yet.");return;}
   var reason=new TextBox{MinWidth=360,Header=T("Причина за сторно","Cancellation reason")};ContentDialog dialog=new(){Title=T("Сторно на фактура","Cancel invoice"),CloseButtonText=T("Одкажи","Cancel"),PrimaryButtonText=T("Сторнирај","Cancel invoice"),DefaultButton=ContentDialogButton.Close,DataContext=_localization,Content=reason};
   // The primary button is enabled only while the reason is not blank. Refresh runs once at the
   // start, so the dialog opens with it disabled.
   void Refresh()=>dialog.IsPrimaryButtonEnabled=!string.IsNullOrWhiteSpace(reason.Text);reason.TextChanged+=(_,_)=>Refresh();Refresh();
   var answer=await ShowAsync(dialog);if(answer!=ContentDialogResult.Primary||string.IsNullOrWhiteSpace(reason.Text))return;
   // Unlike Issue, each cancellation sends a newly generated request id together with the trimmed
   // reason.
   var data=BillingData();data["uid"]=I(selected,"existing_uid");data["reason"]=reason.Text.Trim();data["request_id"]=Guid.NewGuid().ToString();
   // Shows the cancellation number and the original uid, then reloads the workspace and preview as
   // Issue does.
   data["preview_hash"]=S(_preview,"preview_hash");_lastSeries=await _gateway.HousingAsync(_connection,"cancel",_building.ID,data);_status.Text=$"{T("Сторно","Cancellation")}: {I(_lastSeries,"number")} · {T("Оригинал","Original")}: {I(_lastSeries,"original_uid")}";_workspace=await _gateway.HousingAsync(_connection,"workspace",_building.ID);_preview=await _gateway.HousingAsync(_connection,"preview",_building.ID,BillingData());RenderPreview();});
 Detail(panel,T("Прегледот покажува една фактура по посебен дел. Веќе издадените се прескокнуваат. По неизвесен мрежен исход повторете со истиот преглед и идентификатор; не создавајте нова серија пред освежување.","The review shows one invoice per special unit. Existing invoices are skipped. After an ambiguous network result retry the same reviewed request ID; refresh before creating another series."));
 _list=new ListView{MaxHeight=340};panel.Children.Add(_list);_list.SelectionChanged+=(_,_)=>RenderSelectedPreview();ScrollEditor();
 // A preview that survives a rebuild is redrawn, and Issue is enabled again under the same
 // new_count rule.
 if(_preview!=null){RenderPreview();_issue.IsEnabled=I(_preview,"new_count")>0;}
}
/// <summary>
/// A cleared NumberBox reports NaN, so non-finite values are not stored. Nothing is remembered
/// outside the billing section or before the boxes exist.
/// </summary>
void RememberBilling(){if(_section=="billing"&&_year!=null&&_month!=null&&double.IsFinite(_year.Value)&&double.IsFinite(_month.Value))_billingDraft=BillingData();}
/// <summary>
/// Rejects missing boxes and non-finite or fractional values; a month of 3.5 differs from its
/// truncation, 3, and throws.
/// </summary>
JObject BillingData(){if(_year==null||_month==null||!double.IsFinite(_year.Value)||!double.IsFinite(_month.Value)||_year.Value!=Math.Truncate(_year.Value)||_month.Value!=Math.Truncate(_month.Value))throw new InvalidOperationException(T("Внесете цела година и месец.","Enter a whole year and month."));
 // The entrance falls back to 0 when nothing is selected, and resident_id falls back to 0 when
 // _resident is unset.
 return new JObject{["year"]=(int)_year.Value,["month"]=(int)_month.Value,["entrance_id"]=(int)(((_entrance?.SelectedItem as ComboBoxItem)?.Tag)??0),["resident_id"]=_resident??0};}
/// <summary>
/// Each line shows unit number, recipient, total with two decimals, and Issued or Ready depending
/// on existing_uid.
/// </summary>
void RenderPreview(){_list.Items.Clear();foreach(JToken x in A(_preview,"invoices"))_list.Items.Add($"{S(x,"unit_number")} · {S(x,"recipient_name")} · {D(x,"total_amount"):N2} · {(I(x,"existing_uid")>0?T("Издадена","Issued"):T("Подготвена","Ready"))}");
// Selecting the first entry raises SelectionChanged, which draws that invoice in the editor.
if(_list.Items.Count>0)_list.SelectedIndex=0;}
/// <summary>
/// Clears the editor first, so an empty selection or a missing preview leaves it blank.
/// </summary>
void RenderSelectedPreview(){_editor.Children.Clear();if(_preview==null||_list.SelectedIndex<0)return;var x=A(_preview,"invoices")[_list.SelectedIndex];
Heading(_editor,"Преглед на месечна пресметка","Monthly statement review");Detail(_editor,$"{S(x,"building_name")} · {S(x,"unit_number")}\n{T("Примач","Recipient")}: {S(x,"recipient_name")}\n{T("Должници","Debtors")}: {S(x,"debtor_name")}\n{Dt(x,"period_from"):d} – {Dt(x,"period_to"):d}");
 // Each item shows its amount, the building total, the share as a percentage with four decimals
 // and the allocation basis. It also shows the supplier, document and decision details.
 foreach(JToken o in A(x,"items"))
  Detail(_editor,$"{S(o,"name")}: {D(o,"amount"):N2} MKD\n{T("Вкупен трошок","Total cost")}: {D(o,"building_total"):N2} · {T("Удел","Share")}: {D(o,"allocation_share"):P4} · {T("Основа","Basis")}: {D(o,"allocation_basis"):N4}\n{S(o,"supplier_name")} · {S(o,"document_number")} · {Dt(o,"document_date"):d} · {S(o,"decision_reference")}");
 Detail(_editor,$"{T("Резервен фонд заклучно со","Reserve balance as of")} {Dt(x,"balance_date"):d}: {D(x,"reserve_fund_balance"):N2}");
 Heading(_editor,"Претходни неплатени обврски","Prior unpaid obligations");
 // Lists prior unpaid obligations by number and month, split into regular and reserve amounts.
 foreach(JToken d in A(x,"debts"))Detail(_editor,$"{I(d,"number")} · {Dt(d,"period_from"):MM/yyyy} · {S(d,"debtor_name")}\n{T("Редовни","Regular")}: {D(d,"regular_amount"):N2} · {T("Резервни","Reserve")}: {D(d,"reserve_amount"):N2}");}

/// <summary>
/// Throws when there are no invoices. Cancelling the save dialog returns null and ends without
/// printing. Otherwise the statements are printed through the PDF printer named by PdfOutput into
/// the chosen path.
/// </summary>
async Task ExportPdf(IReadOnlyList<JObject> invoices)
{if(invoices.Count==0)throw new InvalidOperationException(T("Нема издадени фактури.","No issued invoices."));
string path=await ChooseSaveFileAsync($"VelriMex-{_building.ID}-{DateTime.Today:yyyyMMdd}","pdf");if(path==null)return;
HousingStatementPrintService.Print(invoices,PdfOutput.PrinterName,1,_connection,_localization,path);_status.Text=T("PDF е испратен до системскиот PDF печатач: ","PDF sent to the system PDF printer: ")+path;}

/// <summary>
/// The report range defaults to January 1 of the current year through today. The DateBoxes edit
/// this data object, and Read() runs before each export.
/// </summary>
void BuildReports(){var e=ScrollEditor();Heading(e,"Финансиски извештаи и регистарски извоз","Financial reports and register export");var data=new JObject{["from"]=new DateTime(DateTime.Today.Year,1,1),["to"]=DateTime.Today};
 DateBox(e,data,"from","Од","From");DateBox(e,data,"to","До / пресечен датум","To / cutoff date");
 Detail(e,T("Извозот ги содржи задолжувањата, уплатите, исплатите, влезните документи, структурата, договорите, плановите и ревизорската трага. Изберете месец, година или целиот договорен период за месечен, годишен или завршен извештај. Доставувањето и приемот се заведуваат одделно со реален доказ.","The export includes charges, receipts, payouts, incoming documents, structure, contracts, plans and audit history. Select a month, year or complete management term for a monthly, annual or final report. Actual delivery and receipt evidence is recorded separately."));
 // Fetches the report again on each click and writes it as HTML built by ReportHtml. Nothing is
 // written if the save dialog is cancelled.
 Button(e,"Извези проверлив HTML извештај","Export inspectable HTML report",async()=>{Read();var report=await _gateway.HousingAsync(_connection,"report",_building.ID,data);var path=await ChooseSaveFileAsync($"VelriMex-report-{_building.ID}-{DateTime.Today:yyyyMMdd}","html");if(path==null)return;
   await File.WriteAllTextAsync(path,ReportHtml(report),System.Text.Encoding.UTF8,default);_status.Text=path;});
 // Writes the same report response unchanged as JSON text.
 Button(e,"Извези податоци за евиденција","Export record data",async()=>{Read();var report=await _gateway.HousingAsync(_connection,"report",_building.ID,data);var path=await ChooseSaveFileAsync($"VelriMex-register-{_building.ID}-{DateTime.Today:yyyyMMdd}","json");if(path==null)return;
   await File.WriteAllTextAsync(path,report.ToString(),System.Text.Encoding.UTF8,default);_status.Text=path;});}
}
