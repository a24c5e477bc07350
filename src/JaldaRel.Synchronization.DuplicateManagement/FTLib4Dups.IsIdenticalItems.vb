' Decides whether a received Outlook item, read through Redemption RDO objects, duplicates any
' item in a list of candidates, and decides whether an item's or folder's store kind allows
' backup. The duplicate check keeps only candidates whose MessageClass equals the received item's,
' then applies a per-type field comparison, with helpers for attachments, recurrence, phone
' numbers and member names. It returns True on the first candidate that passes. The two backup
' checks read the owning store, reject a fixed set of store kinds, and release the store COM
' object on every path.
#Region " Imports "

Imports Redemption

#End Region

Partial Friend Class FTLib4Dups

#Region " Methods for duplicates removing "

    ''' <summary>
    ''' A candidate failing the main field test is skipped and the next is tried. For appointments,
    ''' tasks, journals, mail and posts, a later reminder, attachment or recurrence mismatch ends
    ''' the whole search with False instead. Contacts and distribution lists keep trying the next
    ''' candidate. Empty lists, no match and caught exceptions all give False.
    ''' </summary>
    Private Function IsIdenticalItems(ByVal ReceivedItem As RDOMail, ByVal foundItemsList As List(Of RDOMail)) As Boolean

        Try
            ' An empty list jumps straight to exit_it, so the loop never runs and the Boolean
            ' result keeps its default of False.
            If foundItemsList.Count = 0 Then
GoTo exit_it
            End If

            For Each FoundItem As RDOMail In foundItemsList
                ' Select Case matches exact class strings. A class with a suffix reaches only Case
                ' Else, which accepts it only if it contains "IPM.Document"; any other class is
                ' never considered identical.
                If FoundItem.MessageClass = ReceivedItem.MessageClass Then
                    Select Case ReceivedItem.MessageClass
                        Case "IPM.Appointment"
                            Dim FoundAppointment = CType(FoundItem, RDOAppointmentItem)
                            ' The conditions are joined with non-short-circuit And, so every
                            ' property of both items is read even after an early mismatch. StrComp
                            ' with CompareMethod.Text ignores case. Bodies first lose every LF, CR
                            ' and space, so "Lunch at" + CrLf + "noon" and "lunch atnoon" both
                            ' become "lunchatnoon" (ignoring case) and compare equal; tabs are
                            ' kept.
                            If (FoundAppointment.Duration = ReceivedItem.Duration _
                                    And StrComp(FoundAppointment.Location, ReceivedItem.Location, CompareMethod.Text) = 0 _
                                    And FoundAppointment.Sensitivity = ReceivedItem.Sensitivity _
                                    And FoundAppointment.Categories = ReceivedItem.Categories _
                                    And StrComp(FoundAppointment.RequiredAttendees, ReceivedItem.RequiredAttendees, CompareMethod.Text) = 0 _
                                    And StrComp(FoundAppointment.OptionalAttendees, ReceivedItem.OptionalAttendees, CompareMethod.Text) = 0 _
                                    And StrComp(Replace(Replace(Replace(FoundAppointment.Body, vbLf, ""), vbCr, ""), " ", ""), Replace(Replace(Replace(ReceivedItem.Body, vbLf, ""), vbCr, ""), " ", ""), CompareMethod.Text) = 0) Then
                                ' check reminders
                                If FoundAppointment.ReminderSet = ReceivedItem.ReminderSet Then
                                    ' Reminder times are compared only when both items have a
                                    ' reminder set. A difference in ReminderSet itself does not
                                    ' make the items differ, and a differing time ends the search
                                    ' with False.
                                    If FoundAppointment.ReminderSet Then
                                        If FoundAppointment.ReminderTime <> ReceivedItem.ReminderTime Then
                                            Return False
                                        End If
                                    End If
                                End If

                                ' Or does not short-circuit, so CheckAttachments and
                                ' CheckRecurrence both always run. Either one returning False ends
                                ' the whole search rather than moving to the next candidate.
                                If CheckAttachments(ReceivedItem, FoundAppointment) = False Or CheckRecurrence(ReceivedItem, FoundAppointment) = False Then
                                    Return False
                                End If

                                Return True
                            End If
                        Case "IPM.Contact"
                            ' Both sides are cast to RDOContactItem here, while the other cases
                            ' read typed properties directly from ReceivedItem.
                            Dim FoundContact = CType(FoundItem, RDOContactItem), ReceivedContact = CType(ReceivedItem, RDOContactItem)
                            ' Names, company data, addresses, the three e-mail addresses, the
                            ' free/busy address and the normalized body are compared
                            ' case-insensitively in one expression. Birthday and Anniversary are
                            ' compared exactly with =. Any mismatch skips this candidate.
                            If ( _
                                    StrComp(FoundContact.FirstName, ReceivedContact.FirstName, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.LastName, ReceivedContact.LastName, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.CompanyName, ReceivedContact.CompanyName, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.JobTitle, ReceivedContact.JobTitle, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.WebPage, ReceivedContact.WebPage, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.IMAddress, ReceivedContact.IMAddress, CompareMethod.Text) = 0 And _
                                    FoundContact.Sensitivity = ReceivedContact.Sensitivity And _
                                    FoundContact.Categories = ReceivedContact.Categories And _
                                    StrComp(FoundContact.BusinessAddress, ReceivedContact.BusinessAddress, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.HomeAddress, ReceivedContact.HomeAddress, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.OtherAddress, ReceivedContact.OtherAddress, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.Department, ReceivedContact.Department, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.OfficeLocation, ReceivedContact.OfficeLocation, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.Profession, ReceivedContact.Profession, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.ManagerName, ReceivedContact.ManagerName, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.AssistantName, ReceivedContact.AssistantName, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.NickName, ReceivedContact.NickName, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.Title, ReceivedContact.Title, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.Suffix, ReceivedContact.Suffix, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.Spouse, ReceivedContact.Spouse, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.Email1Address, ReceivedContact.Email1Address, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.Email2Address, ReceivedContact.Email2Address, CompareMethod.Text) = 0 And _
                                    StrComp(FoundContact.Email3Address, ReceivedContact.Email3Address, CompareMethod.Text) = 0 And _
                                    FoundContact.Birthday = ReceivedContact.Birthday And _
                                    FoundContact.Anniversary = ReceivedContact.Anniversary And _
                                    StrComp(FoundContact.InternetFreeBusyAddress, ReceivedContact.InternetFreeBusyAddress, CompareMethod.Text) = 0 And _
                                    StrComp(Replace(Replace(Replace(FoundContact.Body, vbLf, ""), vbCr, ""), " ", ""), Replace(Replace(Replace(ReceivedContact.Body, vbLf, ""), vbCr, ""), " ", ""), CompareMethod.Text) = 0) = False Then
                                Continue For
                            End If

                            ' Unlike the other types, differing attachments on a contact only skip
                            ' this candidate, so a later contact can still match.
                            If CheckAttachments(ReceivedContact, FoundContact) = False Then
                                Continue For
                            End If

                            ' Each of the nineteen phone and fax fields is passed through
                            ' GetNumber with 0 before comparing. Equality therefore depends on
                            ' what GetNumber returns, not on the raw strings.
                            If (GetNumber(FoundContact.AssistantTelephoneNumber, 0) = GetNumber(ReceivedContact.AssistantTelephoneNumber, 0) And _
                                GetNumber(FoundContact.BusinessTelephoneNumber, 0) = GetNumber(ReceivedContact.BusinessTelephoneNumber, 0) And _
                                GetNumber(FoundContact.Business2TelephoneNumber, 0) = GetNumber(ReceivedContact.Business2TelephoneNumber, 0) And _
                                GetNumber(FoundContact.BusinessFaxNumber, 0) = GetNumber(ReceivedContact.BusinessFaxNumber, 0) And _
                                GetNumber(FoundContact.CallbackTelephoneNumber, 0) = GetNumber(ReceivedContact.CallbackTelephoneNumber, 0) And _
                                GetNumber(FoundContact.CarTelephoneNumber, 0) = GetNumber(ReceivedContact.CarTelephoneNumber, 0) And _
                                GetNumber(FoundContact.CompanyMainTelephoneNumber, 0) = GetNumber(ReceivedContact.CompanyMainTelephoneNumber, 0) And _
                                GetNumber(FoundContact.HomeTelephoneNumber, 0) = GetNumber(ReceivedContact.HomeTelephoneNumber, 0) And _
                                GetNumber(FoundContact.Home2TelephoneNumber, 0) = GetNumber(ReceivedContact.Home2TelephoneNumber, 0) And _
                                GetNumber(FoundContact.HomeFaxNumber, 0) = GetNumber(ReceivedContact.HomeFaxNumber, 0) And _
                                GetNumber(FoundContact.ISDNNumber, 0) = GetNumber(ReceivedContact.ISDNNumber, 0) And _
                                GetNumber(FoundContact.MobileTelephoneNumber, 0) = GetNumber(ReceivedContact.MobileTelephoneNumber, 0) And _
                                GetNumber(FoundContact.OtherTelephoneNumber, 0) = GetNumber(ReceivedContact.OtherTelephoneNumber, 0) And _
                                GetNumber(FoundContact.OtherFaxNumber, 0) = GetNumber(ReceivedContact.OtherFaxNumber, 0) And _
                                GetNumber(FoundContact.PagerNumber, 0) = GetNumber(ReceivedContact.PagerNumber, 0) And _
                                GetNumber(FoundContact.PrimaryTelephoneNumber, 0) = GetNumber(ReceivedContact.PrimaryTelephoneNumber, 0) And _
                                GetNumber(FoundContact.RadioTelephoneNumber, 0) = GetNumber(ReceivedContact.RadioTelephoneNumber, 0) And _
                                GetNumber(FoundContact.TelexNumber, 0) = GetNumber(ReceivedContact.TelexNumber, 0) And _
                                GetNumber(FoundContact.TTYTDDTelephoneNumber, 0) = GetNumber(ReceivedContact.TTYTDDTelephoneNumber, 0)) = False Then
                                Continue For
                            End If

                            Return True
                        Case "IPM.Activity"
                            Dim FoundJournal = CType(FoundItem, RDOJournalItem)
                            ' Journal items are matched only on Categories, Companies
                            ' (case-insensitive) and Sensitivity. Body, reminders and recurrence
                            ' are not compared.
                            If (FoundJournal.Categories = ReceivedItem.Categories And _
                            StrComp(FoundJournal.Companies, ReceivedItem.Companies, CompareMethod.Text) = 0 And _
                            FoundJournal.Sensitivity = ReceivedItem.Sensitivity) = False Then
                                Continue For
                            End If

                            ' An attachment mismatch on a journal ends the search with False.
                            If CheckAttachments(ReceivedItem, FoundJournal) = False Then
                                Return False
                            End If

                            Return True
                        Case "IPM.Mail", "IPM.Note"
                            ' Mail and note classes share this branch, and FoundItem is compared
                            ' without a cast. The body is normalized the same way as for
                            ' appointments, and To, CC and sender address ignore case.
                            If (FoundItem.Sensitivity = ReceivedItem.Sensitivity And _
                            FoundItem.FlagStatus = ReceivedItem.FlagStatus And _
                            FoundItem.Importance = ReceivedItem.Importance And _
                            FoundItem.Categories = ReceivedItem.Categories And _
                            StrComp(FoundItem.To, ReceivedItem.To, CompareMethod.Text) = 0 And _
                            StrComp(FoundItem.SenderEmailAddress, ReceivedItem.SenderEmailAddress, CompareMethod.Text) = 0 And _
                            StrComp(Replace(Replace(Replace(FoundItem.Body, vbLf, ""), vbCr, ""), " ", ""), Replace(Replace(Replace(ReceivedItem.Body, vbLf, ""), vbCr, ""), " ", ""), CompareMethod.Text) = 0 And _
                            StrComp(FoundItem.CC, ReceivedItem.CC, CompareMethod.Text) = 0) = False Then
                                Continue For
                            End If

                            ' An attachment mismatch here ends the search with False rather than
                            ' trying the next candidate.
                            If CheckAttachments(ReceivedItem, FoundItem) = False Then
                                Return False
                            End If

                            Return True
                        Case "IPM.Post"
                            Dim FoundPost = CType(FoundItem, RDOPostItem)
                            ' Posts are matched on importance, sensitivity, categories, flag
                            ' status, To and conversation topic. The body is not compared.
                            If (FoundPost.Importance = ReceivedItem.Importance And _
                            FoundPost.Sensitivity = ReceivedItem.Sensitivity And _
                            FoundPost.Categories = ReceivedItem.Categories And _
                            StrComp(FoundPost.To, ReceivedItem.To, CompareMethod.Text) = 0 And _
                            StrComp(FoundPost.ConversationTopic, ReceivedItem.ConversationTopic, CompareMethod.Text) = 0 And _
                            FoundPost.FlagStatus = ReceivedItem.FlagStatus) = False Then
                                Continue For
                            End If

                            If CheckAttachments(ReceivedItem, FoundPost) = False Then
                                Return False
                            End If

                            Return True
                        Case "IPM.Task"
                            Dim FoundTask = CType(FoundItem, RDOTaskItem)
                            ' DueDate and DateCompleted are compared exactly with =, so any
                            ' difference in either value makes the task differ. Companies,
                            ' Mileage, BillingInformation and Owner ignore case.
                            If (FoundTask.DueDate = ReceivedItem.DueDate And _
                            FoundTask.Sensitivity = ReceivedItem.Sensitivity And _
                            FoundTask.Status = ReceivedItem.Status And _
                            FoundTask.PercentComplete = ReceivedItem.PercentComplete And _
                            StrComp(FoundTask.Owner, ReceivedItem.Owner, CompareMethod.Text) = 0 And _
                            FoundTask.Importance = ReceivedItem.Importance And _
                            FoundTask.Categories = ReceivedItem.Categories And _
                            FoundTask.DateCompleted = ReceivedItem.DateCompleted And _
                            FoundTask.TotalWork = ReceivedItem.TotalWork And _
                            FoundTask.ActualWork = ReceivedItem.ActualWork And _
                            StrComp(FoundTask.Companies, ReceivedItem.Companies, CompareMethod.Text) = 0 And _
                            StrComp(FoundTask.Mileage, ReceivedItem.Mileage, CompareMethod.Text) = 0 And _
                            StrComp(FoundTask.BillingInformation, ReceivedItem.BillingInformation, CompareMethod.Text) = 0 And _
                            FoundTask.FlagStatus = ReceivedItem.FlagStatus And _
                            StrComp(Replace(Replace(Replace(FoundTask.Body, vbLf, ""), vbCr, ""), " ", ""), Replace(Replace(Replace(ReceivedItem.Body, vbLf, ""), vbCr, ""), " ", ""), CompareMethod.Text) = 0) = False Then
                                Continue For
                            End If

                            ' check reminders
                            If FoundTask.ReminderSet = ReceivedItem.ReminderSet Then
                                ' The same reminder rule as for appointments applies: times matter
                                ' only when both tasks have a reminder, and a differing time
                                ' returns False for the whole search.
                                If FoundTask.ReminderSet Then
                                    If FoundTask.ReminderTime <> ReceivedItem.ReminderTime Then
                                        Return False
                                    End If
                                End If
                            End If

                            ' Both checks run because Or does not short-circuit.
                            If CheckAttachments(ReceivedItem, FoundTask) = False Or CheckRecurrence(ReceivedItem, FoundTask) = False Then
                                Return False
                            End If

                            Return True
                        Case "IPM.StickyNote"
                            ' No field is compared for sticky notes, so the first candidate with
                            ' the same class counts as identical.
                            Return True
                        Case "IPM.DistList"
                            ' Found starts False. When both lists have zero members the loops
                            ' never run, so two empty lists do not match and the search moves on.
                            Dim Found As Boolean = False
                            Dim FoundDist = CType(FoundItem, RDODistListItem), ReceivedDist = CType(ReceivedItem, RDODistListItem)
                            ' Members
                            If FoundDist.MemberCount <> ReceivedDist.MemberCount Then
                                Continue For
                            End If

                            ' Each received member is looked up among the found members by name.
                            ' Found members are not marked as used, so received {A, A} against
                            ' found {A, B} still matches: A finds A both times and Found ends
                            ' True.
                            For Each ReceivedMemeber As RDOAddressEntry In ReceivedDist.Members
                                Found = False
                                For Each FoundMemeber As RDOAddressEntry In FoundDist.Members
                                    ' Names are fetched through SafeString, which wraps the
                                    ' MAPIOBJECT.Name read in a lambda.
                                    Dim FoundName As String = SafeString(Function() FoundMemeber.MAPIOBJECT.Name)
                                    Dim ReceivedName As String = SafeString(Function() ReceivedMemeber.MAPIOBJECT.Name)
                                    ' A case-insensitive name match counts only when the name is
                                    ' non-empty, so two members with empty names never match each
                                    ' other.
                                    If StrComp(FoundName, ReceivedName, CompareMethod.Text) = 0 AndAlso FoundName <> String.Empty Then
                                        Found = True
                                        Exit For
                                    End If
                                Next
                                ' The first received member without a match stops the outer loop
                                ' with Found still False.
                                If Found = False Then
                                    Exit For
                                End If
                            Next

                            ' When Found is False the case ends without a return, and the loop
                            ' goes on to the next candidate.
                            If Found = True Then
                                Return True
                            End If
                        Case Else
                            ' InStr returns the 1-based position or 0, and a nonzero value
                            ' converts to True. For example, "IPM.Document.X" gives 1 and is
                            ' treated as identical to the first same-class candidate with no field
                            ' comparison.
                            If InStr(ReceivedItem.MessageClass, "IPM.Document") Then
                                Return True
                            End If
                    End Select
                End If
            Next

            ' Reached only when every candidate was skipped.
            Return False
        Catch ex As Exception
            ' After logging, execution continues past End Try to exit_it, so a failure during
            ' comparison yields the default False.
            FTErrorLogger.Log(ex)
        End Try

' Both the empty-list jump and the exception path land here and return False, since no Return ran.
exit_it:
    End Function

    ''' <summary>
    ''' Veifies MailItem/AppointmentItem/ContactItem/DistListItem can be stored to ZIP or PST.
    ''' For unsupported kind of data - stores it "as is" or skips depends of backup mode
    ''' </summary>
    Private Function IsBackupSupported(ByVal item As IRDOMail) As Boolean

        ' _store is declared outside the Try so the Finally block can release it. It stays Nothing
        ' on the early return for a missing store, so nothing is released there.
        Dim _store As RDOStore = Nothing
        Try
            ' Items with no store are reported as unsupported.
            If item.Store Is Nothing Then
                '  Outlook 2003 + Exchange 2007 bug? In this case store is nothing, but we will store this item as in object model.
                ' Example - we running on Exchange 2007, but dowloading items over POP3 account - the account will be POP3, not Exchange.
                ' And they will not have Store object.
                Return False
            End If

            ' The store is assigned to _store before its kind is read, so the Finally block
            ' releases it even when StoreKind throws.
            _store = item.Store
            ' IMAP4, Hotmail and EAS stores are rejected. Every other kind leaves the Select and
            ' reaches Return True after the Finally block has run.
            Select Case _store.StoreKind
                Case TxStoreKind.skIMAP4, TxStoreKind.skHotmail, TxStoreKind.skEAS
                    Return False
            End Select
        Finally
            If _store IsNot Nothing Then
                ' Finally runs on every exit, including the Return False inside the Select. The
                ' store wrapper is therefore released before the result reaches the caller.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(_store)
            End If
        End Try

        ' Reached only for a non-Nothing store whose kind is not in the rejected set.
        Return True
    End Function

    ''' <summary>
    ''' Veifies MailFolder can be stored to ZIP or PST.
    ''' For unsupported kind of data - store them "as is" or skip them depends of backup mode
    ''' </summary>
    Private Function IsBackupSupported(ByVal folder As IRDOFolder) As Boolean

        ' Declared outside the Try so the Finally block can see it, as in the item overload.
        Dim _store As RDOStore = Nothing
        Try
            ' Unlike the item overload, there is no Nothing check on the folder's store before its
            ' kind is read.
            _store = folder.Store
            ' The same three store kinds are rejected as for items, and all others fall through to
            ' Return True.
            Select Case _store.StoreKind
                Case TxStoreKind.skIMAP4, TxStoreKind.skHotmail, TxStoreKind.skEAS
                    Return False
            End Select
        Finally
            ' The store is released on every path, including the early Return False and any
            ' exception thrown while reading StoreKind.
            If _store IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(_store)
            End If
        End Try

        ' Reached only when the folder's store kind is not IMAP4, Hotmail or EAS.
        Return True

    End Function
#End Region

End Class
