' A per-item record of persistence state. It holds whether the item is persistent, whether it is
' still seeking a parent, the parent's persistent key, an optional expiration and an optional
' parent object id.
Namespace OmniStore

  ''' <remarks>
  ''' This class is used to track other item IDs that are parents of persistent items, 
  ''' when the item is stored in <see cref="Store.JsonDocument.Items"/>.
  ''' </remarks>
  Public Class ItemPersistencyInfo

    ''' <summary>
    ''' Reading is public, but the setter is Friend, so only code in the same assembly can change
    ''' the value.
    ''' </summary>
    Public Property IsPersistent As Boolean
      Get
        Return IsPersistentValue
      End Get
      Friend Set(value As Boolean)
        IsPersistentValue = value
      End Set
    End Property
    Private IsPersistentValue As Boolean

    Public Property IsPersistentSeekingParent As Boolean
      Get
        Return IsPersistentSeekingParentValue
      End Get
      Friend Set(value As Boolean)
        IsPersistentSeekingParentValue = value
      End Set
    End Property
    Private IsPersistentSeekingParentValue As Boolean

    Public Property ParentPersistentKey As String
      Get
        Return ParentPersistentKeyValue
      End Get
      Friend Set(value As String)
        ParentPersistentKeyValue = value
      End Set
    End Property
    Private ParentPersistentKeyValue As String

    ''' <summary>
    ''' Nothing unless a value has been assigned.
    ''' </summary>
    Public Property PersistentExpiration As TimeSpan?
      Get
        Return PersistentExpirationValue
      End Get
      Friend Set(value As TimeSpan?)
        PersistentExpirationValue = value
      End Set
    End Property
    Private PersistentExpirationValue As TimeSpan?

    ''' <summary>
    ''' Unlike the other properties, this auto-property has a public setter, so any caller can
    ''' change it.
    ''' </summary>
    Public Property ParentObjectId As Guid?

  End Class

End Namespace
