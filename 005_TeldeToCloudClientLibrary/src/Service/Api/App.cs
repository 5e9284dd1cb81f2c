/*
 * Wraps the App endpoints of the cloud API. Each method passes RequestBlock an HTTP method, a URL
 * built by GetFullUrl and a callback. The callback writes a JSON body and reads the reply, which
 * is either parsed into a result or discarded. Hello and Unlink limit the reply wait with their
 * own ten-second cancellation, while the other calls pass no token.
 */
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.App;
using System.Net.Http;
using System.Threading;
using TeldeTo.Cloud.ClientLibrary.Comm.Info;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api;

internal class App : TokenHttpApiBase
{
	/// <summary>
	/// The URI is rebuilt on every read, so each request uses whatever Naming.Host holds at the
	/// time of the call.
	/// </summary>
	protected override Uri BaseUri => new Uri("https://" + Naming.Host + "/Api/v3/App");

	public HelloReturnInfo Hello(HelloInfo info)
	{
		return RequestBlock(HttpMethod.Post, GetFullUrl("/Hello"), (HttpRequestMessage request) => {
			SendJson(request, info);
			// The source is disposed when the callback returns, after GetJsonResponse has produced
			// its result, so the ten-second limit covers only this reply.
			using var cancelTimeout = new CancellationTokenSource(TimeSpan.FromSeconds(10.0));
			return GetJsonResponse<HelloReturnInfo>(request, null, cancelTimeout.Token);
		});
	}

	public void Unlink()
	{
		RequestBlock(HttpMethod.Post, GetFullUrl("/Unlink"), (HttpRequestMessage request) => {
			SendJson(request, new { });
			using var cancelTimeout = new CancellationTokenSource(TimeSpan.FromSeconds(10.0));
			GetBlankResponse(request, null, cancelTimeout.Token);
		});
	}

	public GlobalStateInfo GetGlobalState()
	{
		return RequestBlock(HttpMethod.Get, GetFullUrl("/GetGlobalState"), (HttpRequestMessage request) => {
			// Even this GET carries an empty JSON object as its body, the same as Unlink and
			// ClearAll.
			SendJson(request, new { });
			return GetJsonResponse<GlobalStateInfo>(request);
		});
	}

	public void Error(string errorType, System.Exception exception)
	{
		RequestBlock(HttpMethod.Post, GetFullUrl("/Error"), delegate(HttpRequestMessage request)
		{
			// ToString keeps the stack trace and type name that Message lacks; InnerError stays
			// null when the exception has no inner exception.
			SendJson(request, new ErrorInfo
			{
				ErrorType = errorType,
				ErrorMessage = exception.Message,
				Error = exception.ToString(),
				InnerError = exception.InnerException?.ToString()
			});
			GetBlankResponse(request);
		});
	}

	/// <summary>
	/// Overload for failures without an exception: only the type and message are sent, and Error
	/// and InnerError stay unset.
	/// </summary>
	public void Error(string errorType, string message)
	{
		RequestBlock(HttpMethod.Post, GetFullUrl("/Error"), delegate(HttpRequestMessage request)
		{
			SendJson(request, new ErrorInfo
			{
				ErrorType = errorType,
				ErrorMessage = message
			});
			GetBlankResponse(request);
		});
	}
}
