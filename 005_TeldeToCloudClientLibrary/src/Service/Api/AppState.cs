/*
 * Client for the AppState endpoints, which clear one entry, clear all entries or store a value.
 * Set turns any object into BSON with a serializer built once from the constructor's settings,
 * while SetBson takes bytes that are already encoded. Both send the same multipart form to /Set,
 * holding the SetInfo as JSON plus a file part named "value", so the server gets one shape from
 * either path.
 */
using TeldeTo.Cloud.ClientLibrary.Service.Api.Base;
using System;
using System.Net.Http;
using Newtonsoft.Json;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Info.AppState;
using System.IO;
using TeldeTo.Cloud.ClientLibrary.Service.Api.Json;

namespace TeldeTo.Cloud.ClientLibrary.Service.Api;

internal class AppState : TokenHttpApiBase
{
	private JsonSerializerSettings _jsonSettings;

	private JsonSerializer _serializer;

	protected override Uri BaseUri => new Uri("https://" + Naming.Host + "/Api/v3/AppState");

	public JsonSerializer Serializer => _serializer;

	public AppState(JsonSerializerSettings jsonSettings = null)
	{
		_jsonSettings = jsonSettings;
		// CreateDefault accepts null, so with no argument the serializer uses Json.NET defaults;
		// Serializer exposes this same instance.
		_serializer = JsonSerializer.CreateDefault(jsonSettings);
	}

	public void Clear(ClearInfo info)
	{
		RequestBlock(HttpMethod.Post, GetFullUrl("/Clear"), delegate(HttpRequestMessage request)
		{
			SendJson(request, info);
			GetBlankResponse(request);
		});
	}

	public void ClearAll()
	{
		RequestBlock(HttpMethod.Post, GetFullUrl("/ClearAll"), delegate(HttpRequestMessage request)
		{
			SendJson(request, new { });
			GetBlankResponse(request);
		});
	}

	public void Set(SetInfo info, object value)
	{
		RequestBlock(HttpMethod.Post, GetFullUrl("/Set"), delegate(HttpRequestMessage request)
		{
			SendFormMultipart(request, delegate(IPostMultipartSetupActions setup)
			{
				setup.AddJsonObject(info);
				MemoryStream valueStream = new MemoryStream();
				// CloseOutput is false so disposing the writer leaves valueStream open for
				// AttachFile, and the flush pushes any buffered BSON into the stream before that.
				using (SafeBsonDataWriter safeBsonDataWriter = new SafeBsonDataWriter(valueStream)
				{
					CloseOutput = false
				})
				{
					_serializer.Serialize(safeBsonDataWriter, value);
					((JsonWriter)safeBsonDataWriter).Flush();
				}
				setup.AttachFile("value", "value.bson", valueStream);
			});
			GetBlankResponse(request);
		});
	}

	public void SetBson(SetInfo info, byte[] bson)
	{
		RequestBlock(HttpMethod.Post, GetFullUrl("/Set"), delegate(HttpRequestMessage request)
		{
			SendFormMultipart(request, delegate(IPostMultipartSetupActions setup)
			{
				setup.AddJsonObject(info);
				// The stream wraps the caller's array directly, starting at its first byte.
				MemoryStream valueStream = new MemoryStream(bson)
				{
					Position = 0L
				};
				setup.AttachFile("value", "value.bson", valueStream);
			});
			GetBlankResponse(request);
		});
	}
}
