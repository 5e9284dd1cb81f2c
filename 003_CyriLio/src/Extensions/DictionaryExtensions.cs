namespace CyriLio.Extensions;

/// <summary>
/// Synchronize keeps the existing value instances for matching keys and changes them only through
/// the caller's callbacks.
/// </summary>
public static class DictionaryExtensions
{
    /// <summary>
    /// Synchronizes the dictionary with a new set of items by comparing keys,
    /// updating matching entries, removing obsolete ones, and adding new ones.
    /// </summary>
    /// <typeparam name="TKey">The type of keys in the dictionary.</typeparam>
    /// <typeparam name="TValue">The type of values in the dictionary.</typeparam>
    /// <param name="dictionary">The target dictionary to synchronize.</param>
    /// <param name="newItems">The source collection of new items.</param>
    /// <param name="keySelector">Function to extract the key from a value.</param>
    /// <param name="updateExisting">Action to update an existing value in place (source, target).</param>
    /// <param name="addNew">Action to handle newly added values.</param>
    /// <param name="removeOld">Action to handle removal of obsolete values.</param>
    public static void Synchronize<TKey, TValue>(
        this IDictionary<TKey, TValue> dictionary,
        IEnumerable<TValue> newItems,
        Func<TValue, TKey> keySelector,
        Action<TValue, TValue> updateExisting,
        Action<TValue> addNew,
        Action<TValue> removeOld)
    {
        var itemsToUpdate = new List<(TValue NewValue, TValue TargetValue)>();
        var newItemMap = new Dictionary<TKey, TValue>();

        foreach (var item in newItems)
        {
            var key = keySelector(item);
            // If newItems contains duplicate keys, the last item with that key wins.
            newItemMap[key] = item;
        }

        // Identify matches and prepare keys to remove in 1 pass
        var keysToRemove = new List<TKey>();
        // Changes are only collected during this loop, because modifying a dictionary while
        // enumerating it throws.
        foreach (KeyValuePair<TKey, TValue> kv in dictionary)
        {
            if (newItemMap.TryGetValue(kv.Key, out TValue? sourceValue))
            {
                // These matched pairs (new item, existing value) are updated.
                itemsToUpdate.Add((sourceValue, kv.Value));
            }
            else
            {
                keysToRemove.Add(kv.Key);
            }
        }

        // Remove obsolete keys
        foreach (TKey key in keysToRemove)
        {
            // removeOld receives the value while it is still in the dictionary, before the entry
            // is dropped.
            removeOld(dictionary[key]);
            dictionary.Remove(key);
        }

        // Update existing items
        foreach ((TValue source, TValue target) in itemsToUpdate)
        {
            // The existing instance stays in the dictionary; only its contents change through
            // updateExisting.
            updateExisting(source, target);
        }

        // Add new items
        foreach (KeyValuePair<TKey, TValue> kv in newItemMap)
        {
            // Matched keys are still present at this point, so only keys that are new get added.
            // addNew runs before the insert.
            if (!dictionary.ContainsKey(kv.Key))
            {
                addNew(kv.Value);
                dictionary[kv.Key] = kv.Value;
            }
        }
    }
}
