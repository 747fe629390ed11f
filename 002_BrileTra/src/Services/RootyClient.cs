/*
 * Defines a message record with an optional result, a reply pairing an answer with JSON arguments,
 * and an exception whose message is a bare code.
 */
using Newtonsoft.Json.Linq;
using System;

namespace BrileTra.Services;

internal sealed record RootyMessage(string Role, string Content, RootyResult? Result = null);
internal sealed record RootyReply(string Answer, JObject Arguments);

internal sealed class RootyException : Exception
{
    public RootyException(string code) : base(code) { }
}
