Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.IO.Hashing
Imports BelviRo.Actions
Imports Serilog

Namespace OmniStore.NodeStores
Public Class JsonNodeStore
    Implements INodeStore

    ''' <summary>
    ''' Shared by all instances, and ForContext tags each log entry with this class as its source
    ''' context.
    ''' </summary>
    Private Shared ReadOnly _Trace As ILogger = Log.Logger.ForContext(Of JsonNodeStore)()

    ''' <summary>
    ''' Defaults to an empty array, so CanSave accepts every type when the constructor is given no
    ''' exclusion list.
    ''' </summary>
    Private _ExcludeTypes As Type() = New Type() {}

    Private _StoreLocation As DirectoryInfo

    ''' <summary>
    ''' Chooses what LoadNodes does with a file whose name does not parse or whose content does not
    ''' deserialize: delete it and skip it, only skip it, or throw.
    ''' </summary>
    Public Enum DamagedNodesOnLoadBehavior
        DeleteAndIgnore
        Ignore
        ThrowException
    End Enum
    Private _DeleteDamagedNodesBehavior As DamagedNodesOnLoadBehavior

    ''' <summary>
    ''' Access node JSON settings when deserializing items from the store.
    ''' </summary>
    Public Shared ReadOnly Property JsonSettings As New JsonSerializerSettings

    ''' <summary>
    ''' Runs once before the class is first used. JsonSettings is shared and used by both
    ''' TrySaveNode and LoadNodes, so the $type metadata written on save is the same metadata read
    ''' back on load.
    ''' </summary>
    Shared Sub New()
        ' We require TypeNameHandling to tell us the full Type we need to deserialize into.
        JsonSettings.TypeNameHandling = TypeNameHandling.All
    End Sub

    ''' <summary>
    ''' Damaged files are handled with ThrowException by default, and passing Nothing for
    ''' ExcludedTypes keeps the empty exclusion list.
    ''' </summary>
    Public Sub New(ByVal storeLocation As DirectoryInfo, Optional DamagedNodesOnLoadBehavior As DamagedNodesOnLoadBehavior = DamagedNodesOnLoadBehavior.ThrowException, Optional ExcludedTypes As Type() = Nothing)
        _StoreLocation = storeLocation
        _DeleteDamagedNodesBehavior = DamagedNodesOnLoadBehavior
        If ExcludedTypes IsNot Nothing Then _ExcludeTypes = ExcludedTypes
    End Sub

    ''' <summary>
    ''' The current name layout is hash_name_id.json. Because \w also matches underscores and the
    ''' earlier groups are greedy, the id group takes the text after the last underscore, so
    ''' "1A2B3C4D_Widget_&lt;guid&gt;.json" gives the guid as the id.
    ''' </summary>
    Private Shared ReadOnly _
        _FileNameRegex As _
            New Regex("^(?<ns>[\w-]+)_(?<name>[\w-]+)_(?<id>[\w-]+)\.json$",
                      RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' The older style of naming, used for backwards compatibility
    ''' </summary>
    Private Shared ReadOnly _FileNameRegexLegacy As _
         New Regex("^(?<id>[\w-]+)_(?<name>[\w-]+)\.json$",
                     RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' The older style of naming, used for backwards compatibility
    ''' </summary>
    Private Function GetLegacyFileName(ByVal id As Guid, persistentNode As PersistentNode) As String
        ' Builds <ID>_<TypeName>.json in the store folder with the id upper-cased. TrySaveNode
        ' uses it only to find and remove a file in the older layout.
        Dim type = persistentNode.Item.GetType()

        Return Path.Combine(_StoreLocation.FullName, id.ToString.ToUpperInvariant.Trim("{"c, "}"c) & "_" & type.Name &
                            ".json")
    End Function

    Private Function GetFileName(ByVal id As Guid, persistentNode As PersistentNode) As String
        Dim type = persistentNode.Item.GetType()
        ' CRC-32 over the UTF-8 bytes of the namespace gives the same value on every run, so a
        ' given item type and id always map to the same file and each save overwrites the last
        ' one. X8 formats it as eight upper-case hex digits, so 0x00ABCDEF becomes "00ABCDEF",
        ' which fits the ns group of _FileNameRegex.
        Dim namespaceHash = Crc32.HashToUInt32(System.Text.Encoding.UTF8.GetBytes(type.Namespace))

        Return Path.Combine(_StoreLocation.FullName,
                            namespaceHash.ToString("X8") & "_" & type.Name & "_" & id.ToString.ToUpperInvariant.Trim(
                                "{"c, "}"c) & ".json")
    End Function

    Private Function GetNodeFileName(ByVal id As Guid, persistentNode As PersistentNode) As String
        Dim type = persistentNode.Item.GetType()
        Return Path.Combine(_StoreLocation.FullName, "Node_" & type.Namespace.GetHashCode().ToString("X8") & "_" &
                            type.Name & "_" & id.ToString.ToUpperInvariant.Trim("{"c, "}"c) & ".json")
    End Function

    Private Function GetItemFileName(id As Guid, persistentNode As PersistentNode) As String
        Dim type = persistentNode.Item.GetType()
        Return Path.Combine(_StoreLocation.FullName, "Item_" & type.GetHashCode().ToString("X8") & "_" & type.Name & "_" &
                            id.ToString.ToUpperInvariant.Trim("{"c, "}"c) & ".json")
    End Function

    Public Function CanSave(ItemType As Type) As Boolean Implements INodeStore.CanSave
        ' Types are compared exactly, so a subclass of an excluded type can still be saved.
        For Each type In _ExcludeTypes
            If type.Equals(ItemType) Then Return False
        Next

        'we can save anything otherwise
        Return True
    End Function

    Public Function TrySaveNode(id As Guid, pNode As PersistentNode) As Boolean Implements INodeStore.TrySaveNode
        ' Serialization happens before any file is touched, so an exception here leaves the
        ' existing files as they were.
        Dim json = JsonConvert.SerializeObject(pNode, Formatting.Indented, _JsonSettings)

        'is there a legacy file that needs to be removed?
        Dim fNameLegacy = GetLegacyFileName(id, pNode)
        ' A failed legacy delete is only logged, and the new file is still written.
        If File.Exists(fNameLegacy) Then
            Try
                File.Delete(fNameLegacy)
                _Trace.Information("Deleted legacy store node file '{fileName}'.", fNameLegacy)
            Catch ex As Exception
                _Trace.Warning(ex, "Error deleting legacy store node file '{fileName}'.", fNameLegacy)
            End Try
        End If

        ' Write errors propagate as exceptions; otherwise the method returns True.
        File.WriteAllText(GetFileName(id, pNode), json)

        Return True
    End Function

    Private Shared Sub DeleteDamagedFile(fi As FileInfo)
        Try
            fi.Delete()
        Catch ex As Exception
            _Trace.Warning(ex, "Error deleting corrupt store node.")
        End Try
    End Sub

    Public Function TryDeleteNode(id As System.Guid) As Boolean Implements INodeStore.TryDeleteNode
        Dim foundAndDeleted = False
        Dim deleteFailed = False

        ' Any file whose name contains the upper-cased id is removed, which covers both the
        ' current layout and the legacy layout.
        For Each fi In _StoreLocation.EnumerateFiles("*" & id.ToString.ToUpperInvariant.Trim("{"c, "}"c) & "*")
            Try
                ' While fewer than 10 failures have been counted, the failure handler sets
                ' ShouldRetry and waits 100 ms. An exception that still escapes is logged and
                ' marks the whole call as failed, but the loop goes on to the next file.
                RetryBlock.Run(Sub() fi.Delete, Sub(ctrl)
                                                    If ctrl.FailureCount < 10 Then
                                                        ctrl.ShouldRetry = True
                                                        Threading.Thread.Sleep(100)
                                                    End If
                                                End Sub, Options:=Nothing)
            Catch ex As Exception
                _Trace.Warning(ex, "Error deleting store node. (File={fileFullName})", fi.FullName)
                deleteFailed = True
            End Try
            ' This is set even after a failed delete, so it only records that a match existed. The
            ' result is True only when at least one file matched and none failed, which means no
            ' match gives False.
            foundAndDeleted = True
        Next

        Return foundAndDeleted AndAlso Not deleteFailed
    End Function

    ''' <summary>
    ''' As an iterator, it reads files only as the caller enumerates, so a ThrowException outcome
    ''' surfaces partway through, after earlier nodes have already been yielded.
    ''' </summary>
    Public Iterator Function LoadNodes(store As Store) As IEnumerable(Of PersistentNode) Implements INodeStore.LoadNodes
        For Each fi In _StoreLocation.EnumerateFiles()
            Dim id = Guid.Empty
            Dim typeName As String = Nothing
            Dim fileLooksGood = False

            'try to parse the file name, as this identifies the object
            'if we ever change the serialized object representation we should change file extension to *.jsonV2
            'so that we know how we serialized it.
            '[hash of namespace]_[name]_[id].json
            Dim match = _FileNameRegex.Match(fi.Name)
            If match.Success Then
                ' Only the id has to parse; the name group is used only in the load log message.
                If Guid.TryParse(match.Groups("id").Value, id) Then
                    typeName = match.Groups("name").Value
                    fileLooksGood = True
                End If
            Else
                'try legacy match (to support older store nodes)
                Dim matchLegacy = _FileNameRegexLegacy.Match(fi.Name)
                ' This is tried only when the current pattern fails to match. For example,
                ' "<guid>_Widget.json" gives the id from the first segment and Widget as the name.
                If matchLegacy.Success AndAlso Guid.TryParse(matchLegacy.Groups("id").Value, id) Then
                    typeName = matchLegacy.Groups("name").Value
                    fileLooksGood = True
                End If
            End If

            If Not fileLooksGood Then
                _Trace.Warning("Store node has invalid file name '{fileName}'.", fi.Name)
                ' Ignore falls to Case Else and simply skips the file.
                Select Case _DeleteDamagedNodesBehavior
                    Case DamagedNodesOnLoadBehavior.DeleteAndIgnore
                        DeleteDamagedFile(fi)
                        Continue For
                    Case DamagedNodesOnLoadBehavior.ThrowException
                        Throw New Exception($"Store node has invalid file name '{fi.Name}'.")
                    Case Else
                        Continue For
                End Select
            End If

            Dim pNode As PersistentNode = Nothing
            Try
                pNode = JsonConvert.DeserializeObject(Of PersistentNode)(File.ReadAllText(fi.FullName), _JsonSettings)
                ' A file containing JSON null deserializes to Nothing and is then handled as
                ' damaged, the same as a parse error.
                If pNode Is Nothing Then Throw New Exception("Not a PersistentNode.")
            Catch ex As Exception
                _Trace.Warning(ex, "Error deserializing PersistentNode '{fileName}'.", fi.Name)
                Select Case _DeleteDamagedNodesBehavior
                    Case DamagedNodesOnLoadBehavior.DeleteAndIgnore
                        DeleteDamagedFile(fi)
                    Case DamagedNodesOnLoadBehavior.ThrowException
                        Throw New Exception($"Error deserializing PersistentNode '{fi.Name}'.", ex)
                End Select
                ' Reached for DeleteAndIgnore and Ignore; ThrowException has already left the
                ' method.
                Continue For
            End Try


            _Trace.Information("Loaded '{typeName}'", typeName)
            Yield pNode
        Next

    End Function
End Class
End Namespace
