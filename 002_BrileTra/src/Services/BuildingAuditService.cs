/*
 * Declares immutable records for a deficiency made of five strings and for an audit result pairing
 * an apartment count with deficiencies.
 */
using BrileTra.Infrastructure;
using BrileTra.Models;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Services;

internal sealed record BuildingDeficiency(
    string Key,
    string Mk,
    string En,
    string Legal,
    string Subject);

internal sealed record BuildingAuditResult(
    int Apartments,
    IReadOnlyList<BuildingDeficiency> Deficiencies);
