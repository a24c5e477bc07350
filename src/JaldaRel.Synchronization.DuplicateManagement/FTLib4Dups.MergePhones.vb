' Merges the phone and fax numbers of one contact item into another while duplicate contacts are
' combined, copying each filled number from the old item into a free slot on the base item. Each
' number type is handled in a fixed order, and each block reads the base item as earlier blocks
' have already changed it, so numbers placed earlier can fill a fallback slot or count as a match
' later. A number counts as already present when GetNumber gives the same value for it as for one
' of the base slots checked in that block. When no allowed slot is free, the merge stops and
' reports failure through the Boolean result.
Partial Friend Class FTLib4Dups

#Region "InnerClasses"
#Region "MergeClasses"
#Region "PhoneNumbers"

   ''' <summary>
   ''' Returns True when every filled number on oOldItem was either already on oBaseItem or copied
   ''' into one of its empty slots. Returns False on the first conflict or on any exception. Only
   ''' oBaseItem is written; oOldItem is only read, and nothing here saves either item, so the
   ''' caller decides what to do with the changed base item.
   ''' </summary>
   Private Function MergePhones(ByVal oOldItem As Redemption.RDOContactItem, ByVal oBaseItem As Redemption.RDOContactItem) As Boolean
      ' Any exception, including one thrown while reading or writing a contact property, is caught
      ' below and also yields False, so a caller cannot tell a failure from a conflict by the
      ' result alone.
      Try

         ' Len of an empty string or of Nothing is 0, which converts to False, so number types the
         ' old item lacks are skipped and never cause a conflict.
         If Len(oOldItem.AssistantTelephoneNumber) Then
            ' Numbers are compared through GetNumber rather than as raw text. Because And does not
            ' short-circuit, every GetNumber call in the condition runs each time. Only the slots
            ' named here are checked, so the same number sitting in some unrelated base slot is
            ' not seen and counts as new.
            If GetNumber(oBaseItem.AssistantTelephoneNumber, 0) <> GetNumber(oOldItem.AssistantTelephoneNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.AssistantTelephoneNumber, 0) Then
               ' Fallback order: the matching slot first, then OtherTelephoneNumber. A slot is
               ' treated as free only when its text is empty.
               If Len(oBaseItem.AssistantTelephoneNumber) = 0 Then
                  oBaseItem.AssistantTelephoneNumber = oOldItem.AssistantTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged AssistantTelephoneNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.AssistantTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged AssistantTelephoneNumber -> OtherTelephoneNumber")
               Else
                  ' The conflict is logged before returning so the reason for a failed merge can
                  ' be traced.
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Assistant phone")
                  ' Returning here leaves every value copied by earlier blocks on oBaseItem, and
                  ' the number types after this one are not examined.
                  Return False
               End If
            End If
         End If

         ' Business numbers can use three slots: either business slot and then
         ' OtherTelephoneNumber. The duplicate check covers the same three slots, so a number
         ' already in Business2 is not copied again.
         If Len(oOldItem.BusinessTelephoneNumber) Then
            If GetNumber(oBaseItem.BusinessTelephoneNumber, 0) <> GetNumber(oOldItem.BusinessTelephoneNumber, 0) And _
               GetNumber(oBaseItem.Business2TelephoneNumber, 0) <> GetNumber(oOldItem.BusinessTelephoneNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.BusinessTelephoneNumber, 0) Then
               ' Example, assuming GetNumber gives distinct values for distinct numbers: base
               ' Business "X", Business2 empty, and old Business "Y". Y differs from all three
               ' slots and the Business slot is taken, so Y goes into Business2TelephoneNumber.
               If Len(oBaseItem.BusinessTelephoneNumber) = 0 Then
                  oBaseItem.BusinessTelephoneNumber = oOldItem.BusinessTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged BusinessTelephoneNumber")
               ElseIf Len(oBaseItem.Business2TelephoneNumber) = 0 Then
                  oBaseItem.Business2TelephoneNumber = oOldItem.BusinessTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged BusinessTelephoneNumber -> Business2TelephoneNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.BusinessTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged BusinessTelephoneNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Business phone")
                  Return False
               End If
            End If
         End If

         ' Mirrors the Business block with Business2 tried first. It runs after that block, so a
         ' value the Business block just placed in Business2 is already in the comparison here.
         If Len(oOldItem.Business2TelephoneNumber) Then
            If GetNumber(oBaseItem.Business2TelephoneNumber, 0) <> GetNumber(oOldItem.Business2TelephoneNumber, 0) And _
               GetNumber(oBaseItem.BusinessTelephoneNumber, 0) <> GetNumber(oOldItem.Business2TelephoneNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.Business2TelephoneNumber, 0) Then
               If Len(oBaseItem.Business2TelephoneNumber) = 0 Then
                  oBaseItem.Business2TelephoneNumber = oOldItem.Business2TelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Business2TelephoneNumber")
               ElseIf Len(oBaseItem.BusinessTelephoneNumber) = 0 Then
                  oBaseItem.BusinessTelephoneNumber = oOldItem.Business2TelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Business2TelephoneNumber -> BusinessTelephoneNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.Business2TelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Business2TelephoneNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Business2 phone")
                  Return False
               End If
            End If
         End If

         ' Fax numbers fall back to OtherFaxNumber, never to OtherTelephoneNumber, so faxes and
         ' voice numbers do not compete for the same spare slot.
         If Len(oOldItem.BusinessFaxNumber) Then
            If GetNumber(oBaseItem.BusinessFaxNumber, 0) <> GetNumber(oOldItem.BusinessFaxNumber, 0) And _
               GetNumber(oBaseItem.OtherFaxNumber, 0) <> GetNumber(oOldItem.BusinessFaxNumber, 0) Then
               If Len(oBaseItem.BusinessFaxNumber) = 0 Then
                  oBaseItem.BusinessFaxNumber = oOldItem.BusinessFaxNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged BusinessFaxNumber")
               ElseIf Len(oBaseItem.OtherFaxNumber) = 0 Then
                  oBaseItem.OtherFaxNumber = oOldItem.BusinessFaxNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged BusinessFaxNumber -> OtherFaxNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Business fax phone")
                  Return False
               End If
            End If
         End If

         ' OtherTelephoneNumber is the shared fallback for most of the number types below.
         ' Whichever block reaches it first takes it, and later blocks whose own slot is taken
         ' then end in a conflict.
         If Len(oOldItem.CallbackTelephoneNumber) Then
            If GetNumber(oBaseItem.CallbackTelephoneNumber, 0) <> GetNumber(oOldItem.CallbackTelephoneNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.CallbackTelephoneNumber, 0) Then
               If Len(oBaseItem.CallbackTelephoneNumber) = 0 Then
                  oBaseItem.CallbackTelephoneNumber = oOldItem.CallbackTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged CallbackTelephoneNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.CallbackTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged CallbackTelephoneNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Callback phone")
                  Return False
               End If
            End If
         End If

         ' Same two-step pattern as the Callback block: the car slot first, then the shared
         ' OtherTelephoneNumber.
         If Len(oOldItem.CarTelephoneNumber) Then
            If GetNumber(oBaseItem.CarTelephoneNumber, 0) <> GetNumber(oOldItem.CarTelephoneNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.CarTelephoneNumber, 0) Then
               If Len(oBaseItem.CarTelephoneNumber) = 0 Then
                  oBaseItem.CarTelephoneNumber = oOldItem.CarTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged CarTelephoneNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.CarTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged CarTelephoneNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Car phone")
                  Return False
               End If
            End If
         End If

         ' Company main numbers follow the same two-step pattern and compete for the same
         ' OtherTelephoneNumber slot.
         If Len(oOldItem.CompanyMainTelephoneNumber) Then
            If GetNumber(oBaseItem.CompanyMainTelephoneNumber, 0) <> GetNumber(oOldItem.CompanyMainTelephoneNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.CompanyMainTelephoneNumber, 0) Then
               If Len(oBaseItem.CompanyMainTelephoneNumber) = 0 Then
                  oBaseItem.CompanyMainTelephoneNumber = oOldItem.CompanyMainTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged CompanyMainTelephoneNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.CompanyMainTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged CompanyMainTelephoneNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Company phone")
                  Return False
               End If
            End If
         End If

         ' Home numbers can use either home slot and then OtherTelephoneNumber. Example, assuming
         ' distinct GetNumber values: old Home "H" and Home2 "H2", base Home "X" with Home2 and
         ' Other empty. H goes into base Home2.
         If Len(oOldItem.HomeTelephoneNumber) Then
            If GetNumber(oBaseItem.HomeTelephoneNumber, 0) <> GetNumber(oOldItem.HomeTelephoneNumber, 0) And _
               GetNumber(oBaseItem.Home2TelephoneNumber, 0) <> GetNumber(oOldItem.HomeTelephoneNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.HomeTelephoneNumber, 0) Then
               If Len(oBaseItem.HomeTelephoneNumber) = 0 Then
                  oBaseItem.HomeTelephoneNumber = oOldItem.HomeTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged HomeTelephoneNumber")
               ElseIf Len(oBaseItem.Home2TelephoneNumber) = 0 Then
                  oBaseItem.Home2TelephoneNumber = oOldItem.HomeTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged HomeTelephoneNumber -> Home2TelephoneNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.HomeTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged HomeTelephoneNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Home phone")
                  Return False
               End If
            End If
         End If

         ' Continuing the example: base Home2 now holds H and base Home holds X, so H2 passes the
         ' duplicate check and falls through to OtherTelephoneNumber. A third distinct home number
         ' would then have nowhere to go.
         If Len(oOldItem.Home2TelephoneNumber) Then
            If GetNumber(oBaseItem.Home2TelephoneNumber, 0) <> GetNumber(oOldItem.Home2TelephoneNumber, 0) And _
               GetNumber(oBaseItem.HomeTelephoneNumber, 0) <> GetNumber(oOldItem.Home2TelephoneNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.Home2TelephoneNumber, 0) Then
               If Len(oBaseItem.Home2TelephoneNumber) = 0 Then
                  oBaseItem.Home2TelephoneNumber = oOldItem.Home2TelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Home2TelephoneNumber")
               ElseIf Len(oBaseItem.HomeTelephoneNumber) = 0 Then
                  oBaseItem.HomeTelephoneNumber = oOldItem.Home2TelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Home2TelephoneNumber -> HomeTelephoneNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.Home2TelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged Home2TelephoneNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Home2 phone")
                  Return False
               End If
            End If
         End If

         ' Home fax uses its own slot and then OtherFaxNumber, so it competes with the business
         ' fax for that spare fax slot.
         If Len(oOldItem.HomeFaxNumber) Then
            If GetNumber(oBaseItem.HomeFaxNumber, 0) <> GetNumber(oOldItem.HomeFaxNumber, 0) And _
               GetNumber(oBaseItem.OtherFaxNumber, 0) <> GetNumber(oOldItem.HomeFaxNumber, 0) Then
               If Len(oBaseItem.HomeFaxNumber) = 0 Then
                  oBaseItem.HomeFaxNumber = oOldItem.HomeFaxNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged HomeFaxNumber")
               ElseIf Len(oBaseItem.OtherFaxNumber) = 0 Then
                  oBaseItem.OtherFaxNumber = oOldItem.HomeFaxNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged HomeFaxNumber -> OtherFaxNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Home fax phone")
                  Return False
               End If
            End If
         End If

         ' ISDN numbers fall back to the shared OtherTelephoneNumber like the other single-slot
         ' types.
         If Len(oOldItem.ISDNNumber) Then
            If GetNumber(oBaseItem.ISDNNumber, 0) <> GetNumber(oOldItem.ISDNNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.ISDNNumber, 0) Then
               If Len(oBaseItem.ISDNNumber) = 0 Then
                  oBaseItem.ISDNNumber = oOldItem.ISDNNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged ISDNNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.ISDNNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged ISDNNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on ISDN phone")
                  Return False
               End If
            End If
         End If

         ' A mobile number may land in PrimaryTelephoneNumber. This block runs before the Primary
         ' block, so that move can leave no room for the old item's own primary number later.
         If Len(oOldItem.MobileTelephoneNumber) Then
            If GetNumber(oBaseItem.MobileTelephoneNumber, 0) <> GetNumber(oOldItem.MobileTelephoneNumber, 0) And _
               GetNumber(oBaseItem.PrimaryTelephoneNumber, 0) <> GetNumber(oOldItem.MobileTelephoneNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.MobileTelephoneNumber, 0) Then
               If Len(oBaseItem.MobileTelephoneNumber) = 0 Then
                  oBaseItem.MobileTelephoneNumber = oOldItem.MobileTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged MobileTelephoneNumber")
               ElseIf Len(oBaseItem.PrimaryTelephoneNumber) = 0 Then
                  oBaseItem.PrimaryTelephoneNumber = oOldItem.MobileTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged MobileTelephoneNumber -> PrimaryTelephoneNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.MobileTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged MobileTelephoneNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Mobile phone")
                  Return False
               End If
            End If
         End If

         ' The other fax runs its chain backwards: its own slot, then the business fax, then the
         ' home fax. By this point the earlier fax blocks may already have filled some of those
         ' slots.
         If Len(oOldItem.OtherFaxNumber) Then
            If GetNumber(oBaseItem.OtherFaxNumber, 0) <> GetNumber(oOldItem.OtherFaxNumber, 0) And _
               GetNumber(oBaseItem.BusinessFaxNumber, 0) <> GetNumber(oOldItem.OtherFaxNumber, 0) And _
               GetNumber(oBaseItem.HomeFaxNumber, 0) <> GetNumber(oOldItem.OtherFaxNumber, 0) Then
               If Len(oBaseItem.OtherFaxNumber) = 0 Then
                  oBaseItem.OtherFaxNumber = oOldItem.OtherFaxNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged OtherFaxNumber")
               ElseIf Len(oBaseItem.BusinessFaxNumber) = 0 Then
                  oBaseItem.BusinessFaxNumber = oOldItem.OtherFaxNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged OtherFaxNumber -> BusinessFaxNumber")
               ElseIf Len(oBaseItem.HomeFaxNumber) = 0 Then
                  oBaseItem.HomeFaxNumber = oOldItem.OtherFaxNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged OtherFaxNumber -> HomeFaxNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Other fax phone")
                  Return False
               End If
            End If
         End If

         ' Only the base OtherTelephoneNumber is compared and there is no fallback slot. If an
         ' earlier block has already put a different number there, the old item's other number
         ' ends in a conflict, even when it matches some other base slot.
         If Len(oOldItem.OtherTelephoneNumber) Then
            If GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.OtherTelephoneNumber, 0) Then
               If Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.OtherTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Other phone")
                  Return False
               End If
            End If
         End If

         ' Pager numbers take their own slot or the shared OtherTelephoneNumber.
         If Len(oOldItem.PagerNumber) Then
            If GetNumber(oBaseItem.PagerNumber, 0) <> GetNumber(oOldItem.PagerNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.PagerNumber, 0) Then
               If Len(oBaseItem.PagerNumber) = 0 Then
                  oBaseItem.PagerNumber = oOldItem.PagerNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PagerNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.PagerNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PagerNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Pager phone")
                  Return False
               End If
            End If
         End If

         ' The primary number is checked against six slots, the widest check here, and it can be
         ' placed into any of them.
         If Len(oOldItem.PrimaryTelephoneNumber) Then
            If GetNumber(oBaseItem.PrimaryTelephoneNumber, 0) <> GetNumber(oOldItem.PrimaryTelephoneNumber, 0) And _
               GetNumber(oBaseItem.BusinessTelephoneNumber, 0) <> GetNumber(oOldItem.PrimaryTelephoneNumber, 0) And _
               GetNumber(oBaseItem.Business2TelephoneNumber, 0) <> GetNumber(oOldItem.PrimaryTelephoneNumber, 0) And _
               GetNumber(oBaseItem.HomeTelephoneNumber, 0) <> GetNumber(oOldItem.PrimaryTelephoneNumber, 0) And _
               GetNumber(oBaseItem.Home2TelephoneNumber, 0) <> GetNumber(oOldItem.PrimaryTelephoneNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.PrimaryTelephoneNumber, 0) Then
               ' Fallback order: Primary, Business, Business2, Home, Home2, then Other. Slots
               ' filled by the earlier blocks of this call are already counted as taken.
               If Len(oBaseItem.PrimaryTelephoneNumber) = 0 Then
                  oBaseItem.PrimaryTelephoneNumber = oOldItem.PrimaryTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PrimaryTelephoneNumber")
               ElseIf Len(oBaseItem.BusinessTelephoneNumber) = 0 Then
                  oBaseItem.BusinessTelephoneNumber = oOldItem.PrimaryTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PrimaryTelephoneNumber -> BusinessTelephoneNumber")
               ElseIf Len(oBaseItem.Business2TelephoneNumber) = 0 Then
                  oBaseItem.Business2TelephoneNumber = oOldItem.PrimaryTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PrimaryTelephoneNumber -> Business2TelephoneNumber")
               ElseIf Len(oBaseItem.HomeTelephoneNumber) = 0 Then
                  oBaseItem.HomeTelephoneNumber = oOldItem.PrimaryTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PrimaryTelephoneNumber -> HomeTelephoneNumber")
               ElseIf Len(oBaseItem.Home2TelephoneNumber) = 0 Then
                  oBaseItem.Home2TelephoneNumber = oOldItem.PrimaryTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PrimaryTelephoneNumber -> Home2TelephoneNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.PrimaryTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged PrimaryTelephoneNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Primary phone")
                  Return False
               End If
            End If
         End If

         ' Radio numbers take their own slot or the shared OtherTelephoneNumber.
         If Len(oOldItem.RadioTelephoneNumber) Then
            If GetNumber(oBaseItem.RadioTelephoneNumber, 0) <> GetNumber(oOldItem.RadioTelephoneNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.RadioTelephoneNumber, 0) Then
               If Len(oBaseItem.RadioTelephoneNumber) = 0 Then
                  oBaseItem.RadioTelephoneNumber = oOldItem.RadioTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged RadioTelephoneNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.RadioTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged RadioTelephoneNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Radio phone")
                  Return False
               End If
            End If
         End If

         ' Telex numbers are compared and placed like the other voice numbers, so they also
         ' compete for OtherTelephoneNumber.
         If Len(oOldItem.TelexNumber) Then
            If GetNumber(oBaseItem.TelexNumber, 0) <> GetNumber(oOldItem.TelexNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.TelexNumber, 0) Then
               If Len(oBaseItem.TelexNumber) = 0 Then
                  oBaseItem.TelexNumber = oOldItem.TelexNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged TelexNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.TelexNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged TelexNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on Telex phone")
                  Return False
               End If
            End If
         End If

         ' Last number type checked. Any conflict here still leaves every earlier merge on
         ' oBaseItem.
         If Len(oOldItem.TTYTDDTelephoneNumber) Then
            If GetNumber(oBaseItem.TTYTDDTelephoneNumber, 0) <> GetNumber(oOldItem.TTYTDDTelephoneNumber, 0) And _
               GetNumber(oBaseItem.OtherTelephoneNumber, 0) <> GetNumber(oOldItem.TTYTDDTelephoneNumber, 0) Then
               If Len(oBaseItem.TTYTDDTelephoneNumber) = 0 Then
                  oBaseItem.TTYTDDTelephoneNumber = oOldItem.TTYTDDTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged TTYTDDTelephoneNumber")
               ElseIf Len(oBaseItem.OtherTelephoneNumber) = 0 Then
                  oBaseItem.OtherTelephoneNumber = oOldItem.TTYTDDTelephoneNumber
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Merged TTYTDDTelephoneNumber -> OtherTelephoneNumber")
               Else
                  LogMerge(oBaseItem, oOldItem, FTDuplicatesManager.DebugMode, "Conflict on TTY/TDD phone")
                  Return False
               End If
            End If
         End If

         ' Reached only when no block found a conflict. The base item may or may not have changed
         ' along the way.
         Return True
      Catch ex As Exception
         ' The exception is logged here and not rethrown, so the caller sees only the False
         ' result.
         FTErrorLogger.Log(ex)
         ' Changes made before the exception stay on oBaseItem, just as they do after a conflict.
         Return False
      End Try
   End Function
#End Region

#End Region
#End Region
End Class
