/*
 * Implements the submit command. The user first accepts the terms, then the account is resolved,
 * trying the local service over RPC and then an OAuth lookup against the cloud API. The user
 * confirms the enabled data collections, each one is run, and the resulting zips can be inspected
 * and confirmed. Each zip is then saved to disk or uploaded under a shared timestamp. Options can
 * bypass each prompt, and declining any prompt throws OperationCanceledException. Once the
 * collections are built, a finally block disposes each of them; the RPC service and temp workspace
 * are disposed by using declarations when Run returns.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Net.Http.Json;
using System.Threading;
using System.Threading.Tasks;
using TeldeTo.Cloud.TroubleshootCommands.Api;
using TeldeTo.Cloud.TroubleshootCommands.Api.Plumbing;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections;
using TeldeTo.Cloud.TroubleshootCommands.DataCollections.Plumbing;
using TeldeTo.Cloud.TroubleshootCommands.Info;
using TeldeTo.Cloud.TroubleshootCommands.Info.Options;
using static TeldeTo.Cloud.TroubleshootCommands.Main;
using TeldeTo.Cloud.TroubleshootCommands.Services;
using Serilog;

namespace TeldeTo.Cloud.TroubleshootCommands.Commands;

internal static class Submit
{
    private static readonly ILogger _logger = Log.ForContext(typeof(Submit));

    /// <summary>
    /// Runs the submit command, which collects troubleshooting data and uploads it to TeldeTo Cloud.
    /// </summary>
    public static async Task Run(SubmitOptionsInfo options, TemporaryWorkspaceHost workspaceHost, CancellationToken cancellationToken)
    {
        _logger.Information("Submit command invoked.");

        // The terms check comes before any RPC service, temp workspace or network call is created,
        // so refusing needs no cleanup.
        await AcceptTermsOfServiceAsync(options, cancellationToken);

        using var rpcService = RpcService.Create();

        // Disposed when Run returns, whether it completes or throws.
        using var temp = new Temp(workspaceHost);

        // Fetch the account info first.
        var accountLookup = await GetAccountInfo(rpcService, cancellationToken);
        var accountInfo = accountLookup.AccountInfo;
        // Null means both the local service and the OAuth lookup failed. GetAccountInfo only logs
        // in that case, so the run is stopped here.
        if (accountInfo == null)
        {
            _logger.Warning("No account information. Cannot proceed with submission.");
            throw new Exception("Unable to retrieve TeldeTo Cloud account information.");
        }

        // Built outside the try, so if this call throws there is nothing to dispose; from here on
        // the finally disposes every returned collection.
        var toCollect = options.GetEnabledCollections(temp, rpcService, accountInfo, accountLookup.LocalRpcConnection);

        try
        {
            // See which ones to upload.
            await ConfirmItemsToSubmitAsync(options, toCollect, cancellationToken);

            // Now collect all of the data.
            foreach (var dataCollection in toCollect)
            {
                _logger.Information("Collecting {Name}...", dataCollection.CurrentDescription.Name);
                // A failed collection is only logged and the loop moves on; the upload loop later
                // skips any collection whose DataStream is null. Cancellation raised inside
                // Collect is caught here as well, and the run then stops at the next
                // ThrowIfCancellationRequested, in ConfirmItemsToUpload or the upload loop.
                try
                {
                    await dataCollection.Collect(cancellationToken);

                    // A collection without a stream is reported as size 0.
                    _logger.Information("Collected {Name} ({Size}).", dataCollection.CurrentDescription.Name, BelviRo.Str.ToHumanSize(dataCollection.DataStream?.Length ?? 0L));
                }
                catch (Exception ex)
                {
                    _logger.Warning(ex, "Failed to collect {Name}.", dataCollection.CurrentDescription.Name);
                }
            }

            // Now that they are collected, the user can confirm uploading them.
            await ConfirmItemsToUpload(accountInfo, options, temp, toCollect, cancellationToken);

            // Taken once before uploading, so every upload and the summary share the same UTC
            // value.
            var timeStamp = DateTime.UtcNow;
            int submittedCount = 0;

            // Now upload the data that was collected.
            foreach (var dataCollection in toCollect)
            {
                // Checked before each item, so a cancellation stops the loop before the next item
                // begins.
                cancellationToken.ThrowIfCancellationRequested();

                // Collections that failed or produced nothing are neither saved nor counted.
                if (dataCollection.DataStream == null)
                {
                    _logger.Warning("No data to submit for {Name}, skipping upload.", dataCollection.CurrentDescription.Name);
                    continue;
                }

                // Local mode passes no directory or file name, leaving the destination to
                // Cloud.SaveLocallyAsync. It asks for FileMode.Create, unlike the CreateNew used
                // for inspection copies.
                if (options.Local)
                {
                    await Cloud.SaveLocallyAsync(
                        null,
                        accountInfo,
                        dataCollection,
                        cancellationToken,
                        null,
                        FileMode.Create);
                }
                else
                {
                    _logger.Information("Uploading {Name}...", dataCollection.CurrentDescription.Name);

                    await Cloud.UploadAsync(
                        timeStamp,
                        rpcService,
                        accountInfo,
                        dataCollection,
                        cancellationToken);

                    _logger.Information("Uploaded {Name}.", dataCollection.CurrentDescription.Name);
                }
                    
                // Counts both saved and uploaded items, so local mode also reaches the summary.
                submittedCount++;
            }

            // Zero happens when the list is empty or every collection lacks data. Only a warning
            // is logged, and Run returns normally without a summary.
            if (submittedCount == 0)
            {
                _logger.Warning("No data submitted.");
                return;
            }

            _logger.Information("Data submission completed successfully:");
            if (Cloud.SubmissionId != null)
                _logger.Information("  Submission ID: {SubmissionId}", Cloud.SubmissionId);
            _logger.Information("  User name: {UserName}", accountInfo.UserName);
            _logger.Information("  Device Name: {DeviceName}", accountInfo.DeviceName);
            _logger.Information("  Timestamp: {TimeStamp:O}", timeStamp);
        }
        finally
        {
            // Cleanup all data collections.
            foreach (var dataCollection in toCollect)
            {
                // Runs even for collections that failed, were skipped or were never reached
                // because a prompt was declined.
                dataCollection.Dispose();
            }
        }
    }

    /// <summary>
    /// Let the user know what items were collected and confirm that they want to upload them to TeldeTo Cloud.
    /// </summary>
    private static async Task ConfirmItemsToUpload(
        AccountInfo accountInfo,
        SubmitOptionsInfo options, 
        Temp temp, 
        IReadOnlyList<DataCollectionBase> toCollect, 
        CancellationToken cancellationToken)
    {
        // Runs after collection, so it can show real sizes and files, unlike the earlier
        // confirmation.
        cancellationToken.ThrowIfCancellationRequested();

        // Local mode is checked before AcceptAll, so with both options set nothing is logged here.
        if (options.Local)
        {
            // Data is saved locally, so no confirmation is needed.
            return;
        }
        if (options.AcceptAll)
        {
            _logger.Information("User confirmed upload of collected data.");
            return;
        }
        // An empty list returns without asking. A non-empty list whose collections all lack data
        // still prompts, with an empty listing and an empty inspection directory.
        if (toCollect.Count == 0)
        {
            // Nothing to upload.
            return;
        }

        _logger.Information("Confirming items to upload with user...");

        // Serialize all the zip away somewhere so that the user can inspect them.
        var inspectionPath = temp.GetTempPath("ToSubmit");
        // CreateDirectory also succeeds when the directory already exists.
        Directory.CreateDirectory(inspectionPath);
        foreach (var dataCollection in toCollect)
        {
            if (dataCollection.DataStream == null)
                continue;

            // Each copy is named from its DataCollectionType and requested with
            // FileMode.CreateNew, which by .NET file semantics fails rather than replace an
            // existing file of that name.
            var fileName = dataCollection.CurrentDescription.DataCollectionType.ToString() + ".zip";
            await Cloud.SaveLocallyAsync(
                inspectionPath,
                accountInfo,
                dataCollection,
                cancellationToken,
                fileName,
                FileMode.CreateNew);
        }

        _logger.Information("");
        _logger.Information("The following items were collected:");
        _logger.Information("");

        foreach (var dataCollection in toCollect)
        {
            if (dataCollection.DataStream == null)
                continue;

            var sizeText = BelviRo.Str.ToHumanSize(dataCollection.DataStream.Length);
            _logger.Information("* {CurrentDescriptionName} ({SizeText})", dataCollection.CurrentDescription.Name, sizeText);
        }

        _logger.Information("");
        _logger.Information("You may inspect the collected data in the following directory before confirming upload:");
        _logger.Information("{InspectionPath}", inspectionPath);
        // Console.Write leaves the cursor on the prompt line for the key read that follows.
        Console.WriteLine();
        Console.Write("Proceed with uploading the collected data? (Y/n): ");

        // Accepts only y or n, in either case, confirmed with Enter; a bare Enter counts as y.
        var key = await CyriLio.Util.Cli.Console.ReadKeyAsync(
            ['y', 'n'],
            defaultOnEnter: 'y',
            requireEnter: true,
            ignoreCase: true,
            cancellationToken);
        Console.WriteLine();

        // The token may have fired while the prompt was waiting for input.
        cancellationToken.ThrowIfCancellationRequested();

        if (key != 'y')
        {
            _logger.Error("User declined upload of collected data.");
            // Run lets this propagate after its finally has disposed the collections.
            throw new OperationCanceledException("User declined upload of data.");
        }

        _logger.Information("User confirmed upload of collected data.");
    }

    /// <summary>
    /// Let the user known what items will be submitted and confirm that they want to proceed.
    /// </summary>
    private static async Task ConfirmItemsToSubmitAsync(
        SubmitOptionsInfo options, 
        IEnumerable<DataCollectionBase> toCollect, 
        CancellationToken cancellationToken)
    {
        cancellationToken.ThrowIfCancellationRequested();

        // AcceptAll skips both the listing and the prompt.
        if (options.AcceptAll)
        {
            _logger.Information("User confirmed submission of data.");
            return;
        }

        _logger.Information("");
        _logger.Information("The following items will be submitted:");
        foreach (var dataCollection in toCollect)
        {
            _logger.Information("- {CurrentDescriptionName}: {CurrentDescriptionDescription}", dataCollection.CurrentDescription.Name, dataCollection.CurrentDescription.Description);
            // Lists each individual item a collection will gather, under that collection's name.
            foreach (var description in dataCollection.CurrentDescription.CollectedItemDescriptions)
            {
                _logger.Information("    - {Item}", description);
            }
        }

        Console.WriteLine();
        Console.Write("Do you want to proceed? (Y/n): ");
        
        var key = await CyriLio.Util.Cli.Console.ReadKeyAsync(
            ['y', 'n'], 
            defaultOnEnter: 'y',
            requireEnter: true,
            ignoreCase: true,
            cancellationToken);
        Console.WriteLine();

        cancellationToken.ThrowIfCancellationRequested();

        if (key != 'y')
        {
            _logger.Error("User declined submission of data.");
            // Thrown before any collection runs, so nothing has been gathered yet.
            throw new OperationCanceledException("User declined submission of data.");
        }

        _logger.Information("User confirmed submission of data.");
    }

    /// <summary>
    /// Ensure the user has accepted the Terms of Service and Privacy Policy before proceeding with data submission.
    /// </summary>
    private static async Task AcceptTermsOfServiceAsync(SubmitOptionsInfo options, CancellationToken cancellationToken)
    {
        cancellationToken.ThrowIfCancellationRequested();

        // With the option already set, the prompt is skipped.
        if (options.AcceptTermsOfService)
        {
            _logger.Information("User accepted the Terms of Service and Privacy Policy.");
            return;
        }

        _logger.Information("");
        _logger.Information("You must accept the Terms of Service and Privacy Policy before proceeding.");
        // Both links are built from Naming.Host, so they follow the same override as the OAuth
        // issuer.
        _logger.Information("You can read the Terms of Service at: {Url}", $"https://{Naming.Host}/Terms");
        _logger.Information("You can read the Privacy Policy at: {Url}", $"https://{Naming.Host}/Privacy");
        Console.WriteLine();
        Console.Write("Do you accept the Terms of Service and Privacy Policy? (y/N): ");

        // Unlike the other prompts, a bare Enter here means n, so acceptance needs an explicit y.
        var key = await CyriLio.Util.Cli.Console.ReadKeyAsync(
            ['y', 'n'], 
            defaultOnEnter: 'n',
            requireEnter: true,
            ignoreCase: true,
            cancellationToken);
        Console.WriteLine();

        cancellationToken.ThrowIfCancellationRequested();

        if (key != 'y')
        {
            _logger.Error("User did not accept the Terms of Service and Privacy Policy.");
            throw new OperationCanceledException("Terms of Service and Privacy Policy not accepted.");
        }

        _logger.Information("User accepted the Terms of Service and Privacy Policy.");
    }

    /// <summary>
    /// Retrieves account info, preferring local diagnostics and a local RPC connection before
    /// falling back to OAuth.
    /// </summary>
    private static async Task<AccountLookupInfo> GetAccountInfo(
        RpcService rpcService,
        CancellationToken cancellationToken)
    {
        cancellationToken.ThrowIfCancellationRequested();
        
        // The local service is asked first, and its Diagnostics are passed into every
        // AccountLookupInfo returned, whichever source provides the account.
        var localLookup = await rpcService.GetConnectedWithDiagnosticsAsync(cancellationToken);
        // Only a response that explicitly reports IsConnected as true is used; a null Response or
        // false falls through to OAuth.
        if (localLookup.Response?.IsConnected == true)
        {
            _logger.Information(
                "Retrieved TeldeTo Cloud account information from the local Service for {UserName}.", 
                localLookup.Response.UserName);

            return new AccountLookupInfo(
                new AccountInfo(
                    localLookup.Response.UserName,
                    localLookup.Response.UserId,
                    localLookup.Response.DeviceName,
                    AccountInfoSource.LocalService),
                localLookup.Diagnostics);
        }

        // An exception means the local call itself failed. No exception and no connected response
        // means the service answered but has no account.
        if (localLookup.Exception != null)
        {
            _logger.Information(
                "Could not retrieve TeldeTo Cloud account information from the local Service ({ExceptionType}, {SocketError}, {NativeErrorCode}, {GrpcStatusCode}).",
                localLookup.Exception.GetType().FullName,
                localLookup.Diagnostics.Transport.SocketError,
                localLookup.Diagnostics.Transport.NativeErrorCode,
                localLookup.Diagnostics.Grpc.StatusCode
            );
        }
        else
        {
            _logger.Information("The local TeldeTo Cloud Service is not connected to an account.");
        }

        try
        {
            // This fallback may trigger the interactive device login through ApiBase and OAuth2.
            var account = new Api.Account();
            var userInfo = await account.GetUserInfoAsync(cancellationToken);
            // A null body is turned into an exception so the catch below logs it like any HTTP
            // failure.
            if (userInfo == null)
                throw new Exception("Failed to retrieve user info from TeldeTo Cloud.");

            _logger.Information("Retrieved TeldeTo Cloud account information using OAuth for {UserName}.", userInfo.UserName);
            // The OAuth reply carries no device, so the machine name is used as DeviceName.
            return new AccountLookupInfo(
                new AccountInfo(userInfo.UserName, userInfo.Id, Environment.MachineName, AccountInfoSource.OAuth),
                localLookup.Diagnostics);
        }
        catch (Exception ex)
        {
            // Any failure here, including cancellation or a failed device login, is only logged.
            // It ends in a null AccountInfo, which Run then rejects.
            _logger.Warning(ex, "Could not retrieve user info from TeldeTo Cloud.");
        }

        return new AccountLookupInfo(
            null,
            localLookup.Diagnostics);
    }
}
