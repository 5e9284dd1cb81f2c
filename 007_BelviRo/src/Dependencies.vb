' Holds one shared instance per type in a process-wide dictionary keyed by the exact type
' argument. An object registered under its class is therefore not found when resolved by an
' interface it implements.
Imports System.Diagnostics.CodeAnalysis

Public Class Dependencies
    Private Shared _registrations As New Dictionary(Of Type, Object)()

    Public Shared Sub Register(Of T)(instance As T)
        ' Assigning through the indexer replaces any earlier registration for T rather than
        ' throwing.
        _registrations(GetType(T)) = instance
    End Sub

    Public Shared Function Resolve(Of T)() As T
        Dim dependencyType = GetType(T)
        If _registrations.ContainsKey(dependencyType) Then
            Return CType(_registrations(dependencyType), T)
        Else
            Throw New InvalidOperationException($"No registration found for type {dependencyType.FullName}.")
        End If
    End Function

    Public Shared Function IsRegistered(Of T)() As Boolean
        Return _registrations.ContainsKey(GetType(T))
    End Function

    Public Shared Sub Unregister(Of T)()
        Dim dependencyType = GetType(T)
        If _registrations.ContainsKey(dependencyType) Then
            _registrations.Remove(dependencyType)
        End If
    End Sub

    Public Shared Sub ClearAll()
        _registrations.Clear()
    End Sub

    ''' <summary>
    ''' Non-throwing counterpart of Resolve: a missing type sets instance to Nothing and returns
    ''' False.
    ''' </summary>
    Public Shared Function TryResolve(Of T)(ByRef instance As T) As Boolean
        Dim dependencyType = GetType(T)
        If _registrations.ContainsKey(dependencyType) Then
            instance = CType(_registrations(dependencyType), T)
            Return True
        End If
        instance = Nothing
        Return False
    End Function

End Class
