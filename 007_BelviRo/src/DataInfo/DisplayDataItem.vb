' Pairs a value with a formatting function, so ToString shows the formatted text while Equals and
' GetHashCode look only at the value. Two items with equal values but different formatters
' therefore compare equal.
Imports System.Diagnostics.CodeAnalysis

Namespace DataInfo

Public Class DisplayDataItem(Of T)

    Private ItemValue As T
    Private _FormatFunc As Func(Of T, String)

    Public ReadOnly Property Item As T
        Get
            Return ItemValue
        End Get
    End Property

    Public Sub New(ByVal Item As T, ByVal StringFormatFunc As Func(Of T, String))
        ItemValue = Item
        _FormatFunc = StringFormatFunc
    End Sub

    Public Overrides Function ToString() As String
        Try
            ' Any exception from the formatter falls back to the value's own ToString, or to an
            ' empty string when the value is Nothing.
            Return _FormatFunc.Invoke(ItemValue)
        Catch ex As Exception
            If ItemValue Is Nothing Then
                Return String.Empty
            End If
            Return ItemValue.ToString()
        End Try
    End Function

    ''' <summary>
    ''' Only another DisplayDataItem of the same T can be equal. A Nothing argument or an object of
    ''' another type returns False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim TheOtherItem = TryCast(obj, DisplayDataItem(Of T))
        If TheOtherItem Is Nothing Then
            Return False
        End If
        Dim TheOtherValue = TheOtherItem.Item
        If ItemValue Is Nothing AndAlso TheOtherValue Is Nothing Then
            Return True
        ElseIf ItemValue Is Nothing OrElse TheOtherValue Is Nothing Then
            Return False
        Else
            Return ItemValue.Equals(TheOtherValue)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        If Item IsNot Nothing Then
            Return Item.GetHashCode()
        End If
        ' A fixed hash for a Nothing value keeps two empty items, which Equals treats as equal,
        ' hashing the same.
        Return "Nothing".GetHashCode()
    End Function

End Class

End Namespace
