using System;
using System.Text.Json.Serialization;

namespace BrileTra.Services
{
  #region XNetVelriMex Database Records

  /// <summary>
  /// Positional record, so equality compares every field, including DatabasePassword. BankAmount
  /// and HadisenAmount are non-nullable and default to zero when absent; InternalId and the company's
  /// whole name, number, PID and tax number are optional and default to null.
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
    int? InternalId = default,
    string? WholeName = default,
    string? Number = default,
    string? Pid = default,
    string? TaxNumber = default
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
