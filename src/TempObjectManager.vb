Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports BrisaTec.Configs
Imports BrisaTec.HelperClasses
Imports System.Timers

''' <summary>
''' Holds only shared, process-wide state: a dictionary of BaseClassData objects keyed by tag, each
''' mirrored to a .tmp file under tempPath through BinaryFormatter. Objects enter through
''' createNewInstance, which writes the file at once and starts reSaveTimer; each tick then rewrites
''' every registered object, so later changes to them are saved again. ReadTempFolder restores the
''' files into the dictionary, RemoveInstance drops entries together with their files, and
''' cleanupTempObjects deletes files whose tag has no entry.
''' </summary>
Public Class TempObjectManager

    'Used to store actual paths for Temp Objects. Objects will be stored in a location like this: Tempfolder(where ever the DATA folder is) \ tableName(e.g.: couriers) \ ID(e.g: 100) \ foreignTableName(e.g: arti_couriers).tmp
    'Objects are identified by ID their Type and foreignTableName
    Private Shared objectDictionary As New Dictionary(Of String, BaseClassData)
    ''' <summary>
    ''' Raised by ReadTempFolder only when loading left at least one object in the dictionary; the
    ''' list is a fresh copy of the values.
    ''' </summary>
    Public Shared Event tempFilesExist(ByVal tmpObjectList As List(Of BaseClassData))
    ''' <summary>
    ''' Raised by RemoveInstance once per .tmp file it actually deletes, so it can fire twice for
    ''' one object when files for both tag forms existed, and not at all when no file was found or
    ''' the file was locked.
    ''' </summary>
    Public Shared Event removedInstance(ByVal removedObject As BaseClassData)
    Public Const BACKSLASH As Char = "\"c
    Public Const SLASH As Char = "/"c
    ''' <summary>
    ''' Shared field, but SaveTempObject and ReadObject each replace it with a new BinaryFormatter
    ''' before use.
    ''' </summary>
    Private Shared bFormatter As New BinaryFormatter()
    ''' <summary>
    ''' Fires every 10000 ms and repeats because AutoReset is True; it starts disabled, runs only
    ''' after createNewInstance or KeepUpdated starts it, and is stopped by RemoveInstance or
    ''' ReadTempFolder once the dictionary is empty.
    ''' </summary>
    Private Shared WithEvents reSaveTimer As New System.Timers.Timer With {.Interval = 10000, .AutoReset = True, .Enabled = False}
    ''' <summary>
    ''' Global switch checked first by shouldObjectBeSaved and cleanupTempObjects;
    ''' shouldObjectBeSaved turns it off when the default root namespace equals
    ''' BrisaTecConfig.RootNameSpace, and nothing in this class turns it back on.
    ''' </summary>
    Public Shared TempObjectsEnabled As Boolean = True

    ''' <summary>
    ''' Read from ConfigManager.UserTempPath on every access, so a changed setting applies to the
    ''' next path built.
    ''' </summary>
    Public Shared ReadOnly Property tempPath As String
        Get
            Return ConfigManager.UserTempPath
        End Get
    End Property

    ''' <summary>
    ''' Looks up objectTag directly; on a miss it scans keys containing # for an object whose
    ''' tableName and ID, joined by a dot, equal objectTag. Example: asking for couriers.100 finds
    ''' an entry under a #-key whose object has tableName couriers and ID 100; that object is
    ''' removed, registered again under its ToString(False) tag, and the lookup is repeated. Returns
    ''' Nothing when nothing matches or the dictionary is Nothing.
    ''' </summary>
    Public Shared ReadOnly Property getObject(ByVal objectTag As String) As BaseClassData
        Get
            If Not IsNothing(objectDictionary) Then
                If objectDictionary.ContainsKey(objectTag) Then
                    Return objectDictionary(objectTag)
                Else
                    Try
                        Dim oldKey As String = Nothing

                        ' The whole scan finishes before anything is removed, so the dictionary is
                        ' not changed while it is enumerated; with several matches the last one
                        ' wins.
                        For Each key As String In objectDictionary.Keys
                            If key.Contains("#") Then
                                If objectTag = objectDictionary.Item(key).tableName & "." & objectDictionary.Item(key).ID Then
                                    oldKey = key
                                End If
                            End If
                        Next

                        If Not String.IsNullOrEmpty(oldKey) Then
                            Dim object_data As BaseClassData = objectDictionary.Item(oldKey)
                            ' Removal comes first so the old key and its .tmp files are gone
                            ' before createNewInstance adds the object under its current tag and
                            ' writes a new file.
                            Call RemoveInstance(object_data)
                            Call createNewInstance(object_data)
                            ' If createNewInstance skipped the object or its tag differs from
                            ' objectTag, this lookup throws KeyNotFoundException, which the catch
                            ' logs before Nothing is returned.
                            Return objectDictionary(objectTag)
                        Else
                            LogManager.logInfo("Objekt " & objectTag & " wurde nicht gefunden.", True, False)
                        End If
                    Catch ex As Exception
                        LogManager.logDebug("Failed to find object with fitting ID: " & ex.Message, True, Nothing)
                    End Try
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds tempPath plus tag plus .tmp, adding a backslash only when tempPath lacks a trailing
    ''' separator: C:\Temp with couriers.100 gives C:\Temp\couriers.100.tmp. Returns Nothing when
    ''' tempPath is empty, and File.Exists then reports False.
    ''' </summary>
    Private Shared Function getTempPath(ByVal objectTag As String) As String
        If String.IsNullOrEmpty(tempPath) Then
            Return Nothing
        ElseIf tempPath.EndsWith("\") Or tempPath.EndsWith("/") Then
            Return tempPath & objectTag & ".tmp"
        Else
            Return tempPath & "\" & objectTag & ".tmp"
        End If

    End Function

    ''' <summary>
    ''' Three gates in order: the global switch, the root namespace check, and membership of
    ''' tableName in tablesWithTabPages; when that list is Nothing every table passes.
    ''' </summary>
    Private Shared Function shouldObjectBeSaved(ByVal tableName As String) As Boolean

        If TempObjectsEnabled = False Then
            Return False
        End If
        ' The switch is cleared here as a side effect, so every later call returns False at the
        ' first gate.
        If ObjectCreationManager.defaultRootNameSpace = BrisaTecConfig.RootNameSpace Then
            TempObjectsEnabled = False
            Return False
        End If
        If Not IsNothing(DBs.DataBaseManager.tablesWithTabPages) Then
            If DBs.DataBaseManager.tablesWithTabPages.Contains(tableName) = False Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Registers obj under obj.ToString(False) unless it belongs to the BrisaTecConfig root
    ''' namespace or its table is not saved; obj is passed ByRef but never reassigned.
    ''' </summary>
    Public Shared Sub createNewInstance(ByRef obj As BaseClassData)
        If obj.RootNameSpace = BrisaTecConfig.RootNameSpace Then
            Exit Sub
        End If
        If shouldObjectBeSaved(obj.tableName) = False Then
            Exit Sub
        End If
        If IsNothing(objectDictionary) Then
            objectDictionary = New Dictionary(Of String, BaseClassData)
        End If
        If Not IsNothing(obj) Then
            If objectDictionary.ContainsKey(obj.ToString(False)) = False Then   'dictionary has no element with same id
                ' The same object (by Equals) under a different key is removed first, together
                ' with its files, so one object keeps a single entry; it is then written to disk
                ' at once.
                If objectDictionary.Values.Contains(obj) Then
                    Call RemoveInstance(obj)
                End If
                objectDictionary.Add(obj.ToString(False), obj)
                Call SaveTempObject(obj.ToString(False))
                If reSaveTimer.Enabled = False Then
                    reSaveTimer.Start()
                End If
            Else        'dictionary already has a available ID
                ' An existing tag only gets its value replaced, without an immediate write; the
                ' next timer tick persists it.
                objectDictionary(obj.ToString(False)) = obj
                If reSaveTimer.Enabled = False Then
                    reSaveTimer.Start()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only when the tag exists and the stored object Equals obj; a different object under the
    ''' same tag gives False.
    ''' </summary>
    Public Shared Function checkForObject(ByRef obj As BaseClassData, ByVal objectTag As String) As Boolean
        If IsNothing(objectDictionary) Then
            Return False
        End If
        If objectDictionary.ContainsKey(objectTag) = False Then
            Return False
        ElseIf objectDictionary(objectTag).Equals(obj) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function checkForObjectTag(ByVal objectTag As String) As Boolean
        If IsNothing(objectDictionary) Then
            Return False
        End If
        If objectDictionary.ContainsKey(objectTag) = False Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Removes the object under both tag forms, ToString(False) and ToString(True), and under one
    ''' further key whose value Equals it, then deletes the .tmp file for each tag form. A locked
    ''' file is only logged and stays on disk, so a later ReadTempFolder can load it again. Errors
    ''' are logged, not thrown.
    ''' </summary>
    Public Shared Sub RemoveInstance(ByVal objectToRemove As BaseClassData)
        Try
            If objectDictionary.ContainsKey(objectToRemove.ToString(False)) Then
                objectDictionary.Remove(objectToRemove.ToString(False))
            End If
            If objectDictionary.ContainsKey(objectToRemove.ToString(True)) Then
                objectDictionary.Remove(objectToRemove.ToString(True))
            End If
            If objectDictionary.Values.Contains(objectToRemove) Then
                Dim keyOfObject As String = Nothing
                ' Only the last matching key found is removed, so at most one extra key goes per
                ' call.
                For Each key As String In objectDictionary.Keys
                    If objectDictionary(key).Equals(objectToRemove) Then
                        keyOfObject = key
                    End If
                Next
                If Not String.IsNullOrEmpty(keyOfObject) Then
                    objectDictionary.Remove(keyOfObject)
                End If
            End If
            If System.IO.File.Exists(getTempPath(objectToRemove.ToString(False))) Then
                If Not FilesystemHelper.IsFileLocked(getTempPath(objectToRemove.ToString(False))) Then
                    System.IO.File.Delete(getTempPath(objectToRemove.ToString(False)))
                    RaiseEvent removedInstance(objectToRemove)
                Else
                    LogManager.logDebug("File " & getTempPath(objectToRemove.ToString(False)) & " is in use, could not delete file", True, Nothing)
                End If
            End If
            If System.IO.File.Exists(getTempPath(objectToRemove.ToString(True))) Then
                If Not FilesystemHelper.IsFileLocked(getTempPath(objectToRemove.ToString(True))) Then
                    System.IO.File.Delete(getTempPath(objectToRemove.ToString(True)))
                    RaiseEvent removedInstance(objectToRemove)
                Else
                    LogManager.logDebug("File " & getTempPath(objectToRemove.ToString(True)) & " is in use, could not delete file", True, Nothing)
                End If
            End If
            ' With no objects left there is nothing to rewrite, so periodic saving stops.
            If objectDictionary.Count = 0 Then
                reSaveTimer.Stop()
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error removing Instance", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' The table name is the tag text before its first dot, e.g. couriers from couriers.100; a tag
    ''' without a dot makes Substring throw, and the catch logs it with nothing written.
    ''' </summary>
    Private Shared Sub SaveTempObject(ByVal objectTag As String)
        Try
            If Not shouldObjectBeSaved(objectTag.Substring(0, objectTag.IndexOf("."))) Then
                Return
            End If
            If objectDictionary.ContainsKey(objectTag) Then
                If Not System.IO.Directory.Exists(tempPath) Then
                    System.IO.Directory.CreateDirectory(tempPath)
                End If
                ' An existing file is deleted before writing; if it is locked the whole save is
                ' skipped and the old content remains until a later tick succeeds.
                If System.IO.File.Exists(getTempPath(objectTag)) Then
                    If Not FilesystemHelper.IsFileLocked(getTempPath(objectTag)) Then
                        System.IO.File.Delete(getTempPath(objectTag))
                    Else
                        LogManager.logDebug("Could not delete temp file " & getTempPath(objectTag) & " in SaveTempObject function: File is locked.", True, Nothing)
                        Exit Sub
                    End If
                End If
                ' The whole object graph is serialized, so every type reachable from the stored
                ' object must be serializable, or the catch logs the failure.
                Using fs As New System.IO.FileStream(getTempPath(objectTag), System.IO.FileMode.Create)
                    bFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    If objectDictionary.ContainsKey(objectTag) Then
                        bFormatter.Serialize(fs, objectDictionary(objectTag))
                    End If
                End Using

            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error serialising file to hard drive. No tempfile created.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread; Dispatcher.Invoke runs the save
    ''' loop synchronously on the application's dispatcher thread instead. Any exception, such as
    ''' Application.Current being Nothing, is swallowed, and the timer keeps running.
    ''' </summary>
    Private Shared Sub ReSaveTimer_Elapsed() Handles reSaveTimer.Elapsed
        Try
            Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                  For Each key As String In objectDictionary.Keys
                                                                      Call SaveTempObject(key)
                                                                  Next
                                                              End Sub))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Restores saved objects: with 100 or more .tmp files the user is asked whether to delete them
    ''' all (99 files load without asking). Yes deletes and recreates the temp directory and clears
    ''' the list, so nothing is loaded. Otherwise ReadObject deserializes each file and
    ''' tempFilesExist reports the result. The timer is not started here; KeepUpdated or
    ''' createNewInstance does that.
    ''' </summary>
    Public Shared Sub ReadTempFolder()
        Try
            If IsNothing(objectDictionary) Then
                objectDictionary = New Dictionary(Of String, BaseClassData)
            End If
            Dim listOfTempFiles As List(Of String) = ReadTempFolderFileNames()
            If listOfTempFiles.Count >= 100 Then
                If MessageBoxResult.Yes = MessageBox.Show("Es sind " & listOfTempFiles.Count & " temporäre Objekte vorhanden, dies kann die Performance beeinträchtigen." & Environment.NewLine & "Sollen die temporären Objekte gelöscht werden?", "Temporäre Objekte bereinigen", MessageBoxButton.YesNo) Then
                    LogManager.logDebug("Deleting directory " & tempPath & " with " & listOfTempFiles.Count & " files.", True, Nothing)
                    My.Computer.FileSystem.DeleteDirectory(tempPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    LogManager.logDebug("Creating directory " & tempPath & " again.", True, Nothing)
                    My.Computer.FileSystem.CreateDirectory(tempPath)
                    listOfTempFiles.Clear()
                End If
            End If

            For Each file As String In listOfTempFiles
                ReadObject(file)
            Next
            If objectDictionary.Count = 0 Then
                reSaveTimer.Stop()
            Else
                RaiseEvent tempFilesExist(objectDictionary.Values.ToList)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Could Not read temp files. ", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Directory.GetFiles returns full paths, so the tag is the text after the last backslash
    ''' without its last extension: C:\Temp\couriers.100.tmp gives couriers.100. A missing folder
    ''' gives an empty list, and repeated tags are listed once.
    ''' </summary>
    Private Shared Function ReadTempFolderFileNames() As List(Of String)
        Dim tempObjectNames As New List(Of String)
        If System.IO.Directory.Exists((tempPath)) Then
            Dim rawFiles() As String = System.IO.Directory.GetFiles((tempPath))
            If Not IsNothing(rawFiles) Then
                For Each fileName In rawFiles
                    If fileName.EndsWith(".tmp") Then
                        Dim objectTag As String = fileName.Substring((fileName.LastIndexOf("\") + 1))
                        objectTag = objectTag.Remove(objectTag.LastIndexOf("."))
                        If Not tempObjectNames.Contains(objectTag) Then
                            tempObjectNames.Add(objectTag)
                        End If
                    End If
                Next
            End If
        End If
        Return tempObjectNames
    End Function

    ''' <summary>
    ''' Starts periodic rewriting without registering anything, e.g. after ReadTempFolder has loaded
    ''' objects.
    ''' </summary>
    Public Shared Sub KeepUpdated()
        If reSaveTimer.Enabled = False Then
            reSaveTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Loads one .tmp file into the dictionary under the tag taken from its file name, not under
    ''' the object's own ToString, and returns it. Any failure closes the stream, deletes the file
    ''' and logs, so a broken file is read at most once; skipped tables, empty files and failures
    ''' give Nothing.
    ''' </summary>
    Private Shared Function ReadObject(ByVal objectTag As String) As BaseClassData
        If Not shouldObjectBeSaved(objectTag.Substring(0, objectTag.IndexOf("."))) Then
            Return Nothing
        End If
        Dim fs As System.IO.FileStream = Nothing
        Try
            bFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            Dim fInfo As New IO.FileInfo(getTempPath(objectTag))
            ' A zero-length file, such as one left when serialization failed after FileMode.Create
            ' had made it, is deleted without being deserialized.
            If fInfo.Length = 0 Then
                Call fInfo.Delete()
                Return Nothing
            End If
            fs = New IO.FileStream(getTempPath(objectTag), System.IO.FileMode.Open)
            Dim deserialized_Obj As Object = bFormatter.Deserialize(fs)
            ' Accepts BaseClassData and any subclass; anything else falls through to the final
            ' Return Nothing.
            If GetType(BaseClassData).IsAssignableFrom(deserialized_Obj.GetType) Then
                Dim return_ObjectData As BaseClassData = DirectCast(deserialized_Obj, BaseClassData)
                If Not IsNothing(return_ObjectData) Then
                    Call return_ObjectData.reLinkPositions()
                    Call return_ObjectData.replaceAllValues(return_ObjectData, True, True)
                    return_ObjectData.isTempObject = True
                    If Not objectDictionary.ContainsKey(objectTag) Then
                        objectDictionary.Add(objectTag, return_ObjectData)
                    Else
                        objectDictionary(objectTag) = return_ObjectData
                    End If

                End If
                ' The stream is closed before resetEventHandler, whose failure is logged
                ' separately so the loaded object is still returned.
                fs.Close()
                Try
                    return_ObjectData.resetEventHandler()
                Catch ex As Exception
                    LogManager.logError(ex, "Could not reset Event Handler", True, False)
                End Try
                Return return_ObjectData
            End If
        Catch ex As Exception
            ' Closing first releases this process's own handle so File.Delete below is not blocked
            ' by it.
            If Not IsNothing(fs) Then
                If fs.CanRead Then
                    fs.Close()
                End If
            End If
            LogManager.logDebug("Temp file for " & objectTag & " couldn't be read and will be deleted for all eternity.", True, Nothing)
            System.IO.File.Delete(getTempPath(objectTag))
            LogManager.logError(ex, "Error deserialising Object: ", True, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Round-trips obj through a memory stream to build a separate object graph; if serialization
    ''' fails the error is logged and the original obj itself is returned, so callers cannot tell it
    ''' from a copy.
    ''' </summary>
    Public Shared Function DeepClone(Of T)(ByVal obj As T) As T
        Try
            Dim ms As New IO.MemoryStream()
            Dim formatter As New BinaryFormatter()
            formatter.Serialize(ms, obj)
            ms.Seek(0, SeekOrigin.Begin)
            Dim deserialized_obj As Object = formatter.Deserialize(ms)
            If Not IsNothing(deserialized_obj) Then
                Return DirectCast(deserialized_obj, T)
            End If
            Return Nothing
        Catch ex As Exception
            LogManager.logError(ex, "Could not DeepClone Object. ", True, False)
            Return obj
        End Try
    End Function

    ''' <summary>
    ''' The stream position after serializing equals the number of bytes written; unlike DeepClone,
    ''' exceptions are not caught here.
    ''' </summary>
    Public Shared Function GetSerializedSize(ByVal myObject As Object) As Long
        Using memStream As New System.IO.MemoryStream()
            Dim binFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            binFormatter.Serialize(memStream, myObject)
            Return memStream.Position
        End Using
    End Function

    ''' <summary>
    ''' Deletes .tmp files whose tag has no dictionary entry, e.g. couriers.100.tmp when no
    ''' couriers.100 key exists; does nothing while TempObjectsEnabled is False.
    ''' </summary>
    Public Shared Sub cleanupTempObjects()
        Try
            If TempObjectsEnabled = False Then Exit Sub
            Dim temp_file_list As List(Of String) = ReadTempFolderFileNames()
            For Each file In temp_file_list
                If Not objectDictionary.ContainsKey(file) Then
                    If System.IO.File.Exists(getTempPath(file)) AndAlso Not FilesystemHelper.IsFileLocked(getTempPath(file)) Then
                        System.IO.File.Delete(getTempPath(file))
                    Else
                        LogManager.logDebug("File " & getTempPath(file) & " is in use, could not delete file", True, Nothing)
                    End If
                End If
            Next
        Catch ex As Exception
            LogManager.logError(ex, "Failed to cleanup temp files", True, False)
        End Try

    End Sub

End Class
