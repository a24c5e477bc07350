' Merges, finds and processes duplicate Outlook messages through a Redemption RDO session and an
' FTLib4Dups helper, with messages addressed by entry ID and store ID. LogOn must run first: it
' stores the localization, opens the session, and sets up logging, registry and the helper. Merge,
' ProceedDuplicates and FindDuplicates resolve IDs through OpenMessage, pass the RDO objects to
' FTLib4Dups, and release them in Finally blocks before forcing garbage collection. Errors go to
' FTErrorLogger and come back as -100 rather than as exceptions. The session, localization and
' registry are Shared, so Dispose on any instance logs off the session that every instance uses.
Imports System.Runtime.InteropServices
Imports Redemption
Imports System.IO


Partial Public Class FTDuplicatesManager



    ''' <summary>
    ''' first call sub
    ''' </summary>
    ''' <param name="ApplicationName">Application Name for debug needs</param>
    ''' <param name="Localization">set language</param>
    Public Sub LogOn(ByVal ApplicationName As String, ByVal LogPath As String, ByVal SaveDebugInfo As Boolean, ByVal Localization As FTLocalization)
        ' This check sits outside the Try, so a missing localization throws to the caller instead
        ' of only being logged. The localization is stored before the session opens, so
        ' GetLocalizedText works even if Logon fails.
        If Localization Is Nothing Then Throw New Exception("LogOn() Params not set")
        _localization = Localization
        Try
            ' Any failure from here on is only logged, and _lib4Dups stays Nothing;
            ' GetBackupConfiltFolder later reports that as "Please, logon first".
            _rdoSession = RedemptionLoader.new_RDOSession()
            _rdoSession.Logon()
            _title = ApplicationName
            _personalDir = LogPath
            FTErrorLogger.SaveDebugInfo = SaveDebugInfo
            _debugMode = SaveDebugInfo
            _registryPathDefault = "Software\braveBex\" & Title & "\" & "default"
            _registry = New FTRegistry
            _registry.Init(FTRegistry.RegistryLocation.CurrentUser)
            _lib4Dups = New FTLib4Dups
        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
    End Sub
    ''' <summary>
    ''' merge items
    ''' </summary>
    ''' <param name="ReceivedItemFile">new file</param>
    ''' <param name="ExistingItem">existing outlook item</param>
    ''' <param name="sIdentificator">used for debug</param>
    ''' <remarks>Be sure:call GC.Collect() after call this function</remarks>
    Public Function Merge(ByVal ReceivedItemFile As String, ByVal ExistingItem As ItemDescription, Optional sIdentificator As String = "") As Short
        Dim newMsg As IRDOMail = Nothing
        Dim existingMsg As IRDOMail = Nothing
        Try
            ' The received item is read from a .msg file path, while the existing item is looked
            ' up in a store through OpenMessage.
            newMsg = RDOSession.GetMessageFromMsgFile(ReceivedItemFile, False)
            existingMsg = Me.OpenMessage(ExistingItem.EntryId, ExistingItem.StoreId)
            ' FTLib4Dups.Merge takes a list of candidates, so the single existing item is wrapped
            ' in a one-element list.
            Dim list As New List(Of Redemption.RDOMail)
            list.Add(existingMsg)
            Return _lib4Dups.Merge(newMsg, list, sIdentificator)
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            ' -100 is the error code shared by Merge, ProceedDuplicates and FindDuplicates; any
            ' other value is FTLib4Dups' own result, passed through unchanged.
            Return -100
        Finally
            ' Finally runs after the Return in Try, so both COM objects are released on success
            ' and on failure; the list holds the same reference as existingMsg.
            If existingMsg IsNot Nothing Then Marshal.ReleaseComObject(existingMsg)
            If newMsg IsNot Nothing Then Marshal.ReleaseComObject(newMsg)
            ' Collecting right after the releases frees leftover runtime wrappers for COM objects
            ' promptly; the remarks ask callers to collect as well.
            GC.Collect()
            GC.Collect()
        End Try
    End Function


    ''' <summary>
    ''' proceed duplicates
    ''' </summary>
    ''' <remarks>Be sure:call GC.Collect() after call this function</remarks>
    Public Function ProceedDuplicates(ByRef receivedItem As ItemDescription,
                                    ByRef duplicates As List(Of ItemDescription),
                                      Optional ByVal UserSelection As eUsrSelection = eUsrSelection.usrMergeItems, Optional sIdentificator As String = "") As Short
        Dim newMsg As IRDOMail = Nothing
        Dim duplicatesRDO As New List(Of Redemption.RDOMail)
        Try
            newMsg = Me.OpenMessage(receivedItem.EntryId, receivedItem.StoreId)
            For Each duplicate As ItemDescription In duplicates
                ' duplicatesRDO is declared outside Try, so if an OpenMessage call throws partway
                ' through, the messages opened so far are still released in Finally.
                duplicatesRDO.Add(Me.OpenMessage(duplicate.EntryId, duplicate.StoreId))
            Next
            Return _lib4Dups.ProceedDuplicates(newMsg, duplicatesRDO, UserSelection, sIdentificator)
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return -100
        Finally
            For Each item As RDOMail In duplicatesRDO
                If item IsNot Nothing Then
                    Marshal.ReleaseComObject(item)
                End If
            Next
            If newMsg IsNot Nothing Then
                Marshal.ReleaseComObject(newMsg)
            End If
            GC.Collect()
            GC.Collect()
        End Try
    End Function

    ''' <summary>
    ''' Resolves the store by ID and first looks the message up in the store returned by
    ''' UnwrapStore. If that step throws, it falls back to the original store. Exceptions from the
    ''' fallback reach the caller. The intermediate store objects are released here, but the caller
    ''' owns the returned message and must release it.
    ''' </summary>
    Public Function OpenMessage(ByRef messageId As String, ByRef storeId As String) As IRDOMail
        Dim rdosStores As iRDOStores = Nothing
        Dim rdosStore As IRDOStore = Nothing
        Dim rdostempstore As IRDOStore = Nothing
        Try
            rdosStores = RDOSession.Stores
            rdosStore = rdosStores.GetStoreFromID(storeId)
            Try
                rdostempstore = rdosStores.UnwrapStore(rdosStore)
                Return rdostempstore.GetMessageFromID(messageId)
            Catch
                Return rdosStore.GetMessageFromID(messageId)
            End Try
        Finally
            If rdostempstore IsNot Nothing Then
                Marshal.ReleaseComObject(rdostempstore)
            End If
            If rdosStore IsNot Nothing Then
                Marshal.ReleaseComObject(rdosStore)
            End If
            If rdosStores IsNot Nothing Then
                Marshal.ReleaseComObject(rdosStores)
            End If
        End Try
    End Function
    ''' <summary>
    ''' find duplicates
    ''' </summary>
    ''' <remarks>Be sure:call GC.Collect() after call this function</remarks>
    Public Function FindDuplicates(ByRef ReceivedItem As ItemDescription,
                                   ByRef foundItemsList As List(Of String),
                                   Optional ByVal UserSelection As eUsrSelection = eUsrSelection.usrMergeItems, Optional sIdentificator As String = "") As Short
        ' Only entry IDs of the duplicates are returned, without store IDs. Each RDO object is
        ' released as soon as its ID has been read.
        Dim newMsg As IRDOMail = Nothing
        Try
            newMsg = Me.OpenMessage(ReceivedItem.EntryId, ReceivedItem.StoreId)
            Dim oDuplicates As New List(Of Redemption.RDOMail)
            Dim iRet As Short = _lib4Dups.FindDuplicates(newMsg, oDuplicates, UserSelection, sIdentificator)
            ' IDs are appended to the caller's list, which is not cleared first, so entries
            ' already in it remain.
            For Each item As RDOMail In oDuplicates
                If item IsNot Nothing Then
                    foundItemsList.Add(item.EntryID)
                    Marshal.ReleaseComObject(item)
                End If
            Next
            Return iRet
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return -100
        Finally
            If newMsg IsNot Nothing Then Marshal.ReleaseComObject(newMsg)
            GC.Collect()
            GC.Collect()
        End Try
    End Function


    ''' <summary>
    ''' Returns the folder through the ByRef parameter; on failure oFolder keeps its previous value
    ''' and the error is only logged.
    ''' </summary>
    Public Sub GetBackupConfiltFolder(ByRef oFolder As RDOFolder, Optional ByVal bBackupFolder As Boolean = True, Optional ByVal bDoNotCreate As Boolean = False)
        Try
            If _lib4Dups Is Nothing Then Throw New Exception("Please, logon first")
            oFolder = _lib4Dups.GetBackupConflictFolder(bBackupFolder, bDoNotCreate)
        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The first parameter is not used. Three fixed keys map to localized folder names; an unknown
    ''' key, or a call before LogOn, returns "&lt;-----&gt;".
    ''' </summary>
    Public Shared Function GetLocalizedText(ByVal trash As String, ByVal FolderName As String) As String
        Try
            If _localization Is Nothing Then Throw New Exception("Please logon first and pass localization params")
            Select Case FolderName
                Case "BackupsFolder"
                    Return _localization.BackupFolderName
                Case "ConflictsFolder"
                    Return _localization.ConflictsFolderName
                Case "DuplicateIssues"
                    Return _localization.DuplicateIssuesName
                Case Else
                    Return "<----->"
            End Select
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return "<----->"
        End Try
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The disposing branch only drops managed references. The shared session is logged off and
        ' released whether or not disposing is True.
        If Not Me.disposedValue Then
            If disposing Then
                _lib4Dups = Nothing
                _localization = Nothing
                _registry = Nothing
            End If

            If _rdoSession IsNot Nothing Then
                _rdoSession.Logoff()
                Marshal.ReleaseComObject(_rdoSession)
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Не изменяйте этот код. Разместите код очистки выше в методе Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
