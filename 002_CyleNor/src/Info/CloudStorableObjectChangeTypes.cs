namespace CyleNor.Info;

/// <summary>
/// Specifies the types of changes that can occur to a cloud storable object.
/// </summary>
public enum CloudStorableObjectChangeTypes
{
    /// <summary>
    /// The whole object changed, so every stored value may differ.
    /// </summary>
    AllChanged,
    /// <summary>
    /// Only the group key changed, not the rest of the object.
    /// </summary>
    GroupKeyChange,
}
