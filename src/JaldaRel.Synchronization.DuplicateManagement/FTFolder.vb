''' <summary>
''' Holds a folder's store and entry IDs, name, e-mail, action code, merge count and backup flag.
''' </summary>
Friend Class FTFolder
    Public Property EntryID As String
    Public Property StoreID As String
    Public Property Action As Integer
    Public Property Name As String
    Public Property eMail As String
    Public Property MergeCount As String
    Public Property Backed As Boolean
End Class
