#If WINDOWS Then
Imports System.Management
Imports System.Runtime.CompilerServices
Imports System.Runtime.Versioning

Namespace Extensions
    ''' <summary>
    ''' Collection of WMI Helper functions
    ''' </summary>
    <SupportedOSPlatform("windows")>
    Public Module Wmi
        ''' <summary>
        ''' Reads the specified property from the management object. If not found, returns nothing
        ''' </summary>
        ''' <typeparam name="T">Datatype to convert to</typeparam>
        ''' <param name="TheManagementObject">Object to search in</param>
        ''' <param name="ThePropertyName">Property to retrieve</param>
        ''' <returns>The found object - if not found, nothing.</returns>
        <Extension>
        Public Function ReadProperty(Of T)(TheManagementObject As ManagementBaseObject, ThePropertyName As String) As T
            ' Any failure returns Nothing: a missing property, a failed conversion or a null
            ' object.
            Try
                Return CType(TheManagementObject.Properties(ThePropertyName).Value, T)
            Catch ex As Exception
                ' For value types Nothing is the default, such as 0 or False, so a missing numeric
                ' property looks the same as a zero.
                Return Nothing
            End Try
        End Function
    End Module
End Namespace
#End If
