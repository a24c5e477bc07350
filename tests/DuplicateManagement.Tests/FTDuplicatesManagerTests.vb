''' <summary>
''' FTDuplicatesManager's jobs that run without COM, on the Outlook stand-in. Its Dispose releases the
''' session as a COM object, so these tests leave the managers undisposed.
''' </summary>
Public Class FTDuplicatesManagerTests
    Private Shared Function NewLocalization() As FTLocalization
        Return New FTLocalization With {
            .BackupFolderName = "Sicherungen",
            .ConflictsFolderName = "Konflikte",
            .DuplicateIssuesName = "Doppelte Elemente"}
    End Function

    Private Shared Function LogOn(ByVal applicationName As String) As FTDuplicatesManager
        Dim manager As New FTDuplicatesManager()
        manager.LogOn(applicationName, "", False, NewLocalization())
        Return manager
    End Function

    <Fact>
    Public Sub LogOnGivesTheLocalizedFolderNames()
        LogOn("DuplicateTests")

        ' GetLocalizedText looks the key up case-sensitively: the lowercase key below finds no
        ' entry and yields the "<----->" placeholder.
        Assert.Equal("Sicherungen", FTDuplicatesManager.GetLocalizedText("", "BackupsFolder"))
        Assert.Equal("Konflikte", FTDuplicatesManager.GetLocalizedText("", "ConflictsFolder"))
        Assert.Equal("Doppelte Elemente", FTDuplicatesManager.GetLocalizedText("", "DuplicateIssues"))
        Assert.Equal("<----->", FTDuplicatesManager.GetLocalizedText("", "backupsfolder"))
    End Sub

    <Fact>
    Public Sub BackupConflictFolderIsMadeBesideTheInboxAndKeptInTheRegistry()
        ' A fresh GUID in the name gives a registry key with no stored EntryIDs yet, so the
        ' folders must be created here rather than read back.
        Dim applicationName = "DuplicateTests" & Guid.NewGuid().ToString("N")
        Dim manager = LogOn(applicationName)

        Dim backups As RDOFolder = Nothing
        manager.GetBackupConfiltFolder(backups)
        Dim conflicts As RDOFolder = Nothing
        ' Passing False selects the conflicts folder; the default argument gives the backups
        ' folder.
        manager.GetBackupConfiltFolder(conflicts, False)

        ' An independent session provides the default Inbox, to check that the issues folder sits
        ' beside it under the same parent.
        Dim session = RedemptionLoader.new_RDOSession()
        session.Logon()
        Dim issues = backups.Parent
        Assert.Equal("Sicherungen", backups.Name)
        Assert.Equal("Konflikte", conflicts.Name)
        Assert.Equal("Doppelte Elemente", issues.Name)
        Assert.Equal(issues.EntryID, conflicts.Parent.EntryID)
        Assert.Equal(session.GetDefaultFolder(rdoDefaultFolders.olFolderInbox).Parent.EntryID, issues.Parent.EntryID)

        ' The three EntryIDs are stored under the application's "default" subkey.
        Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\braveBex\" & applicationName & "\default")
            Assert.Equal(issues.EntryID, key.GetValue("DuplicateIssues"))
            Assert.Equal(backups.EntryID, key.GetValue("BackupsFolder"))
            Assert.Equal(conflicts.EntryID, key.GetValue("ConflictsFolder"))
        End Using

        ' A second logon with the same application name must return the existing backups folder
        ' rather than make a new one.
        Dim again As RDOFolder = Nothing
        LogOn(applicationName).GetBackupConfiltFolder(again)
        Assert.Equal(backups.EntryID, again.EntryID)
    End Sub
End Class
