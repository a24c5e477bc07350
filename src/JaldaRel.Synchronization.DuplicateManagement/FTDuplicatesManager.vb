' Declares the user-choice codes passed to FTLib4Dups and the fields behind FTDuplicatesManager.
' Every field except _lib4Dups is Shared, so one LogOn sets the session, log directory, title,
' registry and localization for all instances. FTErrorLogger and GetLocalizedText read these
' fields without an instance. The properties are read-only views, and in the code shown only LogOn
' and Dispose write the fields.
Partial Public Class FTDuplicatesManager
    Implements IDisposable
    ''' <summary>
    ''' Values start at 2 and are passed to FTLib4Dups unchanged, so the numbers themselves matter;
    ''' usrMergeItems is the default selection.
    ''' </summary>
    Public Enum eUsrSelection
        usrMergeItems = 2
        usrLeaveExistingItem = 3
        usrLeaveReceivedItem = 4
        usrKeepBothItems = 5
        usrCustomRule = 6
        usrLeaveOlderItem = 7
        usrLeaveNewerItem = 8
    End Enum


#Region "fields"
    Private Shared _debugMode As Boolean
    Private Shared _rdoSession As Redemption.RDOSession
    Private Shared _personalDir As String
    Private Shared _title As String
    Private Shared _registryPathDefault As String
    Private Shared _registry As FTRegistry
    ''' <summary>
    ''' This is the only per-instance field, so each instance needs its own LogOn to create a
    ''' helper, even though the session is shared.
    ''' </summary>
    Private _lib4Dups As FTLib4Dups
    Private Shared _localization As FTLocalization
#End Region

#Region "properties"
    Public Shared ReadOnly Property DebugMode As Boolean
        Get
            Return _debugMode
        End Get
    End Property
    Public Shared ReadOnly Property RDOSession As Redemption.RDOSession
        Get
            Return _rdoSession
        End Get
    End Property
    Public Shared ReadOnly Property PersonalDir As String
        Get
            Return _personalDir
        End Get
    End Property
    Public Shared ReadOnly Property Title As String
        Get
            Return _title
        End Get
    End Property
    Public Shared ReadOnly Property RegistryPathDefault As String
        Get
            Return _registryPathDefault
        End Get
    End Property
    Friend Shared ReadOnly Property Registry As FTRegistry
        Get
            Return _registry
        End Get
    End Property
#End Region
End Class
