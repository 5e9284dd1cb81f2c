''' <summary>
''' Resolves types by name while ignoring version and key. It tries the root assembly's reference
''' chain first, then DLLs in search folders whose file name matches the short name, and finally a
''' load by short name.
''' </summary>
Public Class WeakToStrongNameBinder
    Inherits Runtime.Serialization.SerializationBinder

    ' SerializationBinder that will assume a root assembly and all strong names down the reference chain that contain certain types

    Private RootAssembly As System.Reflection.Assembly
    ''' <summary>
    ''' Enumerated again on every bind, so a lazy sequence is re-evaluated each call.
    ''' </summary>
    Private SearchPaths As IEnumerable(Of String)
    Private SearchPathsRecursive As Boolean

    Public Overrides Function BindToType(TheAssemblyName As String, TheTypeName As String) As Type
        Try
            ' Get the short name out
            Dim AssemblyNameArray As String() = TheAssemblyName.Split(","c)
            If AssemblyNameArray Is Nothing OrElse AssemblyNameArray.Length < 1 Then Return Nothing
            Dim ShortAssemblyName As String = AssemblyNameArray(0)

            ' Try to locate in the root assembly reference chain
            Dim Temp As Type
            If RootAssembly IsNot Nothing Then
                ' Only the type name is matched here, so a type found anywhere in the root chain
                ' wins even if its assembly name differs from the requested one.
                Temp = BindToReferencedAssembly(RootAssembly, TheTypeName)
                If Temp IsNot Nothing Then Return Temp
            End If

            ' Try to locate each search path, stop when found
            If SearchPaths IsNot Nothing Then
                For Each Path As String In SearchPaths
                    Try
                        Temp = BindToPath(Path, TheTypeName, ShortAssemblyName)
                        If Temp IsNot Nothing Then Return Temp
                    Catch
                    End Try
                Next
            End If

            ' Try to resolve a native version
            Temp = Reflection.Assembly.Load(ShortAssemblyName).GetType(TheTypeName)
            Return Temp
        Catch ex As Exception
            ' Any failure, including this final load, returns Nothing instead of throwing.
            Return Nothing
        End Try
    End Function

    'NOTE This should be moved to seperate common scripts, but we must stop ANY dependancies!
    ' Preference to strong-name assemblies. if it won't (or shouldn't) try to load a weak-name version.
    Private Function BindToReferencedAssembly(TheAssembly As System.Reflection.Assembly, TheTypeName As String, Optional ByRef TheSearchContext As HashSet(Of String) = Nothing) As Type

        ' Create the search context if it is not provided - it's provided when it's recursing
        If TheSearchContext Is Nothing Then TheSearchContext = New HashSet(Of String)

        ' Assume the main assembly has the type and just return it right now. This is likely only once
        Dim Result As Type = TheAssembly.GetType(TheTypeName)
        ' The assembly itself is checked before its references, so the search is depth-first in
        ' reference order.
        If Result IsNot Nothing Then Return Result

        ' Loop through all assemblies referenced
        For Each Reference In TheAssembly.GetReferencedAssemblies
            ' Skip well-known framework assemblies
            If Reference.FullName.EndsWith("PublicKeyToken=31bf3856ad364e35") Then Continue For
            If Reference.FullName.EndsWith("PublicKeyToken=b77a5c561934e089") Then Continue For
            If Reference.FullName.EndsWith("PublicKeyToken=b03f5f7f11d50a3a") Then Continue For

            ' Don't look again if we have already searched
            If TheSearchContext.Contains(Reference.FullName) Then Continue For

            ' We have now searched it
            TheSearchContext.Add(Reference.FullName)

            ' Try to load. If it can't, do what we can
            Dim TheReference As System.Reflection.Assembly
            Try
                ' The name was recorded before this load, so a reference that fails or cycles back
                ' is tried only once per bind.
                TheReference = System.Reflection.Assembly.Load(Reference.FullName)
            Catch vEX As Exception
                ' A failed load skips only this reference.
                Continue For
            End Try

            ' Recurse
            Result = BindToReferencedAssembly(TheReference, TheTypeName, TheSearchContext)
            ' The same set is passed down, so an assembly reachable by several paths is searched
            ' once in total.
            If Result IsNot Nothing Then Return Result
        Next

        ' Cannot find
        Return Nothing
    End Function

    ' Find an assembly in a path, recurse the whole path if allowed
    Private Function BindToPath(ThePath As String, TheTypeName As String, ShortAssemblyName As String) As Type
        ' Get the path we are looking in
        Dim SearchDir As New IO.DirectoryInfo(ThePath)

        ' List all DLLs
        For Each File In SearchDir.EnumerateFiles

            ' Might have a java jar, check it's a DLL
            If File.Extension.ToUpperInvariant = ".DLL" Then
                ' Check whether the short name (ignoring extension) is the same as what was asked for
                If File.Name.Substring(0, File.Name.Length - File.Extension.Length).ToUpperInvariant = ShortAssemblyName.ToUpperInvariant Then

                    ' Try to resolve this one
                    Try
                        ' The file-name match is case-insensitive. Load errors are swallowed so
                        ' one bad DLL does not stop the search.
                        Dim AssemblyPathTest As Type = Reflection.Assembly.LoadFrom(File.FullName).GetType(TheTypeName)

                        ' If weak name check wasn't smart enough and "not found" was returned (bad move and bad programming - get the assembly version correct)
                        ' check other DLLs until one is found that is both the right assembly and type
                        If AssemblyPathTest IsNot Nothing Then Return AssemblyPathTest
                    Catch
                    End Try
                End If
            End If
        Next

        ' Recurse directories if we are allowed to recurse
        If SearchPathsRecursive Then
            ' Subfolders are searched only after every DLL in this folder, and the first match
            ' wins.
            For Each TheDirectory As IO.DirectoryInfo In SearchDir.EnumerateDirectories
                ' Go deeper
                Dim ReturnVal As Type = Nothing
                Try
                    ReturnVal = BindToPath(TheDirectory.FullName, TheTypeName, ShortAssemblyName)
                Catch
                End Try

                ' Return the first one found
                If ReturnVal IsNot Nothing Then Return ReturnVal
            Next
        End If

        ' Nothing found
        Return Nothing
    End Function

    ' Settings for this binder
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Without search paths, lookup falls through to the short-name load.
    ''' </summary>
    Public Sub New(ByVal TheRootAssembly As System.Reflection.Assembly)
        RootAssembly = TheRootAssembly
    End Sub

    Public Sub New(ByVal TheSearchPaths As IEnumerable(Of String), ByVal IsRecursive As Boolean)
        SearchPaths = TheSearchPaths
        SearchPathsRecursive = IsRecursive
    End Sub

    Public Sub New(ByVal TheRootAssembly As System.Reflection.Assembly, ByVal TheSearchPaths As IEnumerable(Of String), ByVal IsRecursive As Boolean)
        RootAssembly = TheRootAssembly
        SearchPaths = TheSearchPaths
        SearchPathsRecursive = IsRecursive
    End Sub

End Class
