' Checks whether a newly received Redemption mail item has duplicates in its own folder and, if
' so, passes them on for handling. ManageDuplicates calls FindDuplicates, which narrows the
' folder's MAPI table with a filter from GetFilter and collects the remaining items. Every
' received EntryID is kept in a list that lasts across calls, so items received earlier are never
' reported as duplicates of later ones. Errors are logged and treated as finding no duplicates.
Imports Redemption
Imports System.Runtime.InteropServices

Partial Friend Class FTLib4Dups

    ''' <summary>
    ''' Status codes. FindDuplicates returns INF_IDENTICAL when it finds candidates and
    ''' INF_NODUPLICATES otherwise.
    ''' </summary>
    Const INF_NODUPLICATES As Short = 0
    Const INF_IDENTICAL As Short = 1
    Const INF_CONFLICT As Short = 9

    Const ERR_NOFOLDER As Short = -1
    Const ERR_UNKNOWN As Short = -100

    ''' <summary>
    ''' EntryIDs of items passed to FindDuplicates on this instance, created on the first call.
    ''' </summary>
    Private _receivedItemsList As List(Of String)
    Private _mergedItems As Dictionary(Of String, FTFolder)

#Region " Duplicates management "

    ''' <summary>
    ''' Returns ProceedDuplicates' result when candidates exist, otherwise FindDuplicates' status;
    ''' an exception yields 0, the same value as INF_NODUPLICATES.
    ''' </summary>
    Public Function ManageDuplicates(ByVal ReceivedItem As RDOMail, Optional ByVal folderID As String = "", Optional ByVal StoreID As String = "", Optional ByVal UserSelection As FTDuplicatesManager.eUsrSelection = FTDuplicatesManager.eUsrSelection.usrMergeItems, Optional ByVal sID As String = "") As Integer
        Try
            Dim foundItemsList As New List(Of RDOMail)
            Dim result As Integer = FindDuplicates(ReceivedItem, foundItemsList, UserSelection, sID)
            ' The choice rests on the list count rather than on the status code.
            If foundItemsList.Count > 0 Then
                Return ProceedDuplicates(ReceivedItem, foundItemsList, UserSelection, sID)
            Else
                Return result
            End If
        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
        Return 0
    End Function

    Public Function FindDuplicates(ByVal ReceivedItem As IRDOMail, ByRef foundItemsList As List(Of RDOMail), Optional ByVal UserSelection As FTDuplicatesManager.eUsrSelection = FTDuplicatesManager.eUsrSelection.usrMergeItems, Optional ByVal sID As String = "") As Short
        Dim fldr As RDOFolder = Nothing
        Dim items As RDOItems = Nothing
        Dim mapiTbl As MAPITable = Nothing
        Dim filter As TableFilter = Nothing
        Try
            FTErrorLogger.LogInfo("Received item subject = " + ReceivedItem.Subject)
            If _receivedItemsList Is Nothing Then
                _receivedItemsList = New List(Of String)
            End If
            ' The Contains check stops an item that is received twice from being listed twice.
            If Not _receivedItemsList.Contains(ReceivedItem.EntryID) Then
                _receivedItemsList.Add(ReceivedItem.EntryID)
            End If

            ' A parent that is not an RDOFolder throws here; the outer Catch then returns
            ' INF_NODUPLICATES.
            fldr = CType(ReceivedItem.Parent, RDOFolder)
            FTErrorLogger.LogInfo("Folder name = " + fldr.Name)
            items = fldr.Items
            mapiTbl = items.MAPITable
            filter = mapiTbl.Filter
            ' GetFilter is expected to set the match conditions on the table filter before
            ' Restrict runs.
            GetFilter(ReceivedItem, filter)
            If filter Is Nothing Then
                FTErrorLogger.LogInfo("Filter is nothing")
                Return INF_NODUPLICATES
            End If

            ' A failed restriction counts as no duplicates instead of letting the error propagate.
            Try
                filter.Restrict()
            Catch ex As Exception
                FTErrorLogger.Log(ex)
                Return INF_NODUPLICATES
            End Try
            FTErrorLogger.LogInfo("Subject = " + ReceivedItem.Subject + " " + fldr.Name + " count = " + CStr(items.Count))
            If items.Count = 0 Then
                Return INF_NODUPLICATES
            End If
            For Each existItem As RDOMail In items
                ' Skips the item itself and earlier received items: if A arrives, then B, A is
                ' already in the list when B is checked, so A is not reported.
                If existItem.EntryID <> ReceivedItem.EntryID AndAlso Not _receivedItemsList.Contains(existItem.EntryID) Then
                    foundItemsList.Add(existItem)
                    FTErrorLogger.LogInfo("Added item to list subject = " + existItem.Subject)
                End If
            Next

            If foundItemsList.Count > 0 Then
                Return INF_IDENTICAL
            Else
                Return INF_NODUPLICATES
            End If
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return INF_NODUPLICATES
        Finally
            ' Runs on every exit, including the early returns, so each COM reference obtained
            ' above is released.
            If filter IsNot Nothing Then
                Marshal.ReleaseComObject(filter)
            End If
            If items IsNot Nothing Then
                Marshal.ReleaseComObject(items)
            End If
            If fldr IsNot Nothing Then
                Marshal.ReleaseComObject(fldr)
            End If
            If mapiTbl IsNot Nothing Then
                Marshal.ReleaseComObject(mapiTbl)
            End If
        End Try
    End Function

#End Region

End Class
