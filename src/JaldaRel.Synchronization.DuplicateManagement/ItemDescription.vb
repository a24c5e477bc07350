''' <summary>
''' Names one Outlook item by its EntryID and the EntryID of its store.
''' </summary>
Public Class ItemDescription
    Public Property EntryId As String
    Public Property StoreId As String
End Class
