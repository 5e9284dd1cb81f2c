/*
 * Reads attributes of a given type from an object's type, inherited ones included. When none are
 * declared, it falls back to a public or non-public static property named "Default" on the
 * attribute class whose type is exactly that attribute class. The object overloads pass
 * o.GetType() to the Type overloads, so a null object throws NullReferenceException.
 */
namespace TeldeTo.Cloud.ClientLibrary.Extensions
{
  using System;
  using System.Collections.Generic;
  using System.Linq;

  internal static class Attributes
  {
    internal static TAttribute GetAttribute<TAttribute>(this object o) where TAttribute : Attribute
    {
      return GetAttribute<TAttribute>(o.GetType());
    }

    internal static TAttribute GetAttribute<TAttribute>(this Type objectType) where TAttribute : Attribute
    {
      // The first match wins when several are present. The inherit flag set to true also searches
      // base classes.
      var attribute = objectType.GetCustomAttributes(typeof(TAttribute), true).OfType<TAttribute>().FirstOrDefault();
      if (attribute != null)
        return attribute;

      var pi = typeof(TAttribute).GetProperty("Default", System.Reflection.BindingFlags.Public |
                                                         System.Reflection.BindingFlags.NonPublic |
                                                         System.Reflection.BindingFlags.Static);

      // The fallback is used only when the property's declared type equals TAttribute. A property
      // that is missing or has another type yields null.
      if (pi?.PropertyType == typeof(TAttribute))
        return pi.GetValue(null) as TAttribute;

      return null;
    }

    internal static IEnumerable<TAttribute> GetAttributes<TAttribute>(this object o) where TAttribute : Attribute
    {
      return GetAttributes<TAttribute>(o.GetType());
    }

    internal static IEnumerable<TAttribute> GetAttributes<TAttribute>(this Type objectType) where TAttribute : Attribute
    {
      var attributes = objectType.GetCustomAttributes(typeof(TAttribute), true).OfType<TAttribute>();
      // An attribute type without a usable Default gives an empty array, never null.
      if (attributes.Any())
        return attributes;

      var pi = typeof(TAttribute).GetProperty("Default", System.Reflection.BindingFlags.Public |
                                                         System.Reflection.BindingFlags.NonPublic |
                                                         System.Reflection.BindingFlags.Static);

      // A Default property that returns null also ends in the empty array.
      if (pi?.PropertyType == typeof(TAttribute) && (pi.GetValue(null) as TAttribute) != null)
        return new[] { pi.GetValue(null) as TAttribute };

      return new TAttribute[0];
    }
  }
}
