/*
 * String codes for a municipal submission: pending, submitted or not required.
 */
namespace BrileTra.Models;

public static class MunicipalSubmissionStatuses
{
    public const string Pending = "pending";
    public const string Submitted = "submitted";
    public const string NotRequired = "not_required";
}
