/*
 * Audits one building as of the snapshot's date and returns every failed requirement as a
 * bilingual deficiency, each with an article reference. Analyze reads the building's rows from the
 * snapshot and parses the final governance and housing-record JSON bodies. It also reads the
 * settings row, then runs building-level checks. AuditUnits, AuditCosts and AuditAgreement receive
 * the same Check delegate, so every failure lands in one dictionary keyed by a string that stays
 * the same from run to run. For each key only the first failure is kept. The result pairs the
 * apartment count with those deficiencies.
 */
using BrileTra.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BrileTra.Services;
internal static class BuildingDeficiencyAudit
{
 /// <summary>
 /// Cost-side checks: allocation lines against incoming documents, reserve payouts against
 /// documents and adopted decisions, supplier contracts against their offers, and collection
 /// notices against extra fees.
 /// </summary>
 private static void AuditCosts(BuildingAuditSnapshot snapshot,int building,List<JObject> governance,List<JObject> records,DateTime date,Action<bool,string,string,string,string,string>check)
{
 // Payments are indexed by id, and ToDictionary throws if two incoming documents share an id. Only
 // active allocation lines whose period has begun, or that have no start, are checked. Each line
 // needs an active source document with a number, and a period end on or after its start with a
 // non-negative amount. A null period_from leaves the label ending in "· ".
 var payments=snapshot.Rows("managed_object_incoming_documents",building).ToDictionary(d=>BuildingAuditSnapshot.Int(d,"id"));foreach(var c in snapshot.Rows("housing_cost_lines",building).Where(r=>BuildingAuditSnapshot.Text(r,"status")=="active"&&(BuildingAuditSnapshot.Date(r,"period_from") is null||BuildingAuditSnapshot.Date(r,"period_from")<=date))){var label="Док. / Doc. "+BuildingAuditSnapshot.Int(c,"document_id")+" · "+BuildingAuditSnapshot.Date(c,"period_from")?.ToString("MM/yyyy");check(payments.TryGetValue(BuildingAuditSnapshot.Int(c,"document_id"),out var p)&&BuildingAuditSnapshot.Text(p,"status")=="active"&&BuildingAuditSnapshot.Text(p,"document_number").Length>0,"cost_doc_"+BuildingAuditSnapshot.Int(c,"id"),"Распределбата нема активен изворен документ","Allocation has no active source document","Чл. 32–33",label);check(BuildingAuditSnapshot.Date(c,"period_to")is{} t&&t>=BuildingAuditSnapshot.Date(c,"period_from")&&BuildingAuditSnapshot.Num(c,"amount")>=0,"cost_period_"+BuildingAuditSnapshot.Int(c,"id"),"Невалиден период / износ на распределбата","Invalid allocation period / amount","Чл. 15–17, 32–33",label);}
 // Reserve payouts only need a source document id that is present among the building's incoming
 // documents, whatever its status. They also need a governance decision row whose Outcome is
 // "accepted".
 foreach(var p in snapshot.Rows("managed_object_fund_payouts",building).Where(BuildingAuditSnapshot.Active).Where(p=>BuildingAuditSnapshot.Text(p,"fund_kind")=="reserve")){check(payments.ContainsKey(BuildingAuditSnapshot.Int(p,"source_document_id")),"payout_doc_"+BuildingAuditSnapshot.Int(p,"id"),"Резервната исплата нема поврзан изворен документ","Reserve payout has no linked source document","Чл. 46–47","Исплата / Payout "+BuildingAuditSnapshot.Int(p,"id"));check(governance.Any(g=>BuildingAuditSnapshot.Int(g,"_row_id")==BuildingAuditSnapshot.Int(p,"decision_id")&&BuildingAuditSnapshot.Text(g,"Kind")=="decision"&&BuildingAuditSnapshot.Text(g,"Outcome")=="accepted"),"payout_decision_"+BuildingAuditSnapshot.Int(p,"id"),"Резервната исплата нема усвоена одлука","Reserve payout has no adopted decision","Чл. 46–47","Исплата / Payout "+BuildingAuditSnapshot.Int(p,"id"));}
 // A current supplier contract with required_offer_count above 0 counts the distinct positive
 // supplier ids among its linked offers that were still valid on the contract date. For example,
 // with need 3 and linked offers from suppliers 4, 4 and 9, the count is 2, so the check fails.
 // The offer clause and joint-selection reference must also be non-empty.
 foreach(var c in records.Where(r=>BuildingAuditSnapshot.Text(r,"kind")=="supplier_contract"&&BuildingDeficiencyAudit.InPeriod(r,date,"start_date","end_date"))){var need=BuildingAuditSnapshot.Int(c,"required_offer_count");if(need>0){var offers=((c["offer_ids"]as JArray??new JArray()) .Values<int>()).ToHashSet();check(records.Where(r=>BuildingAuditSnapshot.Text(r,"kind")=="offer"&&offers.Contains(BuildingAuditSnapshot.Int(r,"_row_id"))&&BuildingAuditSnapshot.Date(r,"valid_until") is{} u&&BuildingAuditSnapshot.Date(c,"date") is{} k&&u>=k).Select(r=>BuildingAuditSnapshot.Int(r,"supplier_id")).Where(i=>i>0).Distinct().Count()>=need&&BuildingAuditSnapshot.Text(c,"offer_clause").Length>0&&BuildingAuditSnapshot.Text(c,"joint_selection_reference").Length>0,"offers_"+BuildingAuditSnapshot.Int(c,"_row_id"),"Не е докажан договорениот број понудувачи / заеднички избор","Contractual bidder count / joint selection is not evidenced","Чл. 27",BuildingAuditSnapshot.Text(c,"number"));}}
 // Any collection record whose notice_fee is not exactly zero becomes a deficiency.
 foreach(var n in records.Where(r=>BuildingAuditSnapshot.Text(r,"kind")=="collection"))check(BuildingAuditSnapshot.Num(n,"notice_fee")==0,"notice_fee_"+BuildingAuditSnapshot.Int(n,"_row_id"),"За опомената е заведена дополнителна наплата","Additional notice fee is recorded","Чл. 28(3)",BuildingAuditSnapshot.Text(n,"number"));
}
 /// <summary>
 /// The returned issues come from a dictionary, so their order is not guaranteed to follow the
 /// order of the checks.
 /// </summary>
 internal static BuildingAuditResult Analyze(BuildingAuditSnapshot snapshot,JObject building)
 {
  int id=BuildingAuditSnapshot.Int(building,"id");DateTime date=snapshot.AsOf;var issues=new Dictionary<string,BuildingDeficiency>();
  // TryAdd keeps the first failure for a key and ignores later ones, so a key failing in several
  // places is reported once. Passing checks add nothing. The default subject applies only to
  // direct calls; the helpers call it as a six-argument delegate and must pass a subject.
  void Check(bool ok,string key,string mk,string en,string legal,string subject="Зграда / Building"){if(!ok)issues.TryAdd(key,new BuildingDeficiency(key,mk,en,legal,subject));}
  // Picks the row of the given kind that is valid on the as-of date and has the highest _row_id.
  // The upper flag switches to the PascalCase keys that governance bodies use.
  JObject? Latest(IEnumerable<JObject> rows,string kind,bool upper=false)=>rows.Where(r=>BuildingAuditSnapshot.Text(r,upper?"Kind":"kind")==kind&&BuildingDeficiencyAudit.InPeriod(r,date,upper?"StartDate":"start_date",upper?"EndDate":"end_date")).OrderByDescending(r=>BuildingAuditSnapshot.Int(r,"_row_id")).FirstOrDefault();
  // Special units are computed here for the "units" check. AuditUnits derives its own list again.
  var units=snapshot.Registry(id);var special=units.Where(u=>u.LegalPartKind=="special").ToList();
  // Governance bodies are parsed with PascalCase keys ("Kind", "StartDate") and housing records
  // with lowercase ones. Later lookups must use the matching casing.
  var governance=ParseBodies(snapshot.Rows("managed_object_governance",id),true,Check);
  // Settings are read only when exactly one settings row exists. With zero or several rows,
  // settings stays an empty object, so every settings-based check below fails. Only a
  // JsonException is caught here.
  var records=ParseBodies(snapshot.Rows("housing_records",id),false,Check);JObject settings=new();var settingsRows=snapshot.Rows("housing_settings",id).ToList();if(settingsRows.Count==1){try{settings=JObject.Parse(BuildingAuditSnapshot.Text(settingsRows[0],"body_json"));}catch(JsonException){Check(false,"settings_json","Нечитливи подесувања","Unreadable settings","Чл. 19, 33, 44","Зграда / Building");}}
  // Missing address parts are collected first, so one deficiency lists all of them, for example
  // "street/address, city".
  var missingAddress=new[]{("address","улица/адреса","street/address"),("number","број на зграда","building number"),("city","град","city")}.Where(p=>BuildingAuditSnapshot.Text(building,p.Item1).Length==0).ToList();
  Check(missingAddress.Count==0,"address","Нецелосна адреса на зградата — недостига: "+string.Join(", ",missingAddress.Select(p=>p.Item2)),"Incomplete building address — missing: "+string.Join(", ",missingAddress.Select(p=>p.Item3)),"Чл. 113(1), т. 1","Зграда / Building");
  // The register's construction year wins when positive, otherwise the settings value is used. For
  // example, register 0 and settings 1975 gives 1975, which passes the 1800..as-of-year range. The
  // conflict check runs only when both values are positive.
  int construction=BuildingAuditSnapshot.Int(building,"construction_year")>0?BuildingAuditSnapshot.Int(building,"construction_year"):BuildingAuditSnapshot.Int(settings,"construction_year");Check(construction>=1800&&construction<=date.Year,"construction","Недостига валидна година на изградба","Missing valid construction year","Чл. 113(1), т. 4; чл. 44","Зграда / Building");if(BuildingAuditSnapshot.Int(building,"construction_year")>0&&BuildingAuditSnapshot.Int(settings,"construction_year")>0)Check(BuildingAuditSnapshot.Int(building,"construction_year")==BuildingAuditSnapshot.Int(settings,"construction_year"),"construction_conflict","Различна година на изградба во регистарот и подесувањата","Construction years differ between register and settings","Чл. 44, 113","Зграда / Building");
  Check(special.Count>0,"units","Не се заведени посебни делови","No special units registered","Чл. 3–8, 113","Зграда / Building");
  JObject? submission=Latest(records,"municipal_submission");
  // && binds tighter than ||. Either the register status, a submission date not after the as-of
  // date and a reference are all present, or the latest current municipal_submission record has a
  // delivery reference.
  Check(BuildingAuditSnapshot.Text(building,"municipal_register_status") is ("submitted" or "accepted") && BuildingAuditSnapshot.Date(building,"municipal_submission_date") is {} d && d<=date && BuildingAuditSnapshot.Text(building,"municipal_register_reference").Length>0 ||submission!=null&&BuildingAuditSnapshot.Text(submission,"delivery_reference").Length>0,"municipality","Недостига доказ за доставување на регистарот до општината","Missing municipal register submission evidence","Чл. 113–114","Зграда / Building");
  var mode=BuildingAuditSnapshot.Text(building,"management_mode");
  // An empty management_mode is handled like "manager". The current agreement is the latest final
  // management_contract valid on the as-of date.
  if(mode is ""or "manager"){var current=Latest(governance,"management_contract",true);Check(current!=null,"management_contract","Недостига важечки потврден договор за управување","Missing current final management agreement","Чл. 18, 22–24","Зграда / Building");if(current!=null){
  // The contract named in the settings must be a management_contract valid on the as-of date,
  // matched by _row_id. When a payment_due_clause is set, it matches if it equals either a clause
  // name or a clause's text in that contract.
  AuditAgreement(current,"management_contract",date,Check);var selectedContract=governance.FirstOrDefault(g=>BuildingAuditSnapshot.Int(g,"_row_id")==BuildingAuditSnapshot.Int(settings,"management_contract_id")&&BuildingAuditSnapshot.Text(g,"Kind")=="management_contract"&&BuildingDeficiencyAudit.InPeriod(g,date,"StartDate","EndDate"));Check(selectedContract!=null,"selected_contract","Во подесувањата не е избран важечки договор за управување","No current management agreement selected in settings","Чл. 22–23, 33","Зграда / Building");if(selectedContract!=null&&BuildingAuditSnapshot.Text(settings,"payment_due_clause").Length>0)Check((selectedContract["Clauses"]as JObject)?.Properties().Any(p=>p.Name==BuildingAuditSnapshot.Text(settings,"payment_due_clause")||p.Value.ToString()==BuildingAuditSnapshot.Text(settings,"payment_due_clause"))==true,"payment_clause","Клаузулата за плаќање не се совпаѓа со избраниот договор","Payment clause does not match the selected agreement","Чл. 23, т. 4","Зграда / Building");}
  // For any mode other than "" or "manager", the check passes only for "owners_association" with a
  // manager register reference.
  Check(BuildingAuditSnapshot.Text(settings,"manager_license_number").Length>0&&BuildingAuditSnapshot.Date(settings,"manager_license_until") is {} u&&u>=date&&BuildingAuditSnapshot.Text(settings,"manager_license_reference").Length>0,"license","Недостига важечка лиценца со број, рок и доказ","Missing current license number, validity or evidence","Чл. 10","Зграда / Building");Check(BuildingAuditSnapshot.Text(building,"manager_register_reference").Length>0,"manager_register","Недостига референца за управителот во регистарот","Missing manager register reference","Чл. 18, 113(1), т. 9","Зграда / Building");}else Check(mode=="owners_association"&&BuildingAuditSnapshot.Text(building,"manager_register_reference").Length>0,"management_basis","Недостига регистарски доказ за избраниот начин на управување","Missing registration evidence for the selected management mode","Чл. 18, 54–64","Зграда / Building");
// Like the management contract, the mutual agreement is the latest current final row. Its detailed
// checks run only when it exists.
var mutual=Latest(governance,"mutual_contract",true);Check(mutual!=null,"mutual_contract","Недостига потврден договор за заемни односи","Missing final mutual relations agreement","Чл. 11","Зграда / Building");if(mutual!=null)AuditAgreement(mutual,"mutual_contract",date,Check);
  // payment_due_days must be 1 to 365 inclusive, and it counts only together with a non-empty due
  // clause.
  foreach(var item in new[]{("issuer_name","назив","name"),("issuer_address","адреса","address"),("issuer_tax_number","даночен број","tax number")})Check(BuildingAuditSnapshot.Text(settings,item.Item1).Length>0,"settings_"+item.Item1,"Недостига "+item.Item2+" на издавачот","Missing issuer "+item.Item3,"Чл. 19, 33","Зграда / Building");var due=BuildingAuditSnapshot.Int(settings,"payment_due_days");Check(due>0&&due<=365&&BuildingAuditSnapshot.Text(settings,"payment_due_clause").Length>0,"payment_term","Недостига договорен рок / клаузула за плаќање","Missing contractual payment term / clause","Чл. 23, т. 4","Зграда / Building");
  var kind=BuildingAuditSnapshot.Text(settings,"construction_kind");Check(kind is "reinforced"or"masonry_concrete"or"masonry_wood"or"bondruk"or"wood","construction_kind","Недостига вид на конструкција за резервниот фонд","Missing construction type for reserve calculation","Чл. 44","Зграда / Building");Check(BuildingAuditSnapshot.Text(settings,"data_basis").Length>0&&BuildingAuditSnapshot.Int(settings,"retention_years")>0,"privacy","Недостига основа / рок за чување лични податоци","Missing personal data basis / retention period","Чл. 19(1), т. 14","Зграда / Building");
  // Only accounts with status "ok" that are valid on the as-of date count. Exactly one of each
  // purpose is required. For example, two current regular accounts fail "regular_account", and the
  // separate-accounts comparison is then skipped.
  var accounts=snapshot.Rows("managed_object_bank_accounts",id).Where(a=>BuildingAuditSnapshot.Text(a,"status")=="ok"&&BuildingDeficiencyAudit.InPeriod(a,date,"valid_from","valid_to")).ToList();var regular=accounts.Where(a=>BuildingAuditSnapshot.Text(a,"purpose")=="regular_fund").ToList();var reserve=accounts.Where(a=>BuildingAuditSnapshot.Text(a,"purpose")=="reserve_fund").ToList();Check(regular.Count==1&&BuildingAuditSnapshot.Text(regular[0],"account").Length>0,"regular_account","Потребна е една важечка редовна сметка","One current regular account required","Чл. 42–45","Зграда / Building");Check(reserve.Count==1&&BuildingAuditSnapshot.Text(reserve[0],"account").Length>0,"reserve_account","Потребна е една важечка резервна сметка","One current reserve account required","Чл. 42–45","Зграда / Building");if(regular.Count==1&&reserve.Count==1)Check(BuildingAuditSnapshot.Text(regular[0],"account")!=BuildingAuditSnapshot.Text(reserve[0],"account"),"separate_accounts","Редовната и резервната сметка мора да бидат различни","Regular and reserve accounts must differ","Чл. 42–45","Зграда / Building");
  // The plan period must reach at least one day short of one year after its start and at most five
  // years after it. A plan starting on day S must therefore end between S+1y−1d and S+5y. Evidence
  // can be either a document reference or a non-empty attachments array.
  var plan=Latest(records,"maintenance_plan");Check(plan!=null,"plan","Недостига усвоен тековен план за одржување","Missing adopted current maintenance plan","Чл. 12","Зграда / Building");if(plan!=null){Check(BuildingAuditSnapshot.Date(plan,"date") is{} planDate&&planDate<=date&&(BuildingAuditSnapshot.Text(plan,"document_reference").Length>0||plan["attachments"]is JArray a&&a.Count>0),"plan_evidence","Недостига датиран документ / доказ за усвоениот план","Missing dated evidence for the adopted plan","Чл. 12","Зграда / Building");var start=BuildingAuditSnapshot.Date(plan,"start_date");var end=BuildingAuditSnapshot.Date(plan,"end_date");Check(start is{} ps&&end is{} pe&&pe>=ps.AddYears(1).AddDays(-1)&&pe<=ps.AddYears(5),"plan_period","Планот треба да опфаќа од една до пет години","Maintenance plan must cover one to five years","Чл. 12(1)","Зграда / Building");Check(plan["measures"]is JArray m&&m.Count>0,"plan_measures","Недостигаат мерки во планот","Missing plan measures","Чл. 12(2)","Зграда / Building");Check(governance.Any(g=>BuildingAuditSnapshot.Int(g,"_row_id")==BuildingAuditSnapshot.Int(plan,"decision_id")&&BuildingAuditSnapshot.Text(g,"Kind")=="decision"&&BuildingAuditSnapshot.Text(g,"Outcome")=="accepted"),"plan_decision","Недостига усвоена одлука за планот","Missing adopted plan decision","Чл. 12(4)","Зграда / Building");}
  // An annual report is demanded only once some final management contract started a year or more
  // before the as-of date. The chosen report is the one with the latest end_date among reports
  // dated by then whose end_date falls within the last year.
  if(governance.Any(g=>BuildingAuditSnapshot.Text(g,"Kind")=="management_contract"&&BuildingAuditSnapshot.Date(g,"StartDate")<=date.AddYears(-1))){var annual=records.Where(r=>BuildingAuditSnapshot.Text(r,"kind")=="financial_report"&&BuildingAuditSnapshot.Text(r,"report_kind")=="annual"&&BuildingAuditSnapshot.Date(r,"date") is{} rd&&rd<=date&&BuildingAuditSnapshot.Date(r,"end_date") is{} re&&re>=date.AddYears(-1)).OrderByDescending(r=>BuildingAuditSnapshot.Date(r,"end_date")).FirstOrDefault();Check(annual!=null,"annual_report","Не е заведен годишен извештај за последните 12 месеци","No annual report recorded within the last 12 months","Чл. 31(1)","Зграда / Building");if(annual!=null)Check(BuildingAuditSnapshot.Text(annual,"handover_reference").Length>0&&BuildingAuditSnapshot.Date(annual,"handover_date") is{} handoverDate&&handoverDate<=date,"annual_delivery","Недостига доказ за доставување на годишниот извештај","Missing annual report delivery evidence","Чл. 31(1)","Зграда / Building");}
  // Each current lease in the registry needs a current final lease_contract governance row linked
  // by LeaseID with a non-empty notary clause. The key carries the lease ID, so each lease is
  // reported separately.
  foreach(var l in units.SelectMany(u=>u.Leases).Where(l=>!l.IsArchived&&l.StartDate!=null&&BuildingRecordValidity.InPeriod(l.StartDate,l.EndDate,date)))Check(governance.Any(g=>BuildingAuditSnapshot.Text(g,"Kind")=="lease_contract"&&BuildingAuditSnapshot.Int(g,"LeaseID")==l.ID&&BuildingDeficiencyAudit.InPeriod(g,date,"StartDate","EndDate")&&BuildingAuditSnapshot.Text(g["Clauses"],"notary").Length>0),"notarized_lease_"+l.ID,"Недостига потврден документ за закуп со нотарска заверка","Missing final notarized lease document","Чл. 66(4)",l.ContractNumber);
  AuditUnits(snapshot,id,units,date,Check);
  AuditCosts(snapshot,id,governance,records,date,Check);
  // Only units whose UnitType is "apartment" are counted, whatever their legal part kind.
  return new BuildingAuditResult(units.Count(u=>u.UnitType=="apartment"),issues.Values.ToArray());
 }
/// <summary>
/// Missing bounds are open, and both ends are inclusive. A row with valid_to equal to the as-of
/// date is still in period.
/// </summary>
private static bool InPeriod(JObject row,DateTime date,string from="valid_from",string to="valid_to")=>((BuildingAuditSnapshot.Date(row,from)is null||BuildingAuditSnapshot.Date(row,from)<=date)&&(BuildingAuditSnapshot.Date(row,to)is null||BuildingAuditSnapshot.Date(row,to)>=date));
/// <summary>
/// Only rows with status "final" are parsed. The parsed body is given _row_id and kind from the
/// row's own columns, overwriting any such keys in the JSON. An unreadable row yields a key such as
/// "json_True_7" for governance row 7, because the bool is interpolated as True or False.
/// </summary>
private static List<JObject> ParseBodies(IEnumerable<JObject> rows,bool upper,Action<bool,string,string,string,string,string> check)
{var result=new List<JObject>();foreach(var row in rows.Where(r=>BuildingAuditSnapshot.Text(r,"status")=="final")){try{var doc=JObject.Parse(BuildingAuditSnapshot.Text(row,"body_json"));doc["_row_id"]=BuildingAuditSnapshot.Int(row,"id");doc[upper?"Kind":"kind"]=BuildingAuditSnapshot.Text(row,"kind");result.Add(doc);}catch(JsonException){check(false,$"json_{upper}_{BuildingAuditSnapshot.Int(row,"id")}","Нечитлив потврден запис","Unreadable final record","Чл. 19, 22–33","Документ / Document");}}return result;}
/// <summary>
/// Keys are prefixed with the agreement's row id, so the management and mutual agreements never
/// share keys.
/// </summary>
private static void AuditAgreement(JObject body,string kind,DateTime date,Action<bool,string,string,string,string,string>check){string prefix=$"agreement_{BuildingAuditSnapshot.Int(body,"_row_id")}_",subject=BuildingAuditSnapshot.Text(body,"Number")+" · "+BuildingAuditSnapshot.Text(body,"Title");
 // The agreement date must exist and not be after the as-of date, and the place must be non-empty.
 // A management contract's end must fall from its start to two years after it.
 check(BuildingAuditSnapshot.Date(body,"Date") is {} d&&d<=date&&BuildingAuditSnapshot.Text(body,"Place").Length>0,prefix+"evidence","Нецелосни датум или место","Incomplete date or place","Чл. 22–23",subject);if(kind=="management_contract")check(BuildingAuditSnapshot.Date(body,"StartDate")is {} start&&BuildingAuditSnapshot.Date(body,"EndDate")is {} end&&end>=start&&end<=start.AddYears(2),prefix+"period","Невалиден период на договорот за управување","Invalid management agreement period","Чл. 22(2), 23",subject);
 // Every clause key required for the kind must have non-empty text under Clauses.
 foreach(var key in BuildingGovernanceService.ClauseKeys(kind))check(BuildingAuditSnapshot.Text(body["Clauses"],key).Length>0,prefix+key,"Недостига договорна одредба: "+key,"Missing agreement clause: "+key,kind=="mutual_contract"?"Чл. 11":"Чл. 23",subject);
 // At least one participant must be marked present. Each present participant needs a signature
 // reference and a SignedDate not after the agreement Date; if Date is null, the comparison is
 // false and the check fails. The index i counts all participants, including absent ones.
 var participants=((body["Participants"]as JArray??new JArray()).OfType<JObject>()).ToList();check(participants.Any(p=>p.Value<bool?>("Present")==true),prefix+"signers","Недостигаат заведени потписници","Missing recorded signatories","Чл. 11, 22",subject);foreach(var item in participants.Select((p,i)=>new{p,i}).Where(x=>x.p.Value<bool?>("Present")==true))check(BuildingAuditSnapshot.Date(item.p,"SignedDate") is {} signed&&signed<=BuildingAuditSnapshot.Date(body,"Date")&&BuildingAuditSnapshot.Text(item.p,"SignatureReference").Length>0,prefix+"signature_"+item.i,"Недостига датиран доказ за потпис","Missing dated signature evidence","Чл. 11, 22",subject+" · "+BuildingAuditSnapshot.Text(item.p,"Name"));}

/// <summary>
/// Per-unit checks, plus one building-wide check that special-unit shares sum to 100.
/// </summary>
private static void AuditUnits(BuildingAuditSnapshot snapshot,int building,List<BuildingUnitRecord> units,DateTime date,Action<bool,string,string,string,string,string>check)
{
 // Shares are percentages on a 100 scale, and sums are accepted within ±0.01.
 const int sharingScale=100;
 // Maps active floor ids to floor numbers for the numbering rules. Duplicate floor ids make
 // ToDictionary throw.
 var floors=snapshot.Rows("managed_object_floors",building)
  .Where(BuildingAuditSnapshot.Active)
  .ToDictionary(x=>BuildingAuditSnapshot.Int(x,"id"),x=>BuildingAuditSnapshot.Int(x,"floor_number"));
 // The building total is checked only when every special unit has a positive share. Otherwise the
 // per-unit "share" checks report the gap. For example, shares of 40, 35 and 25.005 total 100.005
 // and pass.
 var special=units.Where(u=>u.LegalPartKind=="special").ToList();if(special.Count>0){if(special.All(u=>u.OwnershipShare is >0))check(Math.Abs(special.Sum(u=>u.OwnershipShare!.Value)-sharingScale)<=0.01m,"building_shares","Збирот на уделите на посебните делови не е 100%","Special-unit ownership shares do not total 100%","Чл. 15–17","Зграда / Building");}
 foreach(var unit in units)
 {
  // Prefixing keys with the unit ID keeps identical check names on different units from colliding
  // in the issue dictionary.
  string prefix="unit_"+unit.ID+"_",subject=unit.UnitNumber+" · "+unit.UnitType;void Unit(bool ok,string key,string mk,string en,string legal)=>check(ok,prefix+key,mk,en,legal,subject);
  Unit(unit.LegalPartKind is"special"or"accessory"or"common"or"special_common","classification","Недостига правна класификација на делот","Missing legal part classification","Чл. 3–8");
  // A failing numbering rule for one unit can fail every apartment or business unit in the same
  // entrance, because Numbering judges the whole entrance.
  Unit(Numbering(unit,units,floors),"numbering","Нецелосно или неправилно нумерирање / поврзување","Incomplete or invalid numbering / part linkage","Чл. 8");
  if(unit.LegalPartKind=="special")
  {
   Unit(unit.AreaM2>0,"area","Недостига позитивна површина","Missing positive area","Чл. 15–17, 113");
   Unit(unit.OwnershipShare is >0 and <=sharingScale,"share","Недостига валиден сопственички удел","Missing valid ownership share","Чл. 15–17");
   // Evidence of the share's source is required unless the share comes from the area method and is
   // not locked.
   if(unit.OwnershipShareMethod!="article_17_area"||unit.OwnershipShareLocked)Unit(!string.IsNullOrWhiteSpace(unit.OwnershipShareSource),"share_source","Недостига документ за посебно утврдениот удел","Missing evidence for the specified ownership share","Чл. 16–17");
   var owners=unit.Parties.Where(p=>!p.IsArchived&&p.Role=="owner"&&BuildingRecordValidity.InPeriod(p.ValidFrom,p.ValidTo,date)).ToList();
   Unit(owners.Count>0,"owners","Недостига важечки сопственик","Missing current owner","Чл. 19(1), т. 14; чл. 113");
   // All current owners need positive shares that sum to 100 within 0.01. For example, 50 and
   // 49.995 pass, while 50 and 49 fail.
   if(owners.Count>0)Unit(owners.All(p=>p.SharePercent is >0)&&Math.Abs(owners.Sum(p=>p.SharePercent??0)-sharingScale)<=0.01m,"owner_shares","Сопственичките удели во делот не се целосни (100%)","Owner shares within the unit do not total 100%","Чл. 15–17");
   Unit(!string.IsNullOrWhiteSpace(unit.TitleDeedNumber)&&!string.IsNullOrWhiteSpace(unit.CadastralMunicipality)&&!string.IsNullOrWhiteSpace(unit.CadastralParcel),"cadastre","Недостигаат катастарски податоци / имотен лист","Missing cadastral / title-deed data","Чл. 113");
   var holders=unit.InvoiceHolders.Where(h=>!h.IsArchived&&BuildingRecordValidity.InPeriod(h.ValidFrom,h.ValidTo,date)).ToList();
   // Exactly one current invoice holder is allowed. It must point to a current, non-archived owner
   // or tenant party of this same unit.
   Unit(holders.Count==1&&unit.Parties.Any(p=>p.ID==holders[0].PartyID&&!p.IsArchived&&p.Role is"owner"or"tenant"&&BuildingRecordValidity.InPeriod(p.ValidFrom,p.ValidTo,date)),"holder","Недостига единствен важечки носител на фактура","Missing a single valid invoice holder","Чл. 15, 33");
   // A rented unit needs exactly one current lease that has a contract number and whose tenant is
   // a current tenant party of the unit. Two such leases fail just as zero do.
   if(unit.UsageStatus=="rented")Unit(unit.Leases.Count(l=>!l.IsArchived&&l.StartDate!=null&&BuildingRecordValidity.InPeriod(l.StartDate,l.EndDate,date)&&!string.IsNullOrWhiteSpace(l.ContractNumber)&&unit.Parties.Any(p=>p.ID==l.TenantPartyID&&p.Role=="tenant"&&!p.IsArchived&&BuildingRecordValidity.InPeriod(p.ValidFrom,p.ValidTo,date)))==1,"lease","Недостига единствен важечки закуп со закупец","Missing a single current lease and tenant","Чл. 66–67");
  }
  if(unit.LegalPartKind=="accessory")Unit(unit.AreaM2>0,"area","Недостига површина на споредниот дел","Missing accessory-part area","Чл. 4, 113");
  // Every beneficiary ID must be a special unit in this building's registry. An empty list fails.
  if(unit.LegalPartKind=="special_common")Unit(unit.BeneficiaryUnitIDs.Count>0&&unit.BeneficiaryUnitIDs.All(id=>special.Any(s=>s.ID==id)),"beneficiaries","Недостигаат важечки корисници на посебниот заеднички дел","Missing valid special-common-part beneficiaries","Чл. 6–8, 15–17");
  // Keys omit an underscore before "name", so party 12 of unit 5 gives "unit_5_party_12name".
  // Evidence is demanded only for owners and authorized representatives, and the submission check
  // runs for every current party.
  foreach(var p in unit.Parties.Where(p=>!p.IsArchived&&BuildingRecordValidity.InPeriod(p.ValidFrom,p.ValidTo,date)))
  {Unit(!string.IsNullOrWhiteSpace(p.DisplayName),"party_"+p.ID+"name","Недостига име / назив на лице","Missing person / company name","Чл. 113");if(p.Role is"owner"or"authorized_representative")Unit(BuildingRecordValidity.Evidence(p,date),"party_"+p.ID+"evidence","Недостига доказ за сопственик / полномошник: "+p.DisplayName,"Missing owner / representative evidence: "+p.DisplayName,"Чл. 19, 113");Unit(Submission(p.MunicipalSubmissionStatus,p.MunicipalSubmissionDate,p.MunicipalSubmissionReference,date),"party_"+p.ID+"submission","Недостига доказ за општинско доставување: "+p.DisplayName,"Missing municipal submission evidence: "+p.DisplayName,"Чл. 114");}
  foreach(var l in unit.Leases.Where(l=>!l.IsArchived&&l.StartDate!=null&&BuildingRecordValidity.InPeriod(l.StartDate,l.EndDate,date)))
  {Unit(!string.IsNullOrWhiteSpace(l.DocumentReference),"lease_reference_"+l.ID,"Недостига поврзан документ/архивски број за закупот: "+l.ContractNumber,"Missing linked document/archive reference for lease: "+l.ContractNumber,"Чл. 66–67, 113");Unit(Submission(l.MunicipalSubmissionStatus,l.MunicipalSubmissionDate,l.MunicipalSubmissionReference,date),"lease_submission_"+l.ID,"Недостига доказ за доставување на закупот","Missing lease submission evidence","Чл. 67, 114");}
  // Every unit, whatever its kind, needs a "compliant" assessment with a source and an assessor.
  // The verification's calendar date must not be after the as-of date.
  Unit(unit.ComplianceStatus=="compliant"&&!string.IsNullOrWhiteSpace(unit.VerificationSource)&&!string.IsNullOrWhiteSpace(unit.VerifiedBy)&&unit.VerifiedTime.HasValue&&unit.VerifiedTime.Value.Date<=date,"assessment","Недостига позитивна стручна оцена со документ, проверувач и датум","Missing positive expert assessment with evidence, assessor and date","Чл. 7–8; Правилник, чл. 1–3");
  // Blank technical details and unreadable JSON report the same key, so at most one of the two
  // appears per unit.
  if(string.IsNullOrWhiteSpace(unit.TechnicalDetailsJson))Unit(false,"technical_details","Недостигаат технички детали за применливите проверки","Missing technical data for applicable checks","Правилник, чл. 1–3");else try
  {
   var payload=JObject.Parse(unit.TechnicalDetailsJson);
   // Validate runs twice on the same payload. The first call returns texts and fills mkIssues,
   // whose entries become key suffixes. The second call supplies a selector that returns its
   // second argument and no list, and its results are read as the English texts. The two lists are
   // paired by index.
   var mkIssues=new List<string>();var mk=BuildingTechnicalValidation.Validate(unit,payload,units,null,mkIssues);var en=BuildingTechnicalValidation.Validate(unit,payload,units,(_,english)=>english,null);
   foreach(var item in mk.Select((m,i)=>(m,i)))Unit(false,"technical_"+mkIssues[item.i],item.m,en[item.i],"Правилник, чл. 2–3; Закон, чл. 7–8");
  }
  catch(JsonException){Unit(false,"technical_details","Нечитливи технички детали","Unreadable technical details","Правилник, чл. 1–3");}
 }
}
/// <summary>
/// "not_required" always passes. "submitted" passes only with a date whose day is not after the
/// as-of date and a non-blank reference. Every other status fails.
/// </summary>
private static bool Submission(string status,DateTime? at,string reference,DateTime date)=>status=="not_required"||status=="submitted"&&at is not null&&at.Value.Date<=date&&!string.IsNullOrWhiteSpace(reference);
/// <summary>
/// Numbering rules: accessories extend their parent's number by one letter. Apartment and business
/// special units must be numbered in ascending order through their entrance.
/// </summary>
private static bool Numbering(BuildingUnitRecord unit,List<BuildingUnitRecord> units,Dictionary<int,int> floors)
{
 if(string.IsNullOrWhiteSpace(unit.UnitNumber))return false;
 // An accessory must point to a special parent, and its number must be the parent's number plus
 // exactly one trailing character from the fixed letter set. The prefix is compared ordinally, so
 // case matters.
 if(unit.LegalPartKind=="accessory")return units.Any(p=>p.ID==unit.ParentUnitID&&p.LegalPartKind=="special"&&unit.UnitNumber.StartsWith(p.UnitNumber,StringComparison.Ordinal)&&unit.UnitNumber.Length==p.UnitNumber.Length+1&&"абвгдѓежзѕијклљмнњопрстќуфхцчџш".Contains(unit.UnitNumber[^1]));
 // Common parts and special units of other types need only a non-blank number.
 if(!(unit.LegalPartKind=="special"&&unit.UnitType is"apartment"or"business"))return true;
 // The unit needs an entrance, an active floor and a position. Negative floor numbers fail, so
 // underground units of these types never pass.
 if(unit.EntranceID==null||unit.FloorID==null||unit.PositionFromLeft==null||!floors.ContainsKey(unit.FloorID.Value)||floors[unit.FloorID.Value]<0)return false;
 // Siblings are the apartment and business special units of the same entrance on active
 // non-negative floors. They are ordered by floor number, then by position from the left.
 if(!int.TryParse(unit.UnitNumber,out _))return false;var sibling=units.Where(u=>u.LegalPartKind=="special"&&u.UnitType is"apartment"or"business"&&u.EntranceID==unit.EntranceID&&u.FloorID!=null&&floors.ContainsKey(u.FloorID.Value)&&u.PositionFromLeft!=null&&floors[u.FloorID.Value]>=0).OrderBy(u=>floors[u.FloorID!.Value]).ThenBy(u=>u.PositionFromLeft).ToList();
 // One non-numeric sibling number fails the whole entrance. On each floor the positions must be
 // exactly 1..n; for example, positions 1 and 3 on one floor fail.
 if(sibling.Any(u=>!int.TryParse(u.UnitNumber,out _)))return false;foreach(var level in sibling.GroupBy(u=>u.FloorID))if(!level.Select(u=>u.PositionFromLeft!.Value).Order().SequenceEqual(Enumerable.Range(1,level.Count())))return false;
 // Numbers must strictly increase along the floor-then-position order. For example, floor 0
 // numbered 1, 2 and floor 1 numbered 3, 4 pass. Swapping 3 and 4 fails every unit in the
 // entrance.
 return sibling.Any(u=>u.ID==unit.ID)&&sibling.Select(u=>int.Parse(u.UnitNumber)).Zip(sibling.Skip(1).Select(u=>int.Parse(u.UnitNumber)),(a,b)=>a<b).All(x=>x);
}
}
