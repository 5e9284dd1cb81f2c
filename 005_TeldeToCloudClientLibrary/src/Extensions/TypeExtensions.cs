/*
 * Gives a type's full name plus its assembly's simple name, for example "A.B, Lib", with no
 * version, culture or key token.
 */
using System;
using System.Reflection;

namespace TeldeTo.Cloud.ClientLibrary.Extensions
{
    public static class TypeExtensions
    {
        public static string GetPartialAssemblyQualifiedName(this Type t)
        {
            return (t.FullName + ", " + t.Assembly.GetName().Name);
        }
    }
}
