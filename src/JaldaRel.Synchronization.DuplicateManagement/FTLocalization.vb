''' <summary>
''' Holds three localized folder names, for the conflicts, backups and duplicate issues folders, as
''' plain read/write properties over private fields with no checks or defaults, so each stays
''' Nothing until it is set.
''' </summary>
Public Class FTLocalization
    Private _conflictsFolderName As String

    Public Property ConflictsFolderName() As String
        Get
            Return Me._conflictsFolderName
        End Get
        Set(value As String)
            Me._conflictsFolderName = Value
        End Set
    End Property

    Private _backupFolderName As String

    Public Property BackupFolderName() As String
        Get
            Return Me._backupFolderName
        End Get
        Set(value As String)
            Me._backupFolderName = Value
        End Set
    End Property

    Private _duplicateIssuesName As String

    Public Property DuplicateIssuesName() As String
        Get
            Return Me._duplicateIssuesName
        End Get
        Set(value As String)
            Me._duplicateIssuesName = Value
        End Set
    End Property
End Class
