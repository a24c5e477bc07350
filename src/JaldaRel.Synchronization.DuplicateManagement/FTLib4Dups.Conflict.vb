' Handles the conflict side of duplicate processing on Redemption MAPI items. Conflict moves a
' received item into a backup conflicts folder, deleting earlier copies that carry the same
' identification first. It then stamps the moved item with that identification and with the entry
' IDs of the items it duplicates. CheckAttachments and CheckRecurrence compare a received item
' with an existing one and return True when the compared parts agree. MergeAttachments copies into
' a base item each received attachment whose file name the base lacks, and attachment names are
' matched ignoring case throughout. Each method catches its own exceptions, logs them through
' FTErrorLogger and returns a fallback value instead of rethrowing.
Option Explicit On

Imports System.Runtime.InteropServices
Imports JaldaRel.Synchronization.DuplicateManagement.HelperFunctions
Imports Redemption

Partial Friend Class FTLib4Dups

#Region "Backup"
    ''' <summary>
    ''' Returns INF_CONFLICT once the item is moved and stamped, and ERR_UNKNOWN when the item is
    ''' Nothing or no found items are given. It returns 0, the Int16 default, when backup is
    ''' unsupported, when no conflict folder is returned, or after an exception is logged.
    ''' </summary>
    Private Function Conflict(ByVal ReceivedItem As RDOMail, ByVal foundItemsList As List(Of RDOMail), Optional sIdentificator As String = "") As Int16
        Try
            If IsBackupSupported(ReceivedItem) = False Then Return 0
            Dim oConflictFolder As RDOFolder = Nothing
            ' The list's Count is read even when ReceivedItem is Nothing, because Or evaluates
            ' both sides.
            If ReceivedItem Is Nothing Or foundItemsList.Count = 0 Then
                Return ERR_UNKNOWN
            End If
            ' A Nothing folder leaves through Exit Function, so the caller gets 0, the same as the
            ' unsupported case.
            oConflictFolder = GetBackupConflictFolder(False, False)
            If oConflictFolder Is Nothing Then Exit Function
            'clear folder from the same conflict items
            Dim lLibProp As Integer = ReceivedItem.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "Lib4Dups_Identification") + 31
            Dim oITable As RDOItems = oConflictFolder.Items
            ' The filter keeps only folder items whose identification property contains
            ' sIdentificator, ignoring case. After Restrict, oITable.Count and Item see only those
            ' items.
            Dim restriction As Redemption.TableFilter = oITable.MAPITable.Filter
            Dim res As Object = restriction.SetKind(RestrictionKind.RES_AND)
            Dim res1 As Object = res.Add(RestrictionKind.RES_CONTENT)
            res1.ulFuzzyLevel = ContentFuzzyLevel.FL_IGNORECASE
            res1.ulPropTag = lLibProp
            res1.lpProp = sIdentificator
            restriction.Restrict()

            ' Old copies are deleted before the new item is moved in, so the item moved below is
            ' never caught by this filter. A failed delete is skipped so the remaining copies are
            ' still removed. They are deleted from the last one down, so no index shifts past one
            ' not yet seen. Without an identification no copy is known to be the same conflict.
            If Len(sIdentificator) Then
                For iOld As Integer = oITable.Count To 1 Step -1
                    Try
                        oITable.Item(iOld).Delete()
                    Catch
                    End Try
                Next
            End If
            ' Move returns the item in its new folder, and the reassignment makes the later
            ' property writes and logging act on that moved copy.
            ReceivedItem = ReceivedItem.Move(oConflictFolder)
            LogMerge(ReceivedItem, ReceivedItem, FTDuplicatesManager.DebugMode, "Item moved to Conflicts folder")

            Dim oMapiUtils As New MAPIUtils
            ' The item is marked unread in the conflicts folder.
            ReceivedItem.UnRead = True
            oMapiUtils.HrSetOneProp(ReceivedItem.MapiOBJECT, lLibProp, sIdentificator, True)

            ' Link properties are numbered from 1 in list order. For example, two found items give
            ' Lib4Dups_LinkToOriginal_1 and Lib4Dups_LinkToOriginal_2, each holding that item's
            ' EntryID. lLibProp is reused for each of these tags.
            Dim i As Integer = 0
            For Each oItem As RDOMail In foundItemsList
                LogMerge(ReceivedItem, ReceivedItem, FTDuplicatesManager.DebugMode, "Original ID = " & oItem.EntryID)
                i += 1
                lLibProp = ReceivedItem.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "Lib4Dups_LinkToOriginal_" & i) + 31
                oMapiUtils.HrSetOneProp(ReceivedItem.MapiOBJECT, lLibProp, oItem.EntryID, True)
            Next

            ' The COM objects taken above are released only on the success path; an exception
            ' skips these calls.
            Marshal.ReleaseComObject(oConflictFolder)

            Marshal.ReleaseComObject(restriction)
            Marshal.ReleaseComObject(oITable)

            oMapiUtils.Cleanup()
            Marshal.ReleaseComObject(oMapiUtils)

            Marshal.ReleaseComObject(res)
            Marshal.ReleaseComObject(res1)

            Return INF_CONFLICT
        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when both items hold the same number of attachments and every received
    ''' attachment's file name equals some file name on the other item. Two items with no
    ''' attachments match. A Nothing item, or any exception, gives False.
    ''' </summary>
    Private Function CheckAttachments(ByVal oReceivedItem As RDOMail, ByVal oItem As RDOMail) As Boolean
        Try
            Dim bNot As Boolean
            If oReceivedItem Is Nothing Or oItem Is Nothing Then Return False
            Dim oReceivedItemAttachments As IRDOAttachments = Nothing
            Dim oItemAttachments As IRDOAttachments = Nothing
            Try
                oReceivedItemAttachments = oReceivedItem.Attachments
                oItemAttachments = oItem.Attachments
                ' The count check comes first, so the name loops run only when the counts are
                ' equal and nonzero.
                If oReceivedItemAttachments.Count <> oItemAttachments.Count Then Return False
                If oReceivedItemAttachments.Count = 0 Then Return True
                For Each oReceivedItemAttachment As RDOAttachment In oReceivedItemAttachments
                    For Each oItemAttachment As RDOAttachment In oItemAttachments
                        ' CompareMethod.Text makes "Report.PDF" equal "report.pdf".
                        If StrComp(oReceivedItemAttachment.FileName, oItemAttachment.FileName, CompareMethod.Text) <> 0 Then
                            bNot = False
                        Else
                            bNot = True
                            Exit For
                        End If
                        If Not oItemAttachment Is Nothing Then Marshal.ReleaseComObject(oItemAttachment)
                    Next
                    If Not oReceivedItemAttachment Is Nothing Then Marshal.ReleaseComObject(oReceivedItemAttachment)
                    ' One received name with no match on the other item ends the check with False,
                    ' and the Finally block still releases both collections.
                    If bNot = False Then Return False
                Next
                Return True
            Finally
                If Not oReceivedItemAttachments Is Nothing Then Marshal.ReleaseComObject(oReceivedItemAttachments)
                If Not oItemAttachments Is Nothing Then Marshal.ReleaseComObject(oItemAttachments)
            End Try
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies each received attachment whose file name the base item lacks, ignoring case. Returns
    ''' True when the loop completes or when there is nothing to copy. There is no Nothing check, so
    ''' a missing item throws, the exception is logged, and the result is False.
    ''' </summary>
    Private Function MergeAttachments(ByVal oReceivedItem As RDOMail, ByVal oBaseItem As RDOMail, Optional bMerge As Boolean = False) As Boolean
        ' bNot keeps its value across outer iterations. When the base item starts with no
        ' attachments, the inner loop never runs and bNot stays False from its start, so every
        ' received attachment is added.
        Dim bNot As Boolean
        Dim oReceivedItemAttachments As IRDOAttachments = Nothing
        Dim oBaseItemAttachments As IRDOAttachments = Nothing
        Try
            oReceivedItemAttachments = oReceivedItem.Attachments
            oBaseItemAttachments = oBaseItem.Attachments
            If oReceivedItemAttachments.Count = 0 Then Return True
            ' Each received attachment is released in the Finally block after it has been added,
            ' so the copy is taken before the release.
            For Each oReceivedItemAttachment As IRDOAttachment In oReceivedItemAttachments
                Try
                    For Each oBaseItemAttachment As IRDOAttachment In oBaseItemAttachments
                        Try
                            If StrComp(oReceivedItemAttachment.FileName, oBaseItemAttachment.FileName, CompareMethod.Text) <> 0 Then
                                bNot = False
                            Else
                                bNot = True
                                Exit For
                            End If
                        Finally
                            If Not oBaseItemAttachment Is Nothing Then Marshal.ReleaseComObject(oBaseItemAttachment)
                        End Try
                    Next
                    ' A name found on the base item leaves bNot True and skips the add.
                    If bNot = False Then
                        LogMerge(oBaseItem, oReceivedItem, FTDuplicatesManager.DebugMode, "Add attachment = " & oReceivedItemAttachment.FileName)
                        CType(oBaseItem.Attachments, IRDOAttachments).Add(oReceivedItemAttachment)
                        ' The attachment just added is the last in the collection, and setting its
                        ' Position to the body length places it after the body text.
                        oBaseItem.Attachments.Item(oBaseItem.Attachments.Count).Position = Len(oBaseItem.Body)
                    End If
                Finally
                    If Not oReceivedItemAttachment Is Nothing Then Marshal.ReleaseComObject(oReceivedItemAttachment)
                End Try
            Next
            Return True
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return False
        Finally
            If Not oReceivedItemAttachments Is Nothing Then Marshal.ReleaseComObject(oReceivedItemAttachments)
            If Not oBaseItemAttachments Is Nothing Then Marshal.ReleaseComObject(oBaseItemAttachments)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when both items' recurrence patterns agree on every compared field. Only the
    ''' exact message classes "IPM.Appointment" and "IPM.Task" are compared; any other class falls
    ''' out of the Select and returns False. A failed cast of the existing item is caught, logged
    ''' and returns False.
    ''' </summary>
    Private Function CheckRecurrence(ByVal ReceivedItem As RDOMail, ByVal ExistingItem As RDOMail) As Boolean
        Try
            If ReceivedItem Is Nothing Or ExistingItem Is Nothing Then Return False
            Dim ReceivedItemRecurrence, ExistingItemRecurrence As RDORecurrencePattern
            Select Case ReceivedItem.MessageClass
                Case "IPM.Appointment"
                    Dim ReceivedAppointment As RDOAppointmentItem = ReceivedItem
                    Dim ExistingAppointment As RDOAppointmentItem = CType(ExistingItem, RDOAppointmentItem)
                    ReceivedItemRecurrence = ReceivedAppointment.GetRecurrencePattern
                    ExistingItemRecurrence = ExistingAppointment.GetRecurrencePattern

                    Dim rdoRecurrenceType1 As rdoRecurrenceType = Nothing
                    Dim rdoRecurrenceType2 As rdoRecurrenceType = Nothing
                    Try
                        ' -1 marks a pattern whose RecurrenceType could not be read, since a
                        ' failed read leaves this value in place.
                        rdoRecurrenceType1 = -1
                        rdoRecurrenceType2 = -1

                        rdoRecurrenceType1 = ReceivedItemRecurrence.RecurrenceType
                        rdoRecurrenceType2 = ExistingItemRecurrence.RecurrenceType
                    Catch
                    End Try
                    ' When both types are unreadable the items are treated as matching; when only
                    ' one is unreadable they differ.
                    If rdoRecurrenceType1 = -1 Or rdoRecurrenceType2 = -1 Then
                        If rdoRecurrenceType1 <> rdoRecurrenceType2 Then
                            Return False
                        Else
                            Return True
                        End If
                    Else

                        If ReceivedItemRecurrence.RecurrenceType = ExistingItemRecurrence.RecurrenceType Then
                            ' Description is compared ignoring case, and exceptions are compared
                            ' only by count. Two patterns with the same number of different
                            ' exceptions therefore pass, while a weekly pattern with Interval 1
                            ' against Interval 2 fails.
                            If If(ReceivedItemRecurrence.DayOfMonth <> ExistingItemRecurrence.DayOfMonth, True, False) _
                            Or If(ReceivedItemRecurrence.DayOfWeekMask <> ExistingItemRecurrence.DayOfWeekMask, True, False) _
                            Or StrComp(ReceivedItemRecurrence.Description, ExistingItemRecurrence.Description, CompareMethod.Text) <> 0 _
                            Or If(ReceivedItemRecurrence.Duration <> ExistingItemRecurrence.Duration, True, False) _
                            Or ReceivedItemRecurrence.EndTime <> ExistingItemRecurrence.EndTime Or If(ReceivedItemRecurrence.Exceptions.Count <> ExistingItemRecurrence.Exceptions.Count, True, False) _
                            Or If(ReceivedItemRecurrence.Instance <> ExistingItemRecurrence.Instance, True, False) _
                            Or If(ReceivedItemRecurrence.Interval <> ExistingItemRecurrence.Interval, True, False) _
                            Or If(ReceivedItemRecurrence.MonthOfYear <> ExistingItemRecurrence.MonthOfYear, True, False) _
                            Or If(ReceivedItemRecurrence.NoEndDate <> ExistingItemRecurrence.NoEndDate, True, False) _
                            Or If(ReceivedItemRecurrence.Occurrences <> ExistingItemRecurrence.Occurrences, True, False) _
                            Or ReceivedItemRecurrence.PatternEndDate <> ExistingItemRecurrence.PatternEndDate _
                            Or ReceivedItemRecurrence.PatternStartDate <> ExistingItemRecurrence.PatternStartDate _
                            Or If(ReceivedItemRecurrence.REgenerate <> ExistingItemRecurrence.REgenerate, True, False) _
                            Or ReceivedItemRecurrence.StartTime <> ExistingItemRecurrence.StartTime Then
                                Return False
                            Else
                                Return True
                            End If
                        Else
                            Return False
                        End If

                    End If
                ' Tasks go through the same checks as appointments, using the task recurrence
                ' pattern.
                Case "IPM.Task"
                    Dim ReceivedTask As RDOTaskItem = ReceivedItem
                    Dim ExistingTask As RDOTaskItem = CType(ExistingItem, RDOTaskItem)
                    ReceivedItemRecurrence = ReceivedTask.GetRecurrencePattern
                    ExistingItemRecurrence = ExistingTask.GetRecurrencePattern

                    Dim rdoRecurrenceType1 As rdoRecurrenceType = Nothing
                    Dim rdoRecurrenceType2 As rdoRecurrenceType = Nothing
                    Try
                        rdoRecurrenceType1 = -1
                        rdoRecurrenceType2 = -1

                        rdoRecurrenceType1 = ReceivedItemRecurrence.RecurrenceType
                        rdoRecurrenceType2 = ExistingItemRecurrence.RecurrenceType
                    Catch
                    End Try
                    ' As with appointments, both unreadable counts as a match and only one
                    ' unreadable counts as a difference.
                    If rdoRecurrenceType1 = -1 Or rdoRecurrenceType2 = -1 Then
                        If rdoRecurrenceType1 <> rdoRecurrenceType2 Then
                            Return False
                        Else
                            Return True
                        End If
                    Else
                        If ReceivedItemRecurrence.RecurrenceType = ExistingItemRecurrence.RecurrenceType Then
                            If If(ReceivedItemRecurrence.DayOfMonth <> ExistingItemRecurrence.DayOfMonth, True, False) _
                            Or If(ReceivedItemRecurrence.DayOfWeekMask <> ExistingItemRecurrence.DayOfWeekMask, True, False) _
                            Or StrComp(ReceivedItemRecurrence.Description, ExistingItemRecurrence.Description, CompareMethod.Text) <> 0 _
                            Or If(ReceivedItemRecurrence.Duration <> ExistingItemRecurrence.Duration, True, False) _
                            Or ReceivedItemRecurrence.EndTime <> ExistingItemRecurrence.EndTime Or If(ReceivedItemRecurrence.Exceptions.Count <> ExistingItemRecurrence.Exceptions.Count, True, False) _
                            Or If(ReceivedItemRecurrence.Instance <> ExistingItemRecurrence.Instance, True, False) _
                            Or If(ReceivedItemRecurrence.Interval <> ExistingItemRecurrence.Interval, True, False) _
                            Or If(ReceivedItemRecurrence.MonthOfYear <> ExistingItemRecurrence.MonthOfYear, True, False) _
                            Or If(ReceivedItemRecurrence.NoEndDate <> ExistingItemRecurrence.NoEndDate, True, False) _
                            Or If(ReceivedItemRecurrence.Occurrences <> ExistingItemRecurrence.Occurrences, True, False) _
                            Or ReceivedItemRecurrence.PatternEndDate <> ExistingItemRecurrence.PatternEndDate _
                            Or ReceivedItemRecurrence.PatternStartDate <> ExistingItemRecurrence.PatternStartDate _
                            Or If(ReceivedItemRecurrence.REgenerate <> ExistingItemRecurrence.REgenerate, True, False) _
                            Or ReceivedItemRecurrence.StartTime <> ExistingItemRecurrence.StartTime Then
                                Return False
                            Else
                                Return True
                            End If
                        Else
                            Return False
                        End If

                    End If
            End Select
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return False
        End Try
    End Function
#End Region


End Class
