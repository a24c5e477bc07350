' Merges an incoming Redemption item into the first server-side duplicate in a candidate list that
' has the same MessageClass, filling gaps on the server copy, saving it and deleting the incoming
' item. Merge walks the candidates in order and sends each match to a branch for its class, which
' calls Backup, the MergeAttachments, MergeCategories and MergePhones helpers and LogMerge before
' saving. Two flags carry state across the loop: bMerged ends it at the first save, and
' bCallConflict, once set by any candidate, passes the whole list to Conflict when nothing merges.
' The field assignments here only fill blank server values or raise the numeric Sensitivity and
' Importance; they never replace a non-blank value.
Imports JaldaRel.Synchronization.MessageClasses.ContactManagement
Imports Redemption

Partial Friend Class FTLib4Dups

    ''' <summary>
    ''' Merges ReceivedItem into the first item in foundItemsList that has the same MessageClass
    ''' and merges cleanly. It returns -100 when ReceivedItem is Nothing or the list is empty,
    ''' and 2 as soon as one merge is saved. If a conflict flagged bCallConflict and nothing
    ''' merged, it returns the result of Conflict for the whole list. Otherwise it returns 0,
    ''' which also covers any exception.
    ''' </summary>
    Public Function Merge(ReceivedItem As RDOMail, foundItemsList As List(Of RDOMail), Optional ByVal sIdentificator As String = "") As Int16

        Try

            ' mail and mail2 are typed Object, so the IPM.Mail/IPM.Note branch reaches
            ' Sensitivity, Importance, body, Save and Delete through late binding on whatever RDO
            ' type the item actually is.
            Dim mail As Object = Nothing
            Dim mail2 As Object = Nothing
            Dim sEmail As String = ""
            Dim bCallConflict As Boolean
            Dim bMerged As Boolean
            Dim bItemIsRead As Boolean

            ' strCompanyOut and strCompanyIn are read by the company rule only after being handed
            ' to CheckContactsForMerge. Nothing else in this method sets them, so if that call
            ' leaves them empty, no company name is merged.
            Dim strCompanyOut As String = ""
            Dim strCompanyIn As String = ""

            ' Or evaluates both sides, so foundItemsList.Count is read even when ReceivedItem is
            ' Nothing. A Nothing list throws, and the Catch below turns that into the final return
            ' value.
            If ReceivedItem Is Nothing Or foundItemsList.Count = 0 Then Return ERR_UNKNOWN

            ' bCallConflict is not reset per item. A conflict on an early candidate still
            ' sends everything to Conflict when no later candidate merges.
            For Each itemOnServer In foundItemsList

                ' conflict is reset for each candidate and only decides whether that candidate is
                ' saved. bCallConflict, by contrast, persists across the loop.
                Dim conflict As Boolean = False

                '2 IF types are equal then 
                If itemOnServer.MessageClass = ReceivedItem.MessageClass Then

                    mail = itemOnServer
                    mail2 = ReceivedItem

                    ' bItemIsRead is set True before every Select, so each branch that checks it
                    ' marks the saved server item as unread.
                    bItemIsRead = True
                    ' MessageClass strings are matched as whole values. A class with a further
                    ' suffix, such as "IPM.Contact.Something", does not match any named case and
                    ' goes to Case Else.
                    Select Case ReceivedItem.MessageClass
                        Case "IPM.Appointment"
                            ' The CType casts throw when the object is not of the expected RDO
                            ' type. Any such exception leaves the method through the outer Catch.
                            Dim appointment As RDOAppointmentItem = CType(mail2, RDOAppointmentItem)
                            Dim appointmentOS As RDOAppointmentItem = CType(mail, RDOAppointmentItem)

                            ' And does not short-circuit, so MergeCategories runs even when
                            ' MergeAttachments fails. If either fails, nothing is backed up or
                            ' saved, and bCallConflict stays unchanged, so the appointment
                            ' never reaches Conflict from here.
                            If MergeAttachments(appointment, appointmentOS, False) = True And MergeCategories(appointment, appointmentOS) = True Then


                                ' Backup runs only after both helpers have succeeded, so an
                                ' appointment that is not merged is never backed up here.
                                Backup(itemOnServer)
                                If appointment.Sensitivity > appointmentOS.Sensitivity Then appointmentOS.Sensitivity = appointment.Sensitivity : LogMerge(appointmentOS, appointment, FTDuplicatesManager.DebugMode, "Merged Sensitivity")
                                If appointment.Importance > appointmentOS.Importance Then appointmentOS.Importance = appointment.Importance : LogMerge(appointmentOS, appointment, FTDuplicatesManager.DebugMode, "Merged Importance")

                                ' A body counts as empty when nothing is left after LF, CR and
                                ' spaces are removed. For example, vbCrLf & "  " gives length 0
                                ' and is replaced, while a tab counts as content. The incoming
                                ' body is copied without checking whether it is empty as well.
                                If Len(Replace(Replace(Replace(appointmentOS.Body, vbLf, ""), vbCr, ""), " ", "")) = 0 Then
                                    appointmentOS.Body = appointment.Body
                                    appointmentOS.BodyFormat = appointment.BodyFormat
                                    LogMerge(appointmentOS, appointment, FTDuplicatesManager.DebugMode, "Merged Notes")
                                End If
                                If bItemIsRead = True Then appointmentOS.UnRead = True

                                appointmentOS.Save()
                                ' The incoming item is deleted only after the server copy has
                                ' saved. If Save throws, the incoming item stays.
                                appointment.Delete()
                                bMerged = True
                            End If


                        Case "IPM.Contact"  'merge logic for contact item 

                            Dim contact As RDOContactItem = CType(mail2, RDOContactItem)
                            Dim contactOS As RDOContactItem = CType(mail, RDOContactItem)

                            If CheckContactsForMerge(contactOS, contact, strCompanyOut, strCompanyIn) = True Then


                                ' Backup is taken before any contact field is changed. It also
                                ' runs when this candidate later ends in a conflict and is not
                                ' saved.
                                Backup(itemOnServer)


                                ' The company rule uses the strings prepared by
                                ' CheckContactsForMerge rather than the CompanyName properties,
                                ' and it treats a spaces-only value as blank.
                                If Len(Replace(strCompanyOut, " ", "")) = 0 And Len(Replace(strCompanyIn, " ", "")) <> 0 Then
                                    contactOS.CompanyName = strCompanyIn
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Company Name")
                                End If

                                ' The same rule repeats for each text field below: the server
                                ' value is replaced only when it is blank after spaces are removed
                                ' and the incoming value is not. So a server JobTitle of " " takes
                                ' an incoming "Manager", but a server value of "Lead" is kept.
                                If Len(Replace(contactOS.JobTitle, " ", "")) = 0 And Len(Replace(contact.JobTitle, " ", "")) <> 0 Then
                                    contactOS.JobTitle = contact.JobTitle
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Job Title")
                                End If


                                If Len(Replace(contactOS.WebPage, " ", "")) = 0 And Len(Replace(contact.WebPage, " ", "")) <> 0 Then
                                    contactOS.WebPage = contact.WebPage
                                    Dim utils As MAPIUtils = New MAPIUtils
                                    ' The web page is also written straight onto the underlying
                                    ' MAPI object through MAPIUtils.HrSetOneProp, using the same
                                    ' string. Cleanup is called on the helper right after that
                                    ' single use.
                                    utils.HrSetOneProp(contactOS.MAPIOBJECT, &H3A51001F, contact.WebPage, True)
                                    utils.Cleanup()
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Web Page")
                                End If

                                If Len(Replace(contactOS.IMAddress, " ", "")) = 0 And Len(Replace(contact.IMAddress, " ", "")) <> 0 Then
                                    contactOS.IMAddress = contact.IMAddress
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged IMAddress")
                                End If

                                If Len(Replace(contactOS.Department, " ", "")) = 0 And Len(Replace(contact.Department, " ", "")) <> 0 Then
                                    contactOS.Department = contact.Department
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Department")
                                End If

                                If Len(Replace(contactOS.OfficeLocation, " ", "")) = 0 And Len(Replace(contact.OfficeLocation, " ", "")) <> 0 Then
                                    contactOS.OfficeLocation = contact.OfficeLocation
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Office Loacation")
                                End If

                                If Len(Replace(contactOS.Profession, " ", "")) = 0 And Len(Replace(contact.Profession, " ", "")) <> 0 Then
                                    contactOS.Profession = contact.Profession
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Profession")
                                End If

                                If Len(Replace(contactOS.ManagerName, " ", "")) = 0 And Len(Replace(contact.ManagerName, " ", "")) <> 0 Then
                                    contactOS.ManagerName = contact.ManagerName
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Manager Name")
                                End If

                                If Len(Replace(contactOS.AssistantName, " ", "")) = 0 And Len(Replace(contact.AssistantName, " ", "")) <> 0 Then
                                    contactOS.AssistantName = contact.AssistantName
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Assistant Name")
                                End If

                                If Len(Replace(contactOS.NickName, " ", "")) = 0 And Len(Replace(contact.NickName, " ", "")) <> 0 Then
                                    contactOS.NickName = contact.NickName
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Nick Name")
                                End If

                                If Len(Replace(contactOS.Title, " ", "")) = 0 And Len(Replace(contact.Title, " ", "")) <> 0 Then
                                    contactOS.Title = contact.Title
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged FTDuplicatesManager.Title")
                                End If

                                If Len(Replace(contactOS.Suffix, " ", "")) = 0 And Len(Replace(contact.Suffix, " ", "")) <> 0 Then
                                    contactOS.Suffix = contact.Suffix
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Suffix")
                                End If

                                If Len(Replace(contactOS.Spouse, " ", "")) = 0 And Len(Replace(contact.Spouse, " ", "")) <> 0 Then
                                    contactOS.Spouse = contact.Spouse
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Spouse")
                                End If


                                If Len(Replace(contactOS.InternetFreeBusyAddress, " ", "")) = 0 And Len(Replace(contact.InternetFreeBusyAddress, " ", "")) <> 0 Then
                                    contactOS.InternetFreeBusyAddress = contact.InternetFreeBusyAddress
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Internet Free Busy Address")
                                End If


                                ' Here the server body is checked with spaces removed, but the
                                ' incoming body is checked with only CR and LF removed. An
                                ' incoming body of spaces alone therefore still counts as present
                                ' and is copied.
                                If Len(Replace(Replace(Replace(contactOS.Body, vbLf, ""), vbCr, ""), " ", "")) = 0 And
                                     Len(Replace(Replace(contact.Body, vbLf, ""), vbCr, "")) <> 0 Then
                                    contactOS.Body = contact.Body
                                    contactOS.BodyFormat = contact.BodyFormat
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Notes")
                                End If

                                ' DateSerial(4501, 1, 1) is the value this code treats as an unset
                                ' date. The server Birthday is filled only when it holds that
                                ' value and the incoming one does not, and Anniversary below
                                ' follows the same rule.
                                If DateSerial(4501, 1, 1) = contactOS.Birthday And DateSerial(4501, 1, 1) <> contact.Birthday Then
                                    contactOS.Birthday = contact.Birthday
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Birthday")
                                End If

                                If DateSerial(4501, 1, 1) = contactOS.Anniversary And DateSerial(4501, 1, 1) <> contact.Anniversary Then
                                    contactOS.Anniversary = contact.Anniversary
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Anniversary")
                                End If


                                'Phones are merged by merge phones sub 
                                'Multiple email technique use similar approach however additional logic present 


                                For cif = 1 To 3
                                    ' cif walks the incoming Email1, Email2 and Email3 addresses
                                    ' in that order, so earlier incoming addresses claim free
                                    ' server slots first.
                                    Select Case cif
                                        Case 1
                                            sEmail = contact.Email1Address
                                        Case 2
                                            sEmail = contact.Email2Address
                                        Case 3
                                            sEmail = contact.Email3Address
                                    End Select

                                    ' An incoming address is added only if it matches none of the
                                    ' three server addresses (StrComp with CompareMethod.Text
                                    ' ignores case, so "A@X" equals "a@x"). It then takes the
                                    ' first server slot that is blank after spaces are removed.
                                    ' For example, with server slots "a@x", "" and "" and incoming
                                    ' Email1 "b@x", the address goes to Email2. When all three
                                    ' slots are full, the contact conflicts.
                                    If Len(sEmail) <> 0 Then
                                        If StrComp(sEmail, contactOS.Email1Address, CompareMethod.Text) <> 0 And
                                            StrComp(sEmail, contactOS.Email2Address, CompareMethod.Text) <> 0 And
                                            StrComp(sEmail, contactOS.Email3Address, CompareMethod.Text) <> 0 Then

                                            If Len(Replace(contactOS.Email1Address, " ", "")) = 0 Then
                                                contactOS.Email1Address = sEmail : LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Email " & cif & " -> Email 1")
                                            ElseIf Len(Replace(contactOS.Email2Address, " ", "")) = 0 Then
                                                contactOS.Email2Address = sEmail : LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Email " & cif & " -> Email 2")
                                            ElseIf Len(Replace(contactOS.Email3Address, " ", "")) = 0 Then
                                                contactOS.Email3Address = sEmail : LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Email " & cif & " -> Email 3")
                                            Else
                                                conflict = True
                                                LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Conflict on email " & cif)
                                                bCallConflict = True
                                            End If
                                        End If
                                    End If

                                Next

                                ' Only the True/False result of MergePhones is used here. False
                                ' makes this candidate conflict and sets bCallConflict.
                                If MergePhones(contact, contactOS) = False Then
                                    conflict = True
                                    bCallConflict = True
                                End If

                                ' The incoming business address is skipped if it already equals
                                ' the server's business or other address. Otherwise it fills
                                ' BusinessAddress, then OtherAddress, and conflicts when both are
                                ' taken.
                                If Len(contact.BusinessAddress) <> 0 Then
                                    If StrComp(contactOS.BusinessAddress, contact.BusinessAddress, CompareMethod.Text) <> 0 And StrComp(contactOS.OtherAddress, contact.BusinessAddress, CompareMethod.Text) <> 0 Then
                                        If Len(contactOS.BusinessAddress) = 0 Then
                                            contactOS.BusinessAddress = contact.BusinessAddress : LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Business address")
                                        ElseIf Len(contactOS.OtherAddress) = 0 Then
                                            contactOS.OtherAddress = contact.BusinessAddress : LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Business address -> Other address")
                                        Else
                                            conflict = True
                                            LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Conflict on Business address")
                                            bCallConflict = True
                                        End If
                                    End If
                                End If

                                ' Home addresses use the same OtherAddress fallback. If a business
                                ' address has just been moved into OtherAddress, a differing home
                                ' address with a full HomeAddress conflicts.
                                If Len(contact.HomeAddress) <> 0 Then
                                    If StrComp(contactOS.HomeAddress, contact.HomeAddress, CompareMethod.Text) <> 0 And StrComp(contactOS.OtherAddress, contact.HomeAddress, CompareMethod.Text) <> 0 Then
                                        If Len(contactOS.HomeAddress) = 0 Then
                                            contactOS.HomeAddress = contact.HomeAddress : LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Home address")
                                        ElseIf Len(contactOS.OtherAddress) = 0 Then
                                            contactOS.OtherAddress = contact.HomeAddress : LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Home address -> Other address")
                                        Else
                                            conflict = True
                                            LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Conflict on Home address")
                                            bCallConflict = True
                                        End If
                                    End If
                                End If

                                ' This runs after the business and home rules, so an incoming
                                ' OtherAddress is copied only when neither of them has already
                                ' claimed the server's OtherAddress.
                                If Len(Replace(contactOS.OtherAddress, " ", "")) = 0 And Len(Replace(contact.OtherAddress, " ", "")) <> 0 Then
                                    contactOS.OtherAddress = contact.OtherAddress
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Other address")
                                End If

                                ' Contacts raise only Sensitivity to the higher numeric value;
                                ' Importance is not merged for contacts.
                                If contact.Sensitivity > contactOS.Sensitivity Then contactOS.Sensitivity = contact.Sensitivity : LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Merged Sensitivity")

                                If MergeCategories(contact, contactOS) = False Then
                                    conflict = True
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Conflict on Categories")
                                    bCallConflict = True
                                End If

                                If MergeAttachments(contact, contactOS, False) = False Then
                                    conflict = True
                                    LogMerge(contactOS, contact, FTDuplicatesManager.DebugMode, "Conflict on Attachments")
                                    bCallConflict = True
                                End If

                                ' Exit Select skips the save for this candidate and leaves bMerged
                                ' False, so the loop moves on to the next candidate. Field changes
                                ' already made to this contactOS are not saved from here.
                                If conflict = True Then Exit Select

                                If bItemIsRead = True Then contactOS.UnRead = True


                                contactOS.Save()

                                Try
                                    ' A failing delete of the incoming contact is swallowed, so
                                    ' the merge still counts as done even if the incoming item
                                    ' remains.
                                    contact.Delete()
                                Catch
                                End Try

                                ' bMerged is set only after a successful save and
                                ' delete, and it makes the loop return 2.
                                bMerged = True
                            End If


                        Case "IPM.Mail", "IPM.Note"

                            ' Mail and Note items are backed up before the attachment and category
                            ' helpers run, so a backup is made even when this candidate ends in a
                            ' conflict.
                            Backup(itemOnServer)

                            ' In the Mail, Activity, Post and Task cases a conflict does not
                            ' set bCallConflict. So it only skips this candidate and does not
                            ' on its own lead to Conflict.
                            If MergeAttachments(mail2, mail, False) = False Then conflict = True

                            ' Sensitivity and Importance each take the higher numeric value of the
                            ' two items.
                            If mail2.Sensitivity > mail.Sensitivity Then mail.Sensitivity = mail2.Sensitivity : LogMerge(mail, mail2, FTDuplicatesManager.DebugMode, "Merged Sensitivity")

                            If MergeCategories(mail2, mail) = False Then conflict = True

                            If mail2.Importance > mail.Importance Then mail.Importance = mail2.Importance : LogMerge(mail, mail2, FTDuplicatesManager.DebugMode, "Merged Importance")

                            ' mail.body is reached through late binding. The server body is
                            ' treated as empty by the same CR, LF and space test used for
                            ' appointments.
                            If Len(Replace(Replace(Replace(mail.body, vbLf, ""), vbCr, ""), " ", "")) = 0 Then
                                mail.body = mail2.body
                                mail.BodyFormat = mail2.BodyFormat
                                LogMerge(mail, mail2, FTDuplicatesManager.DebugMode, "Merged Notes")

                            End If

                            ' A conflict leaves the changes unsaved and the incoming item in
                            ' place. The loop then tries the next candidate.
                            If conflict = True Then Exit Select

                            If bItemIsRead = True Then mail.UnRead = True

                            mail.Save()
                            mail2.Delete()
                            bMerged = True


                        ' IPM.Activity items are handled as RDOJournalItem. They merge
                        ' attachments, Sensitivity, categories and an empty body, but not
                        ' Importance.
                        Case "IPM.Activity"
                            Dim journal As RDOJournalItem = CType(mail2, RDOJournalItem)
                            Dim journalOS As RDOJournalItem = CType(mail, RDOJournalItem)

                            Backup(itemOnServer)

                            If MergeAttachments(journal, journalOS, False) = False Then conflict = True

                            If journal.Sensitivity > journalOS.Sensitivity Then journalOS.Sensitivity = journal.Sensitivity : LogMerge(journalOS, journal, FTDuplicatesManager.DebugMode, "Merged Sensitivity")

                            If MergeCategories(journal, journalOS) = False Then conflict = True

                            If Len(Replace(Replace(Replace(journalOS.Body, vbLf, ""), vbCr, ""), " ", "")) = 0 Then
                                journalOS.Body = journal.Body
                                journalOS.BodyFormat = journal.BodyFormat
                                LogMerge(journalOS, journal, FTDuplicatesManager.DebugMode, "Merged Notes")
                            End If

                            If conflict = True Then Exit Select
                            If bItemIsRead = True Then journalOS.UnRead = True

                            journalOS.Save()
                            journal.Delete()
                            bMerged = True

                        ' Posts merge only attachments, Importance and categories. Unlike the
                        ' other branches, they change neither Body nor UnRead.
                        Case "IPM.Post"

                            Dim post As RDOPostItem = CType(mail2, RDOPostItem)
                            Dim postOS As RDOPostItem = CType(mail, RDOPostItem)


                            Backup(itemOnServer)

                            If MergeAttachments(post, postOS, False) = False Then conflict = True

                            If post.Importance > postOS.Importance Then postOS.Importance = post.Importance : LogMerge(postOS, post, FTDuplicatesManager.DebugMode, "Merged Importance")


                            If MergeCategories(post, postOS) = False Then conflict = True

                            If conflict = True Then Exit Select

                            postOS.Save()
                            post.Delete()
                            bMerged = True

                        ' The task branch merges Importance and Sensitivity before the helpers, so
                        ' those values are changed on taskOS even when a helper later reports a
                        ' conflict.
                        Case "IPM.Task"
                            Dim task As RDOTaskItem = CType(mail2, RDOTaskItem)
                            Dim taskOS As RDOTaskItem = CType(mail, RDOTaskItem)


                            Backup(itemOnServer)

                            If task.Importance > taskOS.Importance Then taskOS.Importance = task.Importance : LogMerge(taskOS, task, FTDuplicatesManager.DebugMode, "Merged Importance")
                            If task.Sensitivity > taskOS.Sensitivity Then taskOS.Sensitivity = task.Sensitivity : LogMerge(taskOS, task, FTDuplicatesManager.DebugMode, "Merged Sensitivity")

                            If MergeCategories(task, taskOS) = False Then conflict = True
                            If MergeAttachments(task, taskOS, False) = False Then conflict = True

                            ' Both task bodies are checked with LF, CR and spaces removed, so a
                            ' whitespace-only incoming body never replaces the server body.
                            If Len(Replace(Replace(Replace(taskOS.Body, vbLf, ""), vbCr, ""), " ", "")) = 0 And
                                 Len(Replace(Replace(Replace(task.Body, vbLf, ""), vbCr, ""), " ", "")) <> 0 Then
                                taskOS.Body = task.Body
                                taskOS.BodyFormat = task.BodyFormat
                                LogMerge(taskOS, task, FTDuplicatesManager.DebugMode, "Merged Notes")
                            End If
                            If conflict = True Then Exit Select


                            If bItemIsRead = True Then taskOS.UnRead = True

                            taskOS.Save()
                            task.Delete()

                            bMerged = True

                        Case Else

                            ' Unsupported classes are not merged. They set bCallConflict, so
                            ' the list goes to Conflict unless another candidate merges.
                            LogMerge(mail, mail2, FTDuplicatesManager.DebugMode, "Can't merge, called conflict, MessageClass = " & ReceivedItem.MessageClass)
                            bCallConflict = True

                    End Select

                End If

                ' The check runs after every candidate, so the first saved merge ends the method,
                ' and later candidates are neither backed up nor modified.
                If bMerged = True Then Return FTDuplicatesManager.eUsrSelection.usrMergeItems

            Next

            ' Conflict is given the incoming item, the full candidate list and sIdentificator, and
            ' its return value becomes the return value of Merge.
            If bCallConflict = True Then Return Conflict(ReceivedItem, foundItemsList, sIdentificator)

        Catch ex As Exception
            ' Exceptions from any branch, including those raised inside Conflict, are logged here,
            ' and execution falls through to the final return.
            FTErrorLogger.Log(ex)
        End Try


        ' This return is also reached when no candidate shares the incoming MessageClass, or when
        ' every matching candidate conflicted without setting bCallConflict.
        Return INF_NODUPLICATES
    End Function


End Class
