/*
 * Validates a tool call's arguments and returns a cloned object. The general operation tool cannot
 * request roster counts or a cutoff. The roster-count tool accepts only four keys and gets every
 * other option pinned to fixed values.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
namespace BrileTra.Services;
internal static class RootyToolRequest {
internal static JObject Normalize(string name,JObject arguments){
 if(name=="velrimex_operation"){
  // Roster counts must go through the dedicated tool, and any non-null cutoff is rejected here.
  if(arguments.Value<string>("operation")=="roster_counts" || arguments["cutoff"]?.Type is not (null or JTokenType.Null)) throw new RootyException("failed");
  return (JObject)arguments.DeepClone();
 }
 if(name!="velrimex_roster_counts") throw new RootyException("failed");
 var allowed=new[]{"building_id","entrance_id","unit_number","group_by"};
 // group_by is required and must be "holder" or "unit"; unknown keys fail.
 if(arguments.Properties().Any(p=>!allowed.Contains(p.Name)) || arguments.Value<string>("group_by") is not ("holder" or "unit")) throw new RootyException("failed");
 var normalized=(JObject)arguments.DeepClone();
 normalized["operation"]="roster_counts";normalized["cutoff"]=null;normalized["period"]=null;normalized["fund"]="all";normalized["threshold"]=null;normalized["payment_state"]="all";normalized["overdue_only"]=false;
 return normalized;}}
