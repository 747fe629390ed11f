using Newtonsoft.Json.Linq;

namespace BrileTra.Services;

/// <summary>Incoming documents made of line items (material and expense documents).</summary>
public static class LineItemsDocuments
{
    /// <summary>
    /// Readies a document for saving: its kind is the section it is edited in, a blank currency
    /// is MKD, and it carries who changed it last (and who made it, when it is new).
    /// </summary>
    public static void PrepareDocumentForPersistence(JObject document, string section, int userId, string userName)
    {
        if (string.IsNullOrWhiteSpace(document.Value<string>("document_kind"))) document["document_kind"] = section;
        if (string.IsNullOrWhiteSpace(document.Value<string>("currency"))) document["currency"] = "MKD";
        if ((document.Value<int?>("id") ?? 0) <= 0)
        {
            document["created_user_id"] = userId;
            document["created_user_name"] = userName;
        }
        document["updated_user_id"] = userId;
        document["updated_user_name"] = userName;
        if (document["items"] is not JArray) document["items"] = new JArray();
        if (document["attachments"] is not JArray) document["attachments"] = new JArray();
    }
}
