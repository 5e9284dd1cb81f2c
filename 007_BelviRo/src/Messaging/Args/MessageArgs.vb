Namespace Messaging.Args
''' <summary>
''' Adds a strongly typed Sender on top of the untyped message and scope carried by the base class.
''' </summary>
Public Class MessageArgs(Of TSender)
    Inherits MessageArgs

    Public Property Sender As TSender

    Public Sub New(ByVal Sender As TSender)
        Me.Sender = Sender
    End Sub

    Public Sub New(ByVal Sender As TSender, ByVal Message As String)
        ' Chains to the one-argument constructor so Sender is set before the message is stored
        ' through the protected field.
        Me.New(Sender)
        Me._Message = Message
    End Sub

End Class

Public Class MessageArgs
    Inherits EventArgs

    ''' <summary>
    ''' Shared instance whose Message and Scope start as Nothing.
    ''' </summary>
    Public Shared ReadOnly Empty As MessageArgs = New MessageArgs

    Private _Scope As String
    ''' <summary>
    ''' Protected so the subclass constructor can set Message, which has no public setter.
    ''' </summary>
    Protected _Message As String

    Public Property Scope As String
        Get
            Return Me._Scope
        End Get
        Friend Set(ByVal value As String)
            Me._Scope = value
        End Set
    End Property

    Public ReadOnly Property Message As String
        Get
            Return Me._Message
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal Message As String)
        Me._Message = Message
    End Sub

End Class
End Namespace
