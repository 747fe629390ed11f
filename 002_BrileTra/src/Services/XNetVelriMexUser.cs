/*
 * Immutable user profile record with contact details, a confirmed flag, an optional Birthday and a
 * read-only list of connections.
 */
using System;
using System.Collections.Generic;

namespace BrileTra.Services;

/// <summary>
/// Record equality checks Connections with the list's own Equals, which for ordinary lists compares
/// references, not elements.
/// </summary>
public sealed record XNetVelriMexUser(
    int Id,
    string Name,
    string Surname,
    string Username,
    string Pid,
    string Address,
    string City,
    string Country,
    string Phone,
    string Email,
    byte LanguageId,
    bool Confirmed,
    DateTime? Birthday,
    string ProfilePicture,
    IReadOnlyList<XNetVelriMexConnection> Connections);
