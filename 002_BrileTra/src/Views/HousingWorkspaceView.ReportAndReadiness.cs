/*
 * Renders a building's financial report as printable HTML, maps export section keys to labels, and
 * builds two editor panels: a statutory-evidence readiness check and a housing-records editor.
 * Every visible text is given as a Macedonian/English pair passed to T. ReportHtml gets its data
 * from a single report JObject whose named arrays each become one table through Table. The records
 * editor keeps the record being edited in the shared _record field. NewRecord or a list selection
 * replaces _record, and RenderRecord must then be called to redraw the editor.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Text.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using root;
namespace BrileTra.Views;
public sealed partial class HousingWorkspaceView:UserControl
{
  /// <summary>
  /// Writes the opening of the document with lang 'mk' and an inline stylesheet, without head or
  /// body tags. The print rules keep each h2 from being separated from what follows and keep table
  /// rows from splitting across pages.
  /// </summary>
  string ReportHtml(JObject report){var h=new StringBuilder("<!doctype html><html lang='mk'><meta charset='utf-8'><style>body{font:14px Segoe UI;margin:32px;color:#172536}table{border-collapse:collapse;width:100%;margin:18px 0}td,th{border:1px solid #ccd4dd;padding:7px;text-align:left;vertical-align:top}h1,h2{color:#164f76}pre{white-space:pre-wrap;word-break:break-word}@media print{h2{break-after:avoid}tr{break-inside:avoid}}</style>");
 // Dt's result is used with ?. so a missing "from" or "to" value leaves that side of the period
 // blank. Dates are formatted with "d", the current culture's short date pattern, and are not
 // passed through Html.
 h.Append("<h1>").Append(Html(T("Финансиски извештај и евиденција","Financial report and records"))).Append("</h1><p>").Append(Html(_building.Name)).Append(" · ").Append(Dt(report,"from")?.ToString("d")).Append(" – ").Append(Dt(report,"to")?.ToString("d")).Append("</p>");
 // Table gets the section heading, the report key of the row array, and column tuples of field
 // name, Macedonian header and English header. The fund balance columns run opening, received,
 // paid and closing for each fund.
 Table(h,report,T("Состојба на фондовите","Fund balances"),"fund_balances",("fund","Фонд","Fund"),("opening","Почетна состојба","Opening"),("received","Уплати","Receipts"),("paid","Исплати","Payouts"),("closing","Крајна состојба","Closing"));
 // Prints the issuer's name, address and tax number between the fund table and the monthly totals.
 // Each value is HTML-encoded, and the three are joined with " · " even when one is empty.
 h.Append("<p>").Append(Html(S(report,"issuer_name"))).Append(" · ").Append(Html(S(report,"issuer_address"))).Append(" · ").Append(Html(S(report,"issuer_tax_number"))).Append("</p>");
 // Monthly totals show charged, received and paid amounts in MKD for each month.
 Table(h,report,T("Месечни збирови","Monthly totals"),"monthly_totals",("month","Месец","Month"),("charged","Побарувања MKD","Charges MKD"),("received","Уплати MKD","Receipts MKD"),("paid","Исплати MKD","Payouts MKD"));
 // Incoming documents keep their attachment reference in the "Original evidence" column, which
 // ties each row to its source document.
 Table(h,report,T("Влезни документи","Incoming documents"),"managed_object_incoming_documents",("document_number","Број","Number"),("supplier_name","Добавувач","Supplier"),("document_date","Датум","Date"),("due_date","Доспевање","Due date"),("description","Опис","Description"),("total_amount","Вкупно MKD","Total MKD"),("tax_amount","ДДВ MKD","VAT MKD"),("attachment_reference","Оригинален доказ","Original evidence"));
 // Lists each invoice's period with its charged, received and outstanding amounts.
 Table(h,report,T("Обврски и реализација","Obligations and receipts"),"obligations",("number","Фактура","Invoice"),("debtor","Сопственик / должник","Owner / debtor"),("period_from","Период од","Period from"),("period_to","Период до","Period to"),("charged","Побарување","Charged"),("received","Реализирано","Received"),("outstanding","Крајна состојба","Outstanding"));
 // Reads its own "overdue" array from the report, so the amounts here come from that array, not
 // from the obligations table above.
 Table(h,report,T("Доспеани и ненамирени долгови","Overdue debts"),"overdue",("number","Фактура","Invoice"),("debtor","Должник","Debtor"),("period_from","Период од","Period from"),("period_to","Период до","Period to"),("outstanding","Ненамирено MKD","Outstanding MKD"));
 // Each payment row shows the total and its split into regular fund, reserve fund, manager and
 // other amounts. The "archived" field is shown under the "Reversed" header.
 Table(h,report,T("Уплати на сопствениците","Owner receipts"),"managed_object_payments",("date","Датум","Date"),("invoice_number","Фактура","Invoice"),("payment_reference","Банкарска референца","Bank reference"),("amount","Вкупно","Total"),("regular_fund_amount","Редовен фонд","Regular fund"),("reserve_fund_amount","Резервен фонд","Reserve fund"),("manager_amount","Управител","Manager"),("other_amount","Друго","Other"),("archived","Сторнирано","Reversed"));
 // The "document_number" field is shown under the "Bank reference" header, and "archived" as
 // "Reversed".
 Table(h,report,T("Исплати кон добавувачи","Supplier payouts"),"managed_object_fund_payouts",("date","Датум","Date"),("document_number","Банкарска референца","Bank reference"),("purpose","Намена","Purpose"),("fund_kind","Фонд","Fund"),("amount","Износ MKD","Amount MKD"),("archived","Сторнирано","Reversed"));
 // The enforced-collection register has a row for each request, with unit, debtor, amount, period,
 // stage and contacts.
 Table(h,report,T("Присилна наплата","Enforced collection"),"collection_register",("date","Датум на барање","Request date"),("number","Архивски број","Reference number"),("unit_number","Посебен дел","Unit"),("debtor","Должник","Debtor"),("amount","Износ MKD","Amount MKD"),("period_from","Период од","Period from"),("period_to","Период до","Period to"),("stage","Постапка","Stage"),("contacts","Контакти","Contacts"));
 // Appends fixed handover text in the selected language, then the report's "legal_basis" string as
 // its own paragraph.
 h.Append("<h2>").Append(Html(T("Примопредавање при престанок на управувањето","Handover upon management termination"))).Append("</h2><p>").Append(Html(T("Паричните средства се пренесуваат на новиот управител/заедница/претставник во рок од осум дена од истекот на отказниот рок. Се предаваат извештаите, прегледот за присилна наплата, договорите, дозволите, одобренијата и целокупната документација. Реалниот пренос и прием се заведуваат со доказ во финансискиот извештај.","Transfer funds to the successor manager/community/representative within eight days after the notice period. Hand over reports, collection register, agreements, permits and all management documentation. Record the actual transfer and receipt evidence in the financial report."))).Append("</p><p>").Append(Html(S(report,"legal_basis"))).Append("</p>");
 // Adds blank signature lines for the manager, the owner representative and the date, so the
 // printed report can be signed by hand.
 h.Append("<p>").Append(Html(T("Изготвил управител: ____________________    Примил претставник на сопствениците: ____________________    Датум и потписи: ____________________","Prepared by manager: ____________________    Received by owner representative: ____________________    Date and signatures: ____________________"))).Append("</p>");
 // Closes the html element and returns the whole document as one string.
 return h.Append("</html>").ToString();}
  /// <summary>
  /// Turns an export section key into a bilingual label. Any key not listed, including an empty
  /// one, falls back to "Building data".
  /// </summary>
  string ReportLabel(string key)=>key switch{"outgoing_invoices"=>T("Издадени пресметки","Issued statements"),"managed_object_incoming_documents"=>T("Влезни документи","Incoming documents"),"managed_object_payments"=>T("Уплати","Receipts"),"managed_object_fund_payouts"=>T("Исплати","Payouts"),"contracts_and_decisions"=>T("Договори и одлуки","Contracts and decisions"),"plans_and_evidence"=>T("Планови и докази","Plans and evidence"),"unit_register"=>T("Регистар на посебни делови","Unit register"),"audit"=>T("Ревизорска трага","Audit trail"),"snapshots"=>T("Зачувани месечни пресметки","Stored monthly statements"),_=>T("Податоци за зграда","Building data")};
  /// <summary>
  /// The check reads only rows whose status is "final"; drafts never clear an issue. Asking
  /// kinds for "contract" also accepts supplier_contract and insurance rows, so one insurance
  /// record would satisfy a contract check. The offer check is separate and only raised when
  /// outgoing invoices exist, since it reads the records directly for either an offer or a
  /// supplier_contract.
  /// </summary>
  void BuildReadiness(){var panel=ScrollEditor();Heading(panel,"Статус според заведени законски докази","Status of recorded statutory evidence");var results=new StackPanel{Spacing=12};Button(panel,"Провери ја зградата","Check building",async()=>{results.Children.Clear();var records=Rows("housing_records");var offers=Rows("offers");var invoices=Rows("outgoing_invoices");var payments=Rows("unit_payments");IEnumerable<string> kinds(string k)=>records.Where(r=>S(r,"status")=="final"&&(string.Equals(k,S(r,"kind"),StringComparison.Ordinal)||string.Equals("contract",k,StringComparison.Ordinal)&&(S(r,"kind")=="supplier_contract"||S(r,"kind")=="insurance"))).Select(r=>S(r,"kind"));var issues=new List<(string Key,string Mk,string En)>();if(_building.ObjectType==ObjectTypes.ResidentialBuilding){if(_building.BoardRequired&&!kinds("board").Any())issues.Add(("board","Недостасуваат избор, одлука и именување на управител или Одбор.","Manager or board election, decision and appointment are missing."));if(!kinds("meeting").Any())issues.Add(("meeting","Недостасува заведен записник од седница.","Meeting minutes are missing."));if(!kinds("maintenance_plan").Any())issues.Add(("plan","Недостасува рочен план за редовно и ванредно одржување со извори на финансирање.","Scheduled maintenance plan with funding sources is missing."));if(invoices.Any()&&!records.Any(r=>S(r,"status")=="final"&&S(r,"kind")is"offer"or"supplier_contract"))issues.Add(("offer","Речиси 30 дена пред заедничка набавка се потребни најмалку три понуди.","At least three supplier offers are required before a joint procurement."));if(!kinds("insurance").Any())issues.Add(("insurance","Недостасува заведена осигурителна полиса за 100% од изградената вредност.","No recorded insurance policy for 100% reconstruction cost."));if(!kinds("liquidity").Any())issues.Add(("liquidity","Недостасува заведено барање или план за ликвидност од Управата / новиот претставник.","No recorded liquidity plan or loan request to the Administration/new representative."));if(_building.BoardRequired&&!kinds("ownership_transfer").Any())issues.Add(("register","Недостасува заведена пререгистрација на сопственик во VelriMex 2.","Owner register update is not recorded in VelriMex 2."));}else if(_building.ObjectType==ObjectTypes.CompanyOrInstitution){if(invoices.Any()){if(!kinds("representative").Any())issues.Add(("rep","Недостасува заведен претставник, замена, овластувања и контакти.","Representative, substitute, authorisations and contacts are missing."));if(!kinds("election").Any())issues.Add(("election","Недостасуваат записник од примена на услугите (отчетен период закон/DUE 30 дена) или записник од примена на работите (8/180 дена закон, DUE 30 дена за ангажиран управник).","Service acceptance minutes (statutory/DUE accounting period) or works acceptance minutes (8/180-day statutory, DUE 30 days when a manager is engaged) are missing."));}}if(!kinds("assets").Any())issues.Add(("assets","Недостасуваат евиденција за ревизија и инвестициони планови за таа одлука.","No asset/audit register and investment plans for that resolution."));if(!kinds("data_access").Any())issues.Add(("ict","Недостасува заведен процес за пристап, заштита и пренос на лични податоци.","No recorded personal-data access, retention and transfer process."));if(!kinds("financial_report").Any())issues.Add(("supervision","Недостасуваат финансиски извештај, надзор и контакт-канали.","Financial reporting, supervision or contact channels are missing."));if(!issues.Any())Card(results,InfoBarSeverity.Success,T("Сите обврзни податоци се заведени.","All mandatory records are present."));else foreach(var issue in issues)Card(results,InfoBarSeverity.Warning,T(issue.Mk,issue.En));await Task.CompletedTask;});panel.Children.Add(results);}
  /// <summary>
  /// Split prepares the layout before the records panel is added to _body. The heading, kind
  /// picker, new-record button and list are stacked in that order.
  /// </summary>
  void BuildRecords(){Split();var panel=new StackPanel{Spacing=10};_body.Children.Add(panel);Heading(panel,"Планови, договори и постапки","Plans, agreements and workflows");
   // Each item's Tag holds the kind key, and its Content holds the translated name. Selecting
   // index 0 preselects the first entry of RecordKinds, the maintenance plan.
   var kind=new ComboBox{Header=T("Вид на запис","Record kind"),HorizontalAlignment=HorizontalAlignment.Stretch};foreach(var item in RecordKinds())kind.Items.Add(new ComboBoxItem{Content=T(item.Mk,item.En),Tag=item.Key});kind.SelectedIndex=0;panel.Children.Add(kind);
   // Starts a draft of the selected kind and redraws the editor. The handler returns
   // Task.CompletedTask because Button takes an async-style callback.
   Button(panel,"Нов запис","New record",()=>{NewRecord(Convert.ToString((kind.SelectedItem as ComboBoxItem)?.Tag)??"maintenance_plan");RenderRecord();return Task.CompletedTask;});
   // The rows are copied into a List so a ListView index can find its source row again. Number and
   // title come from the parsed body_json, while status and version come from the row itself.
   var records=Rows("housing_records").ToList();var list=new ListView{MaxHeight=640};foreach(var r in records){var body=JObject.Parse(S(r,"body_json"));list.Items.Add($"{S(body,"number")} · {S(body,"title")} · {S(r,"status")} · v{I(r,"version")}");}
   // An index of -1 means the selection was cleared, so nothing happens. Otherwise body_json is
   // parsed again, and _record gets a new object rather than the one used for the list text.
   list.SelectionChanged+=(_,_)=>{if(list.SelectedIndex<0)return;_record=JObject.Parse(S(records[list.SelectedIndex],"body_json"));RenderRecord();};panel.Children.Add(list);
   // An empty _record gets a maintenance-plan draft, so RenderRecord always has something to draw.
   // Any _record that already exists is kept when the view is rebuilt.
   if(_record.Count==0)NewRecord("maintenance_plan");RenderRecord();}
  /// <summary>
  /// Lists nine record kinds as key, Macedonian name and English name. The key is what NewRecord
  /// stores in "kind", and it is also what the readiness check compares against.
  /// </summary>
  static IEnumerable<(string Key,string Mk,string En)> RecordKinds()=>[("maintenance_plan","План за одржување","Maintenance plan"),("offer","Понуда од изведувач","Supplier offer"),("supplier_contract","Договор со трето лице","Third-party agreement"),("insurance","Осигурителна полиса","Insurance policy"),("collection","Опомена / нотар / инспектор","Demand / notary / inspector"),("ownership_transfer","Промена на сопственик","Ownership transfer"),("municipal_submission","Известување до општина","Municipal submission"),("data_access","Пристап до лични податоци","Personal data access"),("financial_report","Заведен финансиски извештај","Recorded financial report")];
  /// <summary>
  /// Replaces _record with a new draft, so any unsaved edits are lost. Both date and start_date are
  /// set to today. end_date is one year on, minus one day: a record started on the 1st of a month
  /// ends on the last day of the previous month in the next year. The attachments, measures and
  /// offer_ids arrays start empty.
  /// </summary>
  void NewRecord(string kind)=>_record=new JObject{["kind"]=kind,["status"]="draft",["date"]=DateTime.Today,["start_date"]=DateTime.Today,["end_date"]=DateTime.Today.AddYears(1).AddDays(-1),["attachments"]=new JArray(),["measures"]=new JArray(),["offer_ids"]=new JArray()};
}
