using System;
using System.Text.Json.Serialization;
using TranslateX.Core.Utils;

namespace BrileTra.Services
{
  #region XNetVelriMex Database Records

  /// <summary>
  /// Positional record, so equality compares every field, including DatabasePassword. BankAmount
  /// and HadisenAmount are non-nullable and default to zero when absent; InternalId is the only
  /// optional constructor parameter and defaults to null.
  /// </summary>
  public sealed record XNetVelriMexConnection
  (
    int Id,
    int UserId,
    int? CompanyRowId,
    string? CompanyId,
    bool? UserOk,
    bool? CompanyOk,
    short? Role,
    short? WarehouseId,
    string? ShortName,
    string? ServerAddress,
    string? Database,
    DateTime? ExpireDate,
    string? LocalIp,
    bool? Archived,
    bool? Public,
    short? Requested,
    string? Description,
    short? Industry,
    short? ConnectionType,
    string? Address,
    string? City,
    string? Country,
    string? Phone,
    string? Mail,
    decimal BankAmount,
    decimal HadisenAmount,
    string? DatabaseUsername,
    string? DatabasePassword,
    int? Cost,
    string? Logo,
    int? InternalId = default
  );

  #endregion

  #region Request/Response Records

  /// <summary>
  /// All fields are non-nullable; LanguageId is a byte, limiting values to 0–255.
  /// </summary>
  public sealed record XNetUserRegistrationRequest
  (
    string Name,
    string Surname,
    string Username,
    string Password,
    string Phone,
    string Email,
    byte LanguageId
  );

  #endregion
}
