/*
 * Passes every item of a sequence through, then yields nulls until at least length items have been
 * produced; longer sequences are not trimmed.
 */
using System.Collections.Generic;

namespace CyleNor.Extensions;

internal static class LinqExtensions
{
    public static IEnumerable<T> EnsureLength<T>(this IEnumerable<T> source, int length) where T : class
    {
        int index = 0;

        foreach (var item in source)
        {
            yield return item;
            index++;
        }

        while (index < length)
        {
            yield return null;
            index++;
        }
    }
}
