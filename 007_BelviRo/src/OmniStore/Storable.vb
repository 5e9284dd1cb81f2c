Imports Newtonsoft.Json

Namespace OmniStore
#Disable Warning BC40000 ' Type or member is obsolete
<Serializable>
<Obsolete>
Public Class Storable(Of T)
    Implements IStorable

    Private ValueValue As T
    Public ReadOnly Property Value As T
        Get
            Return ValueValue
        End Get
    End Property

    Public Sub New(TheItem As T)
        ValueValue = TheItem
    End Sub

    Public Event Changed(TheStoreItem As IStorable) Implements IStorable.Changed
    ''' <summary>
    ''' Handlers receive this instance. Nothing here raises the event on its own, so callers must
    ''' invoke this after changing Value's contents.
    ''' </summary>
    Public Sub RaiseChanged()
        RaiseEvent Changed(Me)
    End Sub

    ''' <summary>
    ''' MemberwiseClone is shallow: a reference-type Value is shared with the copy, and the copy
    ''' keeps the current Changed handlers.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
#Enable Warning BC40000 ' Type or member is obsolete
End Namespace
