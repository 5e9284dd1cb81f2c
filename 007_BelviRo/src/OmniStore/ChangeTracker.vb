' Non-generic base that lets code subscribe to Changed without knowing the item type.
' ChangeTracker(Of T) raises it through RaiseChangedBase after its own typed event.
Namespace OmniStore

  Public MustInherit Class ChangeTracker

    Protected Sub New()
    End Sub

    Public Event Changed(TheSender As ChangeTracker, ea As EventArgs)

    Protected Sub RaiseChangedBase()
      RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

  End Class

End Namespace
