/*
 * Immutable records that carry a user registration result and a country and city catalog; each
 * city points to its country by CountryId and CountryCode, and both kinds carry several name
 * fields, an active flag and a sort order.
 */
using System.Collections.Generic;

namespace BrileTra.Services;

public sealed record XNetUserRegistrationData(
    int UserId,
    string Username,
    string Email,
    bool Confirmed,
    string EmailDelivery);

public sealed record XNetCountryCityCatalog(
    IReadOnlyList<XNetCountry> Countries,
    IReadOnlyList<XNetCity> Cities);

public sealed record XNetCountry(
    int Id,
    string Code,
    string Name,
    string NameMk,
    string NameEn,
    string NameSq,
    bool Active,
    int SortOrder);

public sealed record XNetCity(
    int Id,
    int CountryId,
    string CountryCode,
    string Name,
    string NameMk,
    string NameEn,
    string NameSq,
    bool Active,
    int SortOrder);
