/*
 * Adds an EnsureSuccess check for HTTP responses that keeps the failed response reachable, and a
 * content copy that reports progress as a fraction of Content-Length.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;

namespace TeldeTo.Cloud.ClientLibrary.Extensions;

public static class HttpClientExtensions
{
    /// <summary>
    /// Returns the response unchanged on success. On failure it throws a new HttpRequestException
    /// that keeps the error kind, message and status code, with an HttpResponseException wrapping
    /// the response as its inner exception.
    /// </summary>
    public static HttpResponseMessage EnsureSuccess(this HttpResponseMessage response)
    {
        if (!response.IsSuccessStatusCode)
        {
            try
            {
                response.EnsureSuccessStatusCode();
            }
            catch (HttpRequestException ex)
            {
                throw new HttpRequestException(ex.HttpRequestError, ex.Message,
                                                new Service.Api.Base.HttpResponseException(
                                                    response
                                                ),
                                                ex.StatusCode);
            }
        }

        return response;
    }
    public static async Task CopyToAsync(this HttpContent content,
                                         Stream destination,
                                         IProgress<double> progress,
                                         CancellationToken cancellationToken)
    {
        // Without a Content-Length there is no total to divide by, so the content is copied
        // without any progress reports.
        if (content.Headers.ContentLength is null)
        {
            await content.CopyToAsync(destination, cancellationToken);

            return;
        }

        long totalBytes = content.Headers.ContentLength.Value;
        int bytesRead;
        long totalBytesRead = 0;

        await using Stream stream = await content.ReadAsStreamAsync(cancellationToken);
        Stopwatch progressSw = Stopwatch.StartNew();
        byte[] buffer = new byte[100 * 1024];

        while ((bytesRead = await stream.ReadAsync(buffer, cancellationToken)) > 0)
        {
            await destination.WriteAsync(buffer, 0, bytesRead, cancellationToken);

            totalBytesRead += bytesRead;
            // Progress is a fraction, not a percentage; for example 51200 bytes read of 204800
            // gives 0.25.
            double currentPercent = ((double)totalBytesRead) / totalBytes;
            // Reports are limited to about one every 250 ms, except when the fraction is exactly 0
            // or 1.
            if (currentPercent == 0 || currentPercent == 1 || progressSw.ElapsedMilliseconds >= 250)
            {
                progress.Report(currentPercent);
                progressSw.Restart();
            }
        }

        // A final report of 1 always follows the loop, so 1 can be reported twice.
        progress.Report(1);
    }
}
