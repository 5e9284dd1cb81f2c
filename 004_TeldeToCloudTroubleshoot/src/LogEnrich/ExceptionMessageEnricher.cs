using Serilog.Core;
using Serilog.Events;

namespace TeldeTo.Cloud.Troubleshoot.LogEnrich;

/// <summary>
/// Adds an "ExceptionMessage" property holding " (ExceptionMessage)" if there is an exception and the property is not already present.
/// </summary>
internal class ExceptionMessageEnricher : ILogEventEnricher
{
    public void Enrich(LogEvent logEvent, ILogEventPropertyFactory propertyFactory)
    {
        if (logEvent.Exception is not null)
        {
            var message = logEvent.Exception.Message;
            var property = propertyFactory.CreateProperty("ExceptionMessage", $" ({message})", false);
            logEvent.AddPropertyIfAbsent(property);
        }
    }
}
