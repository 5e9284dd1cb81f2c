' Event arguments carrying an optional Guid identifying the store change being reported.
Namespace OmniStore.Accessors
  Public Class ChangedEventArgs
    Inherits EventArgs

    Public Property ChangeId As Guid?

  End Class
End Namespace
