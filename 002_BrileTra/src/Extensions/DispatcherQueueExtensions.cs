using Microsoft.UI.Dispatching;

namespace BrileTra;

/// <summary>
/// Runs asynchronous work on a dispatcher queue and completes when that work has (the
/// CommunityToolkit helper of the same name is not part of this build).
/// </summary>
internal static class DispatcherQueueExtensions
{
    internal static Task EnqueueAsync(this DispatcherQueue queue, Func<Task> function)
    {
        var completion = new TaskCompletionSource(TaskCreationOptions.RunContinuationsAsynchronously);
        if (!queue.TryEnqueue(async () =>
        {
            try { await function(); completion.SetResult(); }
            catch (Exception exception) { completion.SetException(exception); }
        }))
            completion.SetException(new InvalidOperationException("The dispatcher queue did not accept the work."));
        return completion.Task;
    }
}
