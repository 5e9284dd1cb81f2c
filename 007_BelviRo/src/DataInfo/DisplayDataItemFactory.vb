Imports System.Diagnostics.CodeAnalysis

Namespace DataInfo

''' <summary>
''' Every item created shares the same formatter, so items from one factory all format alike.
''' </summary>
Public Class DisplayDataItemFactory(Of T)
    Private _FormatFunc As Func(Of T, String)

    Public Sub New(ByVal StringFormatFunc As Func(Of T, String))
        _FormatFunc = StringFormatFunc
    End Sub

    'Only needs a no sort specifier function as there is no need to sort this list of items...
    Public Function Create(Item As T) As DisplayDataItem(Of T)
        ' Each call returns a new wrapper; two wrappers around equal values compare equal.
        Return New DisplayDataItem(Of T)(Item, _FormatFunc)
    End Function

End Class

End Namespace
