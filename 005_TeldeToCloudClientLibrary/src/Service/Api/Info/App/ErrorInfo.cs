/*
 * Carries error details as four optional strings with no behavior of its own, so a reader must
 * allow any of them to be null.
 */
namespace TeldeTo.Cloud.ClientLibrary.Service.Api.Info.App;

internal class ErrorInfo
{
    public string? ErrorType { get; set; }
    public string? ErrorMessage { get; set; }
    public string? Error { get; set; }
    public string? InnerError { get; set; }
}
