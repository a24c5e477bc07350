' Resolves a received Outlook item against already found duplicates, and merges category lists
' between two items. ProceedDuplicates first checks for identical items, then routes on the user's
' selection to merging, keeping one side, keeping both, or keeping by date, and returns a Short
' result code. MergeCategories edits the Redemption items directly and reports failure only
' through its Boolean and the error logger.
Imports DDOSharedTypesNS
Imports OutlookActionsWrapperNet
Imports CompactingServicesNet
Imports JaldaRel.FTCircularBuffer
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop
Imports JaldaRel.SystemServices
Imports JaldaRel.Concurrency
Imports Redemption
Imports JaldaRel.MessageDelivery

Partial Friend Class FTLib4Dups


#Region "mergin items"
    ''' <summary>
    ''' Appends each category of oOldItem that oBaseItem lacks to oBaseItem, in oOldItem's order;
    ''' with ";" as separator, base "A" and old "A;B" give base "A;B". Returns True whether or not
    ''' anything changed, and False only when an exception was caught and logged.
    ''' </summary>
    Private Function MergeCategories(ByVal oOldItem As Redemption.RDOMail, ByVal oBaseItem As Redemption.RDOMail) As Boolean
        Try
            Dim sOldCat() As String
            Dim i As Short
            Dim sListSep As String
            Dim bNeedMerge As Boolean
            sListSep = FTHelper.GetListSep
            ' Len of an empty or Nothing category string is 0, so such an old item changes
            ' nothing.
            If Len(oOldItem.Categories) Then
                sOldCat = Split(oOldItem.Categories, sListSep)
                ' UBound above 0 means two or more names; the Else branch handles a single name,
                ' where i is still 0.
                If UBound(sOldCat) > 0 Then
                    With oBaseItem
                        For i = 0 To CShort(UBound(sOldCat))
                            ' Whole names are compared, so a category contained in a longer
                            ' existing name is still added; an empty list takes no separator.
                            If Not Array.Exists(Split(oBaseItem.Categories, sListSep), Function(c) Trim(c) = Trim(sOldCat(i))) Then
                                oBaseItem.Categories = oBaseItem.Categories & IIf(Len(oBaseItem.Categories), sListSep, "") & sOldCat(i)
                                bNeedMerge = True
                            End If
                        Next i
                    End With
                Else
                    If Not Array.Exists(Split(oBaseItem.Categories, sListSep), Function(c) Trim(c) = Trim(sOldCat(i))) Then
                        oBaseItem.Categories = oBaseItem.Categories & IIf(Len(oBaseItem.Categories), sListSep, "") & sOldCat(i)
                        bNeedMerge = True
                    End If
                End If
            End If
            ' Logged only when at least one category was actually added.
            If bNeedMerge Then LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Categories")
            Return True
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Returns the chosen handler's result code; after a logged exception, or for a selection not
    ''' listed, it returns 0.
    ''' </summary>
    Public Function ProceedDuplicates(ByVal ReceivedItem As Redemption.RDOMail, _
                                             ByVal foundItemsList As List(Of Redemption.RDOMail), _
                                             Optional ByVal UserSelection As FTDuplicatesManager.eUsrSelection = FTDuplicatesManager.eUsrSelection.usrMergeItems, Optional ByVal sIdentificator As String = "") As Short
        Try
            ' Identical items override the selection: the existing items are kept and
            ' INF_IDENTICAL is returned, while LeaveItem's own result is discarded.
            If IsIdenticalItems(ReceivedItem, foundItemsList) Then
                LeaveItem(ReceivedItem, foundItemsList, True, sIdentificator)
                Return INF_IDENTICAL
            End If
            Select Case UserSelection
                Case FTDuplicatesManager.eUsrSelection.usrMergeItems
                    Return Merge(ReceivedItem, foundItemsList, sIdentificator)

                Case FTDuplicatesManager.eUsrSelection.usrLeaveExistingItem
                    Return LeaveItem(ReceivedItem, foundItemsList, True, sIdentificator)

                Case FTDuplicatesManager.eUsrSelection.usrLeaveReceivedItem
                    Return LeaveItem(ReceivedItem, foundItemsList, False, sIdentificator)

                Case FTDuplicatesManager.eUsrSelection.usrKeepBothItems
                    ' Nothing is changed here; the selection's own value is returned as the code.
                    Return CShort(UserSelection)

                Case FTDuplicatesManager.eUsrSelection.usrLeaveOlderItem
                    ' The flag is True for the older-item selection and False for the newer one
                    ' below.
                    Return LeaveItemByDate(ReceivedItem, foundItemsList, True, sIdentificator)

                Case FTDuplicatesManager.eUsrSelection.usrLeaveNewerItem
                    Return LeaveItemByDate(ReceivedItem, foundItemsList, False, sIdentificator)
            End Select
        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
    End Function
End Class
