/*
 * Stores whether a standard item's amount applies per unit or per entrance, using one settings row
 * per item. Reads match the key pattern, and writes insert or update and then re-read to confirm.
 */
using BrileTra.Infrastructure;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using root;
namespace BrileTra.Services;
internal static class StandardItemAmountScope {
 internal const string ReadFilter="section='velrimex.billing' and key0 like 'velrimex.standard_item.%.amount_scope'";
 internal static string Key(int id)=>$"velrimex.standard_item.{id}.amount_scope";
 /// <summary>
 /// A missing setting, or any value other than "per_unit", counts as not per unit.
 /// </summary>
 internal static bool PerUnit(IEnumerable<JObject> settings,int id)=>settings.FirstOrDefault(row=>row.Value<string>("key0")==Key(id))?.Value<string>("value")=="per_unit";
 /// <summary>
 /// The filter is built only from the validated numeric id. Duplicate rows abort before writing,
 /// and the second read must find exactly one row holding the new scope, or the save throws.
 /// </summary>
 internal static async Task SaveAsync(RootGateway gateway,User_Connection connection,int id,string scope){if(id<=0 || scope is not ("per_unit" or "entrance")) throw new ArgumentException("Invalid item amount scope.");const string section="velrimex.billing";var key=Key(id);var filter="section='"+section+"' and key0='"+key+"'";var current=await gateway.ReadRowsAsync(connection,"my_settings",filter,"","");if(current.Count>1)throw new InvalidOperationException("Постојат повеќе подесувања за износот. Освежете ги податоците.");if(current.Count==0)await gateway.InsertAsync(connection,"my_settings",new Dictionary<string,object>{["section"]=section,["key0"]=key,["value"]=scope});else await gateway.UpdateAsync(connection,"my_settings",current[0].Value<int>("id"),new Dictionary<string,object>{["value"]=scope});var after=await gateway.ReadRowsAsync(connection,"my_settings",filter,"","");if(after.Count!=1 || after[0].Value<string>("value")!=scope)throw new InvalidOperationException("Изборот за износот не е потврден. Освежете ги податоците.");}}
