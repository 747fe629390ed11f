/*
 * Describes a table read as a table name plus optional filter, order and limit strings, and
 * exposes each returned JSON array as typed rows by its position.
 */
using Newtonsoft.Json.Linq;

namespace BrileTra.Infrastructure;

public sealed record TableReadQuery(
    string Table,
    string Filter = "",
    string Order = "",
    string Limit = "");

public sealed class TableReadBatch
{
    private readonly IReadOnlyList<JArray> _tables;

    internal TableReadBatch(IReadOnlyList<JArray> tables) => _tables = tables;

    public IReadOnlyList<T> Rows<T>(int index)
        => _tables[index].ToObject<List<T>>() ?? [];

    public IReadOnlyList<JObject> Rows(int index)
        => Rows<JObject>(index);
}
