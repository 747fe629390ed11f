/*
 * Helpers for invoice debt reporting. They build an invoice filter and hash payer identities,
 * round money, and sum outstanding amounts into debtor groups or monthly unpaid and partial sets.
 * They also fingerprint a header with its payments and read JSON fields with neutral defaults.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
namespace BrileTra.Services;
internal static class RootyFinance {
internal static string InvoiceItemFilter(IEnumerable<int> ids) {
 var v=ids.Distinct().ToArray();
 // Duplicates are removed before the range check, so [5,5,7] counts as two IDs and yields "uid in
 // (5,7) and coalesce(archived,0)=0"; a NULL archived value counts as not archived.
 if(v.Length<1 || v.Length>100 || v.Any(id=>id<=0)) throw new ArgumentException("Expected 1–100 positive invoice IDs.");
 return "uid in ("+string.Join(',',v)+") and coalesce(archived,0)=0";
}
internal static string RecipientIdentity(string type, string personalId, string taxNumber, int legacyResidentId) {
 var stable=(type == "company" ? taxNumber : personalId).Trim();
 // Companies are keyed by tax number and everyone else by personal ID. When that is blank, a
 // positive legacy ID gives e.g. "resident:42"; otherwise the result is empty.
 var raw=stable.Length>0 ? type+":"+stable : legacyResidentId>0 ? "resident:"+legacyResidentId : "";
 // An empty identity stays empty rather than being hashed, which is what the holder filter in
 // Debtors tests for.
 return raw.Length==0 ? "" : Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(raw)));
}
/// <summary>
/// Midpoints round away from zero: 2.345 becomes 2.35 and -2.345 becomes -2.35.
/// </summary>
internal static decimal Money(decimal n) => Math.Round(n,2,MidpointRounding.AwayFromZero);
/// <summary>
/// Overpayment never produces negative debt: charged 100, received 120 gives 0.
/// </summary>
internal static decimal Debt(decimal charged, decimal received) => Math.Max(0m,Money(charged-received));
/// <summary>
/// Reserve debt never exceeds the total: total 30, reserve charged 50, received 10 gives min(30,
/// 40) = 30.
/// </summary>
internal static decimal ReserveDebt(decimal totalDebt, decimal charged, decimal received) => Math.Min(totalDebt,Debt(charged,received));
/// <summary>
/// "regular" is the outstanding amount minus the reserve part; any other fund value uses the full
/// outstanding amount.
/// </summary>
internal static decimal Amount(RootyRow r,string fund)=>fund=="reserve"?r.ReserveOutstanding:fund=="regular"?r.Outstanding-r.ReserveOutstanding:r.Outstanding;
internal static string Group(RootyRow r,string grouping)=>grouping=="invoice"?$"{r.BuildingId}/{r.InvoiceUid}":grouping=="holder"?r.Identity:$"{r.BuildingId}/{r.UnitId}";
/// <summary>
/// Invoice grouping keeps every row, holder grouping drops rows without identity, and unit grouping
/// drops UnitId ≤ 0. A group must exceed the threshold strictly and is sorted by that same sum,
/// largest first.
/// </summary>
internal static List<IGrouping<string,RootyRow>> Debtors(IEnumerable<RootyRow> rows,string grouping,string fund,decimal threshold)=>rows.Where(r=>grouping=="invoice"||(grouping=="holder"?r.Identity.Length>0:r.UnitId>0)).GroupBy(r=>Group(r,grouping)).Where(g=>g.Sum(r=>Amount(r,fund))>threshold).OrderByDescending(g=>g.Sum(r=>Amount(r,fund))).ToList();
/// <summary>
/// A unit group with positive outstanding and zero received is unpaid; with some received it is
/// partial. Groups with no outstanding land in neither list.
/// </summary>
internal static (List<IGrouping<(int,int),RootyRow>> Unpaid,List<IGrouping<(int,int),RootyRow>> Partial) Monthly(IEnumerable<RootyRow> rows){var all=rows.Where(r=>r.UnitId>0).GroupBy(r=>(r.BuildingId,r.UnitId)).ToList();return(all.Where(g=>g.Sum(r=>r.Outstanding)>0 && g.Sum(r=>r.Received)==0).ToList(),all.Where(g=>g.Sum(r=>r.Outstanding)>0 && g.Sum(r=>r.Received)>0).ToList());}
/// <summary>
/// Payments are ordered by "id" so input order does not change the hash; the compact header and
/// each compact payment are joined by newlines.
/// </summary>
internal static string Fingerprint(JObject header,IEnumerable<JObject> payments)=>Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(header.ToString(Formatting.None)+"\n"+string.Join("\n",payments.OrderBy(x=>x.Value<int>("id")).Select(x=>x.ToString(Formatting.None))))));
/// <summary>
/// Only the date part is kept; a missing or unparsable value gives null.
/// </summary>
internal static DateTime? Date(JToken row,string key)=>DateTime.TryParse(row?[key]?.ToString(),System.Globalization.CultureInfo.InvariantCulture,System.Globalization.DateTimeStyles.RoundtripKind,out var d)?d.Date:null;
internal static int Id(JToken row,string key)=>row?.Value<int?>(key)??0;
internal static decimal Num(JToken row,string key)=>row?.Value<decimal?>(key)??0m;
internal static string Text(JToken row,string key)=>row?.Value<string>(key)?.Trim()??"";
/// <summary>
/// A missing key or a non-array value yields an empty sequence, and non-object elements are
/// skipped.
/// </summary>
internal static IEnumerable<JObject> Rows(JToken data,string key)=>((data?[key] as JArray)??[]).OfType<JObject>();}
