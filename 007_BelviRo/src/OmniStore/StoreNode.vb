Namespace OmniStore

    ''' <summary>
    ''' Shows the stored type in the debugger instead of the node's fields.
    ''' </summary>
    <Diagnostics.DebuggerDisplay("{ItemType}")>
    Public Class StoreNode

        Public Id As Guid
        Public Parent As Guid
        Public ParentPersistentKey As String
        Public PersistentKey As String
        Public PersistentExpiration As TimeSpan?
        Public LastPersistentAttachToParent As DateTime?
        Public Children As IList(Of Guid)

        ' This is persistant, meaning we can remove it and the parent will repopulate it back in
        Public IsPersistent As Boolean

        ' Version that this node was created on. This rarely changes.
        Public CreatedVersion As UInt64

        ' Version that the Metadata was changed on. This rarely changes.
        Public ChangedMetadataVersion As UInt64

        ' Version that the data was last modified on
        Public ChangedVersion As UInt64

        ' If this node was deleted, what version did it occur on
        Public DeletedVersion As UInt64?

        ' Actual data
        Public Item As IStorable

        ' Go ahead and store this separate from doing a GetType on the object
        Public ItemType As Type

        ' Checks of we are seeing changes, otherwise false
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim Other = TryCast(obj, StoreNode)
            If Other Is Nothing Then Return False

            ' Child order is ignored. Each child of this node must appear in the other node's
            ' list.
            Dim ChildrenEqual As Func(Of Boolean) = Function()
                                                        ' Two null child lists count as equal. Exactly one
                                                        ' null list counts as different.
                                                        If Children Is Nothing AndAlso Other.Children Is Nothing Then Return True
                                                        If Children Is Nothing OrElse Other.Children Is Nothing Then Return False
                                                        If Children.Count <> Other.Children.Count Then Return False
                                                        For Each Child In Children
                                                            If Not Other.Children.Contains(Child) Then Return False
                                                        Next
                                                        Return True
                                                    End Function

            ' Two unset DeletedVersion values match, and the values are compared only when both
            ' are set. Item and ItemType are compared through this node's references, so both must
            ' be non-null here.
            If Me.Id = Other.Id AndAlso
                Me.Parent = Other.Parent AndAlso
                Me.ParentPersistentKey = Other.ParentPersistentKey AndAlso
                Me.PersistentKey = Other.PersistentKey AndAlso
                ChildrenEqual() AndAlso
                Me.IsPersistent = Other.IsPersistent AndAlso
                Me.CreatedVersion = Other.CreatedVersion AndAlso
                Me.ChangedMetadataVersion = Other.ChangedMetadataVersion AndAlso
                Me.ChangedVersion = Other.ChangedVersion AndAlso
                Me.DeletedVersion.HasValue = Other.DeletedVersion.HasValue AndAlso
                (If(Me.DeletedVersion.HasValue, Me.DeletedVersion.Value = Other.DeletedVersion.Value, True)) AndAlso
                Me.Item.Equals(Other.Item) AndAlso
                Me.ItemType.Equals(Other.ItemType) Then

                Return True
            End If
            Return False
        End Function

        ' Hash code
        Public Overrides Function GetHashCode() As Integer
            ' Only Id feeds the hash, and Equals also requires matching Ids, so equal nodes always
            ' share a hash code.
            Return Id.GetHashCode
        End Function

        ''' <summary>
        ''' With CloneItem False, the clone and this node share the same Item instance, so changes
        ''' made through either one show in both.
        ''' </summary>
        Public Function CloneMe(Optional ByVal CloneItem As Boolean = True) As StoreNode

            ' Shallow copy everything (simple datatypes)
            Dim Result As StoreNode = DirectCast(Me.MemberwiseClone(), StoreNode)

            ' Replace the reference with a copy
            If CloneItem Then
                ' Item must be non-null here. How deep the copy goes depends on the item's own
                ' Clone.
                Result.Item = DirectCast(Me.Item.Clone, IStorable)
            End If

            ' Clone the children
            If Children IsNot Nothing Then
                ' A new list keeps child edits on the clone away from the original. Guids are
                ' values, so this copy is complete.
                Result.Children = New List(Of Guid)(Children)
            End If

            ' Return it
            Return Result
        End Function

    End Class

End Namespace
