namespace BrileTra.Services;

/// <summary>
/// One support ticket as FeedbackService lists it; the texts are the server's, unchanged.
/// </summary>
public sealed class FeedbackTicketRow
{
    public long Id { get; init; }
    public string Uid { get; init; } = string.Empty;
    public string Title { get; init; } = string.Empty;
    public string Status { get; init; } = string.Empty;
    public string Priority { get; init; } = string.Empty;
    public string Updated { get; init; } = string.Empty;
    public string LastMessage { get; init; } = string.Empty;
}

/// <summary>
/// One message of a ticket. ReadAt changes in place when FeedbackService.MarkReadAsync gets the
/// server's read receipts.
/// </summary>
public sealed class FeedbackMessageRow
{
    public long Id { get; init; }
    public string AuthorType { get; init; } = string.Empty;
    public string Author { get; init; } = string.Empty;
    public string Body { get; init; } = string.Empty;
    public string Created { get; init; } = string.Empty;
    public string? ReadAt { get; set; }
    public string ReadLabel { get; init; } = string.Empty;
    public string UnreadLabel { get; init; } = string.Empty;
    public bool IsOwn { get; init; }
}
