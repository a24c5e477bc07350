' Decides whether two contacts found as duplicates may be merged, and keeps backups of mail
' folders touched by merges. Backup counts merges per folder in _mergedItems and copies each
' merged item into a Backups folder under a Duplicate Issues folder, which GetBackupConflictFolder
' finds or creates and records in the registry. Once a folder reaches SafeMergeLimit, BackupFolder
' copies the whole folder through CopyOLFolder instead, and later calls skip that folder. LogMerge
' appends each rule decision to a log file when debug mode is on. All of it is compiled only when
' LightVersion is not defined.
#If Not LightVersion Then
Imports System.IO
Partial Class FTLib4Dups

    ''' <summary>
    ''' Returns True on only three paths: all four name fields are non-blank; otherwise both company
    ''' names are equal ignoring spaces and case; otherwise both company names are blank and an
    ''' e-mail address of the first contact is one of the second's. Every other path returns the
    ''' default False, as do Nothing inputs and exceptions. Blank means empty after spaces are
    ''' removed. The company parameters are ByVal, so the names worked out here never reach the
    ''' caller.
    ''' </summary>
    Private Function CheckContactsForMerge(ByVal oItem1 As Redemption.RDOContactItem, ByVal oItem2 As Redemption.RDOContactItem, ByVal sItem1CompanyName As String, ByVal sItem2CompanyName As String) As Boolean

        Try
            If oItem1 Is Nothing Or oItem2 Is Nothing Then Exit Function

            ' The company name is CompanyName, falling back to Companies when CompanyName is
            ' blank; Len used as a condition is true for any non-zero length.
            If Len(Replace(oItem1.CompanyName, " ", "")) Then
                sItem1CompanyName = oItem1.CompanyName
            Else
                If Len(Replace(oItem1.Companies, " ", "")) Then
                    sItem1CompanyName = oItem1.Companies
                End If
            End If

            If Len(Replace(oItem2.CompanyName, " ", "")) Then
                sItem2CompanyName = oItem2.CompanyName
            Else
                If Len(Replace(oItem2.Companies, " ", "")) Then
                    sItem2CompanyName = oItem2.Companies
                End If
            End If

            'Do not merge if FirstName or LastName are absent in any record
            If Len(Replace(oItem1.FirstName, " ", "")) <> 0 And Len(Replace(oItem1.LastName, " ", "")) <> 0 And Len(Replace(oItem2.FirstName, " ", "")) <> 0 And Len(Replace(oItem2.LastName, " ", "")) <> 0 Then
                CheckContactsForMerge = True
            Else
                ' And binds tighter than Or, so this tests whether either contact has exactly one
                ' of its two names; a contact with neither name passes on to the company rules.
                If Len(Replace(oItem1.FirstName, " ", "")) = 0 And Len(Replace(oItem1.LastName, " ", "")) <> 0 Or Len(Replace(oItem1.FirstName, " ", "")) <> 0 And Len(Replace(oItem1.LastName, " ", "")) = 0 Or Len(Replace(oItem2.FirstName, " ", "")) = 0 And Len(Replace(oItem2.LastName, " ", "")) <> 0 Or Len(Replace(oItem2.FirstName, " ", "")) <> 0 And Len(Replace(oItem2.LastName, " ", "")) = 0 Then
                    Call LogMerge(oItem1, oItem2, FTDuplicatesManager.DebugMode, "Merge rule applied. Do not merge if one parameter missing FirstName or LastName")
                    Exit Function
                End If

                If Len(Replace(sItem1CompanyName, " ", "")) <> 0 And Len(Replace(sItem2CompanyName, " ", "")) <> 0 Then
                    ' Compare mode 1 is a text comparison, so "Acme Ltd" and "acmeltd" match once
                    ' spaces are removed.
                    If StrComp(Replace(sItem1CompanyName, " ", ""), Replace(sItem2CompanyName, " ", ""), 1) = 0 Then
                        'Do not merge if CompanyName is different in both records
                        CheckContactsForMerge = True
                        Exit Function
                    Else
                        Call LogMerge(oItem1, oItem2, FTDuplicatesManager.DebugMode, "Merge rule applied. Do not merge if CompanyName is different and no FirstName or LastName")
                        Exit Function
                    End If
                Else
                    ' Exactly one blank company blocks the merge, while two blank companies fall
                    ' through to the e-mail check.
                    If Len(Replace(sItem1CompanyName, " ", "")) <> 0 Or Len(Replace(sItem2CompanyName, " ", "")) <> 0 Then
                        'Do not merge if CompanyName is empty in one record and not empty in other record
                        Call LogMerge(oItem1, oItem2, FTDuplicatesManager.DebugMode, "Merge rule applied. Do not merge if CompanyName is different and no FirstName or LastName")
                        Exit Function
                    End If
                End If

                ' Merged only when an address of the first contact is also one of the second's.
                Dim sItem2Emails As String = LCase(";" & oItem2.Email1Address & ";" & oItem2.Email2Address & ";" & oItem2.Email3Address & ";")
                If Not (Len(Replace(oItem1.Email1Address, " ", "")) <> 0 And InStr(sItem2Emails, LCase(";" & oItem1.Email1Address & ";")) <> 0 Or _
                        Len(Replace(oItem1.Email2Address, " ", "")) <> 0 And InStr(sItem2Emails, LCase(";" & oItem1.Email2Address & ";")) <> 0 Or _
                        Len(Replace(oItem1.Email3Address, " ", "")) <> 0 And InStr(sItem2Emails, LCase(";" & oItem1.Email3Address & ";")) <> 0) Then
                    Call LogMerge(oItem1, oItem2, FTDuplicatesManager.DebugMode, "Merge rule applied. Do not merge if emails are different and no FirstName or LastName or CompanyName")
                Else
                    CheckContactsForMerge = True
                End If

            End If

        Catch ex As Exception
            Call FTErrorLogger.Log(ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes only when bLog is true and both items are present; each call opens the log in append
    ''' mode and closes it when the Using block ends. Subject and EntryID are resolved at run time
    ''' because the parameters are Object.
    ''' </summary>
    Private Sub LogMerge(ByVal oBaseItem As Object, ByVal oItem As Object, ByVal bLog As Boolean, ByVal sMessage As String)

        Try

            If (oBaseItem Is Nothing Or oItem Is Nothing) Or bLog = 0 Then Exit Sub

            Using sw As New StreamWriter(FTDuplicatesManager.PersonalDir & "Lib4Dups.log", True)

                ' These Static locals keep the last logged pair of entry IDs between calls, so
                ' several rule messages for one pair share a single header, and a new pair starts
                ' a new header with the time and both subjects.
                Static sBaseID As String
                Static sItemID As String

                If (oBaseItem.EntryID <> sBaseID Or oItem.EntryID <> sItemID) Then
                    sw.WriteLine("=======================================================")
                    sw.WriteLine(Now.ToString())
                    sw.WriteLine("Base item = " & oBaseItem.Subject & " ID = " & oBaseItem.EntryID)
                    sw.WriteLine("Temp item = " & oItem.Subject & " ID = " & oItem.EntryID)
                    sw.WriteLine("-------------------------------------------------------")


                    sBaseID = oBaseItem.EntryID
                    sItemID = oItem.EntryID


                End If

                If Len(sMessage) Then sw.WriteLine(sMessage)

            End Using

        Catch ex As Exception
            Call FTErrorLogger.Log(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Does anything only when IsBackupSupported gives a non-zero result and the BackupDuringMerge
    ''' setting is "1", which is its default.
    ''' </summary>
    Private Sub Backup(ByVal Item As Redemption.RDOMail)
        If IsBackupSupported(Item) = 0 Then Exit Sub
        Try
            Dim oFT_Folder As FTFolder
            Dim oBackupFolder As Redemption.RDOFolder
            Dim oMail As Redemption.RDOMail
            Dim sFolderID As String

            If Item Is Nothing Then Exit Sub

            sFolderID = CType(Item.Parent, Redemption.RDOFolder).EntryID

            If FTDuplicatesManager.Registry.GetValue(FTDuplicatesManager.RegistryPathDefault, "BackupDuringMerge", "1") = "1" Then

                ' _mergedItems maps a folder entry ID to that folder's FTFolder merge state; a
                ' folder not yet in it gets a fresh FTFolder below.
                If _mergedItems Is Nothing Then
                    _mergedItems = New Dictionary(Of String, FTFolder)
                ElseIf _mergedItems.ContainsKey(sFolderID) Then
                    oFT_Folder = _mergedItems(sFolderID)
                End If

                If oFT_Folder Is Nothing Then
                    oFT_Folder = New FTFolder

                    oFT_Folder.EntryID = sFolderID
                    oFT_Folder.StoreID = CType(Item.Parent, Redemption.RDOFolder).StoreID
                Else
                    If oFT_Folder.Backed Then Exit Sub

                    ' The entry is removed here and added back afterwards because Dictionary.Add
                    ' throws on an existing key.
                    _mergedItems.Remove(sFolderID)

                    ' With the default limit of 15, calls one to fifteen each copy a single item
                    ' and raise the count to 15; the sixteenth call sees 15, marks the folder
                    ' Backed and copies the whole folder instead, and from then on the Backed
                    ' check above makes every call for that folder return at once.
                    If oFT_Folder.MergeCount = Convert.ToInt32(FTDuplicatesManager.Registry.GetValue(FTDuplicatesManager.RegistryPathDefault, "SafeMergeLimit", "15")) Then

                        oFT_Folder.Backed = True

                        _mergedItems.Add(oFT_Folder.EntryID, oFT_Folder)

                        Call BackupFolder(CType(Item.Parent, Redemption.RDOFolder))
                        Exit Sub
                    End If
                End If

                oFT_Folder.MergeCount = oFT_Folder.MergeCount + 1
                _mergedItems.Add(oFT_Folder.EntryID, oFT_Folder)

                oBackupFolder = GetBackupConflictFolder()
                If oBackupFolder Is Nothing Then Exit Sub
                Item.CopyTo(oBackupFolder)

                Try
                    ' The copy is taken to be the last item of the backup folder, since the
                    ' collection is 1-based; if that lookup fails, the copy is left unmarked.
                    oMail = oBackupFolder.Items.Item(oBackupFolder.Items.Count)
                Catch
                End Try

                If Not oMail Is Nothing Then
                    ' The unread flag is only kept once Save is called.
                    oMail.UnRead = True
                    oMail.Save()
                End If

                oBackupFolder = Nothing
                oFT_Folder = Nothing

            End If
        Catch ex As Exception
            Call FTErrorLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the Backups folder when bBackupFolder is True, otherwise the Conflicts folder; both
    ''' are children of the Duplicate Issues folder beside the Inbox. Each folder is looked up first
    ''' by the entry ID stored in the registry, then by its localized name, and is created if still
    ''' missing unless bDoNotCreate is set. The IDs found are written back to the registry so later
    ''' calls succeed on the ID lookup. Any failure is logged and gives Nothing; with bDoNotCreate
    ''' this happens whenever either folder is missing, since the registry writes need both.
    ''' </summary>
    Public Function GetBackupConflictFolder(Optional ByVal bBackupFolder As Boolean = True, Optional ByVal bDoNotCreate As Boolean = False) As Redemption.RDOFolder

        Dim oFolder As Redemption.RDOFolder
        Dim oBackupConflictFolder As Redemption.RDOFolder
        Dim sRegFolderID As String
        Dim sFolderName As String
        Dim sDeletedItemsEntryID As String = ""

        Try
            ' if this method throws the exception, it causes the message to remain unhandled during the synchronization
            '  so if we continue as if GetBackupConflictFolder is valid, there is no problem

            sRegFolderID = ""
            oFolder = Nothing
            oBackupConflictFolder = Nothing
            sFolderName = ""

            sRegFolderID = FTDuplicatesManager.Registry.GetValue(FTDuplicatesManager.RegistryPathDefault, "DuplicateIssues", "")

            ' Failures in this lookup and the ones below are swallowed so that the next fallback
            ' can still run.
            Try
                If Len(sRegFolderID) Then _
                    oFolder = FTDuplicatesManager.RDOSession.GetFolderFromID(sRegFolderID, FTDuplicatesManager.RDOSession.Stores.DefaultStore.EntryID)
            Catch
            End Try

            Try
                If oFolder Is Nothing Then oFolder = FTDuplicatesManager.RDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox).Parent.Folders.Item(FTDuplicatesManager.GetLocalizedText("CLib4Dups", "DuplicateIssues"))
            Catch
            End Try

            Try
                If Not oFolder Is Nothing Then
                    ' A Duplicate Issues folder sitting directly in Deleted Items is ignored and a
                    ' new one is created; its ID is kept so that its subfolders are rejected too.
                    If oFolder.Parent.EntryID = FTDuplicatesManager.RDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems).EntryID Then
                        sDeletedItemsEntryID = oFolder.EntryID
                        oFolder = Nothing
                    End If
                End If
            Catch
            End Try

            Try
                If oFolder Is Nothing And Not bDoNotCreate Then

                    oFolder = FTDuplicatesManager.RDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox).Parent.Folders.Add(FTDuplicatesManager.GetLocalizedText("CLib4Dups", "DuplicateIssues"))

                End If
            Catch
            End Try

            If oFolder Is Nothing And Not bDoNotCreate Then Throw New Exception("Can't get and create 'Duplicate Issues' folder")

            If bBackupFolder Then
                sFolderName = FTDuplicatesManager.GetLocalizedText("CLib4Dups", "BackupsFolder")
                sRegFolderID = FTDuplicatesManager.Registry.GetValue(FTDuplicatesManager.RegistryPathDefault, "BackupsFolder", "") 'Get from registry
            Else
                sFolderName = FTDuplicatesManager.GetLocalizedText("CLib4Dups", "ConflictsFolder")
                sRegFolderID = FTDuplicatesManager.Registry.GetValue(FTDuplicatesManager.RegistryPathDefault, "ConflictsFolder", "") 'Get from registry
            End If

            Try
                If Len(sRegFolderID) Then _
                    oBackupConflictFolder = FTDuplicatesManager.RDOSession.GetFolderFromID(sRegFolderID, FTDuplicatesManager.RDOSession.Stores.DefaultStore.EntryID)
            Catch
            End Try

            Try
                If oBackupConflictFolder Is Nothing Then oBackupConflictFolder = oFolder.Folders.Item(sFolderName)
            Catch
            End Try


            If Not oBackupConflictFolder Is Nothing Then
                ' The same rule applies one level down: a Backups or Conflicts folder in Deleted
                ' Items, or in the discarded Duplicate Issues folder, is replaced.
                If oBackupConflictFolder.Parent.EntryID = FTDuplicatesManager.RDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems).EntryID Then oBackupConflictFolder = Nothing
                If Not oBackupConflictFolder Is Nothing AndAlso oBackupConflictFolder.Parent.EntryID = sDeletedItemsEntryID Then oBackupConflictFolder = Nothing
            End If

            Try
                If oBackupConflictFolder Is Nothing And Not bDoNotCreate Then

                    oBackupConflictFolder = oFolder.Folders.Add(sFolderName)

                End If
            Catch
            End Try

            If oBackupConflictFolder Is Nothing And Not bDoNotCreate Then Throw New Exception("Can't get and create '" & IIf(bBackupFolder, "Backups", "Conflicts") & "' folder")

            FTDuplicatesManager.Registry.SetValue(FTDuplicatesManager.RegistryPathDefault, "DuplicateIssues", oFolder.EntryID, Microsoft.Win32.RegistryValueKind.String)

            If bBackupFolder Then
                FTDuplicatesManager.Registry.SetValue(FTDuplicatesManager.RegistryPathDefault, "BackupsFolder", oBackupConflictFolder.EntryID, Microsoft.Win32.RegistryValueKind.String)
            Else
                FTDuplicatesManager.Registry.SetValue(FTDuplicatesManager.RegistryPathDefault, "ConflictsFolder", oBackupConflictFolder.EntryID, Microsoft.Win32.RegistryValueKind.String)
            End If

            Return oBackupConflictFolder
        Catch ex As Exception
            Call FTErrorLogger.Log(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Copies the folder into the Backups folder through CopyOLFolder, then renames whatever folder
    ''' oFolder holds afterwards by adding a timestamp suffix.
    ''' </summary>
    Private Sub BackupFolder(ByVal oFolder As Redemption.RDOFolder)

        If IsBackupSupported(oFolder) = 0 Then Exit Sub
        Try
            Dim oBackupFolder As Redemption.RDOFolder = Nothing
            Dim vResult As Object
            Dim sFolderName As String
            Dim sNow As String
            Dim dtNow As Date

            If oFolder Is Nothing Then Exit Sub

            oBackupFolder = GetBackupConflictFolder()
            If oBackupFolder Is Nothing Then Exit Sub

            ' The copy gets the folder name plus "_" and this timestamp, with the AM/PM designator
            ' where the culture has one.
            dtNow = Now
            ' ToString("tt") is empty for cultures without an AM/PM designator; at 2:05 PM a
            ' culture with one gives the suffix ending "_2_5_PM", and the 24-hour form ends
            ' "_14_05".
            If Len(dtNow.ToString("tt")) Then
                sNow = dtNow.ToString("yyyy_MM_dd_h_m_tt")
            Else
                sNow = dtNow.ToString("yyyy_MM_dd_HH_mm")
            End If

            sFolderName = oFolder.Name

            vResult = oBackupFolder.Folders.Item(sFolderName)

            CopyOLFolder(oFolder, oBackupFolder)

            ' CopyOLFolder takes oFolder ByRef and points it at the copy in the backup folder, so
            ' the suffix is added to the copy rather than to the source. When a folder of the same
            ' name already existed there, oFolder comes back Nothing and the resulting exception
            ' is logged by the Catch below.
            oFolder.Name = sFolderName & "_" & sNow

        Catch ex As Exception
            Call FTErrorLogger.Log(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Maps the folder's DefaultItemType to the type code that CopyOLFolder passes to Folders.Add;
    ''' 0, 6 and any unlisted value give 6. A Nothing folder or an exception leaves the default
    ''' return of 0.
    ''' </summary>
    Private Function GetFolderType(ByVal oFolder As Redemption.RDOFolder) As Integer
        Try
            If Not oFolder Is Nothing Then
                Select Case oFolder.DefaultItemType
                    Case 1
                        GetFolderType = 9
                    Case 2
                        GetFolderType = 10
                    Case 7
                        GetFolderType = 10
                    Case 4
                        GetFolderType = 11
                    Case 0
                        GetFolderType = 6
                    Case 5
                        GetFolderType = 12
                    Case 6
                        GetFolderType = 6
                    Case 3
                        GetFolderType = 13
                    Case Else
                        GetFolderType = 6
                End Select
            End If

        Catch ex As Exception
            Call FTErrorLogger.Log(ex)
        End Try
    End Function

    ''' <summary>
    ''' Does nothing to the destination when it already has a folder of the same name.
    ''' </summary>
    Private Sub CopyOLFolder(ByRef oFolder As Redemption.RDOFolder, ByVal oDestinationFolder As Redemption.RDOFolder)

        Try
            Dim i As Integer
            Dim sFolderName As String
            Dim vResult As Redemption.RDOFolder = Nothing
            Dim oNewSubFolder As Redemption.RDOFolder = Nothing

            If oFolder Is Nothing Or oDestinationFolder Is Nothing Then Exit Sub

            sFolderName = oFolder.Name

            Try
                vResult = oDestinationFolder.Folders.Item(sFolderName)
            Catch
            End Try

            If Not vResult Is Nothing Then
                oFolder = Nothing
                Exit Sub
            End If

            ' A folder with no subfolders is copied whole with CopyTo, and oFolder is then pointed
            ' at the copy found by name. A folder with subfolders instead gets a new empty folder
            ' of the mapped type, and only its direct items are copied into it, by 1-based index,
            ' so its subfolders are not copied.
            If oFolder.Folders.Count = 0 Then
                oFolder.CopyTo(oDestinationFolder)
                oFolder = Nothing
                oFolder = oDestinationFolder.Folders.Item(sFolderName)
                Exit Sub
            Else

                oNewSubFolder = oDestinationFolder.Folders.Add(sFolderName, GetFolderType(oFolder))

                For i = 1 To oFolder.Items.Count
                    oFolder.Items.Item(i).CopyTo(oNewSubFolder)
                Next

                oFolder = oNewSubFolder

            End If

        Catch ex As Exception
            Call FTErrorLogger.Log(ex)
        End Try

    End Sub

End Class
#End If
