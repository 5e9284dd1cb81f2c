/*
 * Converters turn source values into target values. The untyped Convert casts its argument to T
 * and forwards to the typed overload, which ObjectBinder calls with non-null values.
 */
namespace CyriLio.Util.DataInfoBinder.Converters;

public interface IConverter
{
    object? Convert(object value);
}

public interface IConverter<T, TReturn> : IConverter
{
    TReturn? Convert(T value);
}

public abstract class Converter<T, TReturn> : IConverter<T, TReturn>
{
    public abstract TReturn? Convert(T value);

    public object? Convert(object value)
    {
        return Convert((T)value);
    }
 }
