/*
 * Binds a source object onto a string-keyed dictionary, where each source property name becomes a
 * key.
 */
namespace CyriLio.Util.DataInfoBinder;

using global::Serilog;
using System.Collections.Generic;

public class DictionaryObjectBinder : ObjectBinder
{
    public DictionaryObjectBinder(Binder binder, object source, IDictionary<string, object> target, ObjectBinder? parent = null) : base(binder, source, target, parent)
    {
    }

    private IDictionary<string, object> TargetDictionary => (IDictionary<string, object>)Target;

    protected override void SetTargetProperty(string propertyName, object? value)
    {
        object? current = GetTargetProperty(propertyName);
        // Object.Equals treats two nulls as equal, so a null source value for a missing key adds
        // no entry. An unchanged value is neither rewritten nor traced.
        if (Object.Equals(current, value)) return;
        if (TracePropertySets) _trace.Verbose("{sourceType}: Set '{propertyName}' of '{valueType}'.", Source.GetType(), propertyName, value?.GetType());
        TargetDictionary[propertyName] = value!;
    }

    protected override object? GetTargetProperty(string propertyName)
    {
        // A missing key and a key holding null both return null.
        if( TargetDictionary.TryGetValue( propertyName, out object? value ) )
        {
            return value;
        }
        return null;
    }

    protected override bool TargetPropertyExists(string propertyName)
    {
        return TargetDictionary.ContainsKey( propertyName );    
    }

    private static ILogger _trace = Log.ForContext<DictionaryObjectBinder>();
    /// <summary>
    /// This flag is static, so turning it on traces the writes of every dictionary binder.
    /// </summary>
    public static bool TracePropertySets = false;
}
