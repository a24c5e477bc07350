Imports Microsoft.Win32
Imports System.Runtime.InteropServices.Marshal

Friend Partial Class FTLib4Dups


    ''' <summary>
    ''' Fills Filter with a restriction tree that describes items likely to duplicate oItem. The
    ''' root is an AND, and each message class adds one child built from subject, names, addresses,
    ''' phone numbers, author or time stamps, as set out per Case below. Errors are logged and never
    ''' raised to the caller.
    ''' </summary>
    Private Sub GetFilter(ByVal oItem As Object, ByRef Filter As Redemption.TableFilter)
        ' oItem is typed Object, so every member read from it is bound at run time. A member the
        ' item lacks, or a value that will not convert, raises an exception that skips the rest of
        ' the method and goes to the outer Catch.
        Try
            ' Holds the root node that SetKind returns. Each Case adds its one child to this node,
            ' and it is never reassigned after that.
            Dim newrestriction As Object = Nothing
            ' Holds the single child that each Case adds to the root. Later leaves are added under
            ' it, so whether it is an AND or an OR decides how they combine.
            Dim newrestriction0 As Object = Nothing
            ' Holds the most recent node added under newrestriction0. It is reused for each leaf,
            ' so each node's tag, fuzzy level or relop and value must be set before the next add
            ' reassigns the variable. In the contact name path it is an OR that gets one more
            ' level below it.
            Dim newrestriction1 As Object = Nothing
            ' Holds the name matches inside each name OR, every phone restriction (these are added
            ' directly under newrestriction0), and the EXIST node placed inside a NOT.
            Dim newrestriction0_2 As Object = Nothing
            ' Only the journal and task branches use this. The journal branch fills it from Start,
            ' and the task branch fills it from each date field in turn.
            Dim dt As Date
            ' Passed as the second argument to both FormatPhoneNumber calls in the variant loops,
            ' taking the values 1 to 4.
            Dim iSep As Short
            ' Holds the raw value of the current phone field. Once that value is non-blank it is
            ' replaced by what GetNumber returns. Only the contact phone path uses it.
            Dim detail As String = ""
            ' The first FormatPhoneNumber result for the current separator and idx. Its length
            ' bounds the j loop, and it is passed back in as the input of the second call.
            Dim detailresult As String = ""
            ' Shared by the e-mail loop, 1 to 3, and the phone loop, 1 to 19. The two loops sit in
            ' opposite branches, so they never both run for the same item.
            Dim DID As Short
            ' The third argument of the first FormatPhoneNumber call, running from 0 to retValue.
            Dim idx As Short
            ' The position passed to the second FormatPhoneNumber call. The skip rule can move it
            ' forward inside the loop body.
            Dim j As Short
            ' The length of detailresult, read once for each idx. VB evaluates a For loop's end
            ' value once, at entry, so this also fixes j's upper bound for that pass.
            Dim lenResult As Short
            ' Holds each e-mail address in turn, and later each phone variant.
            Dim appo As String = ""
            ' Only the phone path reads this flag. As a Boolean local it starts out False.
            Dim found As Boolean
            ' Returns before touching the filter when either argument is Nothing.
            If oItem Is Nothing Or Filter Is Nothing Then Exit Sub
            ' GetNumber fills this through its second argument, and it is then used as the
            ' inclusive upper limit for idx. A value of 0 still gives one pass, with idx 0.
            Dim retValue As Short
            ' Each Case hangs exactly one child under this AND root. That child is itself an AND
            ' or an OR, which decides whether all or any of its conditions must hold.
            newrestriction = Filter.SetKind(Redemption.RestrictionKind.RES_AND)
            ' Only the document branch fills and reads this. Because it starts empty, a failed
            ' read leaves it empty.
            Dim sAuthor As String = ""
            ' Dispatch is on the exact message class string. Classes with a suffix fall through to
            ' Case Else, where only IPM.Document is matched by substring.
            Select Case oItem.MessageClass
                ' Appointments put three leaves under one AND: a subject or duration match, then
                ' the upper and lower bounds of the start window.
                Case "IPM.Appointment"
                    ' Without FL_SUBSTRING the subject must match as a whole string, ignoring
                    ' case. With no subject, an equal Duration is used instead. Both branches
                    ' create newrestriction0, which the start-time window below depends on.
                    If Len(oItem.Subject) <> 0 Then
                        ' In the subject branch the AND child gets the subject match first. The
                        ' start window is appended to the same node after the If.
                        newrestriction0 = newrestriction.add(Redemption.RestrictionKind.RES_AND)
                        newrestriction1 = newrestriction0.add(Redemption.RestrictionKind.RES_CONTENT)
                        ' With FL_IGNORECASE alone, "team meeting" matches "Team Meeting" but not
                        ' "Team Meeting notes", because the whole stored value must be equal.
                        newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                        newrestriction1.ulPropTag = Redemption.MAPITags.PR_SUBJECT
                        ' Each leaf in this method gets its value after its tag.
                        newrestriction1.lpProp = oItem.Subject
                    Else
                        ' A subject of Nothing also has length 0, so an item with no subject at
                        ' all takes this branch too.
                        newrestriction0 = newrestriction. _
                    add(Redemption.RestrictionKind.RES_AND)

                        newrestriction1 = newrestriction0. _
                        add(Redemption.RestrictionKind.RES_PROPERTY)
                        ' RELOP_EQ leaves no tolerance. Unlike the time stamps, the stored
                        ' duration must be exactly equal.
                        newrestriction1.relop = Redemption.PropsRelop.RELOP_EQ
                        ' The value added to the tag from GetIDsFromNames supplies the property
                        ' type. In this method +3 goes with Duration, +31 with every string value
                        ' and +64 with every Date. The offset has to agree with the type of the
                        ' value put into lpProp.
                        newrestriction1.ulPropTag = _
                        oItem.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}", &H8213) + 3
                        ' For example, an untitled appointment with a duration of 30 matches only
                        ' items whose duration is also 30, not 29 or 31.
                        newrestriction1.lpProp = oItem.Duration
                    End If


                    ' prop holds the full tag, the named-property id plus the type offset. It is
                    ' used both to read the value and as the ulPropTag of both bounds, so the read
                    ' and the window always refer to the same property.
                    Dim prop As Long
                    ' The start time is read through Fields using a tag built from this named
                    ' property. The value goes into the window as read; the journal branch
                    ' converts Start to UTC instead.
                    prop = oItem.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}", 33293) + 64
                    Dim ddt As Date
                    ' Fields returns an Object and CType turns it into a Date. If that conversion
                    ' throws, it happens before either bound is added, and the outer Catch leaves
                    ' only the subject or duration leaf in place.
                    ddt = CType(oItem.Fields(prop), Date)

                    ' This upper bound admits candidates whose start is no more than one second
                    ' after this item's.
                    newrestriction1 = newrestriction0. _
                    add(Redemption.RestrictionKind.RES_PROPERTY)
                    ' This makes an inclusive window of one second either side. A start of
                    ' 10:00:00 matches stored values from 09:59:59 to 10:00:01. Every time stamp
                    ' below uses the same ±1 second pattern.
                    newrestriction1.relop = Redemption.PropsRelop.RELOP_LE
                    newrestriction1.ulPropTag = prop
                    ' AddSeconds returns a new Date and leaves ddt unchanged, so both bounds are
                    ' computed from the same value.
                    newrestriction1.lpProp = ddt.AddSeconds(1)

                    ' This lower bound sits under the same AND as the upper bound, so together
                    ' they form a closed window.
                    newrestriction1 = newrestriction0. _
                    add(Redemption.RestrictionKind.RES_PROPERTY)
                    newrestriction1.relop = Redemption.PropsRelop.RELOP_GE
                    newrestriction1.ulPropTag = prop
                    newrestriction1.lpProp = ddt.AddSeconds(-1)
                ' The contact branches below are mutually exclusive, so each contact's child is
                ' built from only one kind of data: names, company, e-mail addresses or phone
                ' numbers.
                Case "IPM.Contact"
                    ' With at least one name, the contact child is an AND. Each name that is
                    ' present gets its own single-child OR, so when both names are set, both must
                    ' match as whole strings, ignoring case. Company, e-mail and phone numbers
                    ' play no part on this path.
                    If Len(oItem.FirstName) <> 0 Or Len(oItem.LastName) <> 0 Then
                        ' This AND is created only after the name test passes, so a contact with
                        ' no names never gets an AND child.
                        newrestriction0 = newrestriction. _
                    add(Redemption.RestrictionKind.RES_AND)
                        ' When a contact has a first name and no last name, only the given name
                        ' must match, and PR_SURNAME is left unconstrained.
                        If Len(oItem.FirstName) <> 0 Then

                            ' An OR with a single child matches exactly what that child matches,
                            ' so this extra level does not widen the result.
                            newrestriction1 = newrestriction0. _
                            add(Redemption.RestrictionKind.RES_OR)
                            ' The content match sits inside the OR, one level below
                            ' newrestriction1, which is why it is held in newrestriction0_2.
                            newrestriction0_2 = newrestriction1. _
                          add(Redemption.RestrictionKind.RES_CONTENT)
                            newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_GIVEN_NAME
                            newrestriction0_2.lpProp = oItem.FirstName
                        End If

                        ' For example, first name X and last name Y give AND(OR(given name = X),
                        ' OR(surname = Y)), each compared as a whole string ignoring case.
                        If Len(oItem.LastName) <> 0 Then

                            ' A separate OR is added for the surname, so given name and surname
                            ' are separate children of the AND, not alternatives within one OR.
                            newrestriction1 = newrestriction0. _
                            add(Redemption.RestrictionKind.RES_OR)
                            newrestriction0_2 = newrestriction1. _
                          add(Redemption.RestrictionKind.RES_CONTENT)
                            newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_SURNAME
                            newrestriction0_2.lpProp = oItem.LastName
                        End If
                    Else
                        ' Company counts only if it contains a non-space character. A contact with
                        ' no names and a blank company falls through to e-mail, and only with no
                        ' e-mail address at all does it reach phone numbers. From here on the
                        ' contact child is an OR, so one matching value is enough.
                        If Len(Replace(oItem.CompanyName, " ", "")) <> 0 Then

                            ' This OR has a single child, the company match. The test strips
                            ' spaces, but lpProp gets CompanyName as read, spaces included, and
                            ' the whole string must match, ignoring case.
                            newrestriction0 = newrestriction. _
                            add(Redemption.RestrictionKind.RES_OR)
                            newrestriction1 = newrestriction0. _
                           add(Redemption.RestrictionKind.RES_CONTENT)
                            newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE

                            newrestriction1.ulPropTag = Redemption.MAPITags.PR_COMPANY_NAME
                            newrestriction1.lpProp = oItem.CompanyName
                        Else
                            ' This OR is created before it is known whether the e-mail or the
                            ' phone path will run, and it is the parent for whichever one does.
                            newrestriction0 = newrestriction. _
                        add(Redemption.RestrictionKind.RES_OR)


                            ' This outer test counts spaces, while the inner test strips them. An
                            ' address made only of spaces therefore enters this branch but adds no
                            ' restriction, and the phone numbers are not tried.
                            If Len(oItem.Email1Address) <> 0 Or Len(oItem.Email2Address) <> 0 Or Len(oItem.Email3Address) <> 0 Then
                                ' Each pass takes one of the three addresses. Every non-blank
                                ' address adds three children, so a contact with all three
                                ' addresses filled gives nine content restrictions under the OR.
                                For DID = 1 To 3
                                    Select Case DID
                                        Case 1
                                            appo = oItem.Email1Address
                                        Case 2
                                            appo = oItem.Email2Address
                                        Case 3
                                            appo = oItem.Email3Address
                                    End Select
                                    ' Each address is matched against three named e-mail
                                    ' properties. An address held in any of the other contact's
                                    ' three slots still matches.
                                    If Len(Replace(appo, " ", "")) <> 0 Then

                                        ' Each of the three matches for an address is a
                                        ' whole-string comparison that ignores case. None of them
                                        ' uses FL_SUBSTRING.
                                        newrestriction1 = newrestriction0. _
                                        add(Redemption.RestrictionKind.RES_CONTENT)
                                        newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                                        newrestriction1.ulPropTag = _
                                        oItem.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}", &H8083) + 31
                                        newrestriction1.lpProp = appo

                                        newrestriction1 = newrestriction0. _
                                        add(Redemption.RestrictionKind.RES_CONTENT)
                                        newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                                        ' The three lookups use different named-property ids in
                                        ' the same property set. Under an OR their order does not
                                        ' affect the result.
                                        newrestriction1.ulPropTag = _
                                        oItem.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}", &H8093) + 31
                                        newrestriction1.lpProp = appo

                                        newrestriction1 = newrestriction0. _
                                        add(Redemption.RestrictionKind.RES_CONTENT)
                                        newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                                        newrestriction1.ulPropTag = _
                                        oItem.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}", &H80A3) + 31
                                        newrestriction1.lpProp = appo
                                    End If
                                Next
                            Else
                                ' DID steps through the nineteen phone fields. A non-blank field
                                ' first adds a case-insensitive substring match against its own
                                ' property, before the variants below are tried against all of
                                ' them.
                                For DID = 1 To 19
                                    ' Each Case reads one phone property and adds a direct match
                                    ' against the tag paired with it.
                                    Select Case DID
                                        Case 1
                                            detail = oItem.AssistantTelephoneNumber


                                            ' FL_SUBSTRING means the raw number only has to appear
                                            ' somewhere inside a candidate's stored value. For
                                            ' example, "555 1234" matches a stored "+1 555 1234".
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                      add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_ASSISTANT_TELEPHONE_NUMBER
                                                newrestriction0_2.lpProp = detail

                                            End If
                                        ' Cases 2 to 19 repeat the pattern of case 1, each with
                                        ' its own property and tag.
                                        Case 2
                                            detail = oItem.BusinessTelephoneNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                 add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_BUSINESS_TELEPHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 3
                                            detail = oItem.Business2TelephoneNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                   add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_BUSINESS2_TELEPHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 4
                                            detail = oItem.BusinessFaxNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                      add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_BUSINESS_FAX_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 5
                                            detail = oItem.CallbackTelephoneNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                        add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_CALLBACK_TELEPHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 6
                                            detail = oItem.CarTelephoneNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                   add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_CAR_TELEPHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 7
                                            detail = oItem.CompanyMainTelephoneNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                    add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_COMPANY_MAIN_PHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 8
                                            detail = oItem.HomeTelephoneNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                    add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_HOME_TELEPHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 9
                                            detail = oItem.Home2TelephoneNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                  add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_HOME2_TELEPHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 10
                                            detail = oItem.HomeFaxNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                  add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_HOME_FAX_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 11
                                            detail = oItem.ISDNNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                   add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_ISDN_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 12
                                            detail = oItem.MobileTelephoneNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                    add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                ' MobileTelephoneNumber is paired with
                                                ' PR_CELLULAR_TELEPHONE_NUMBER, here and in the
                                                ' variant list below.
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_CELLULAR_TELEPHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 13
                                            detail = oItem.OtherTelephoneNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                  add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_OTHER_TELEPHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 14
                                            detail = oItem.OtherFaxNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                    add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_PRIMARY_FAX_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 15
                                            detail = oItem.PagerNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                 add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                ' PagerNumber is paired with
                                                ' PR_BEEPER_TELEPHONE_NUMBER, here and in the
                                                ' variant list below.
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_BEEPER_TELEPHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 16
                                            detail = oItem.PrimaryTelephoneNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                   add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_PRIMARY_TELEPHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 17
                                            detail = oItem.RadioTelephoneNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                  add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_RADIO_TELEPHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If


                                        ' Telex and TTY/TDD numbers are treated exactly like voice
                                        ' numbers, both in the direct match and in every variant
                                        ' below.
                                        Case 18
                                            detail = oItem.TelexNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                     add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_TELEX_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                        Case 19
                                            detail = oItem.TTYTDDTelephoneNumber
                                            If Len(Replace(detail, " ", "")) <> 0 Then
                                                newrestriction0_2 = newrestriction0. _
                                                    add(Redemption.RestrictionKind.RES_CONTENT)
                                                newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_TTYTDD_PHONE_NUMBER
                                                newrestriction0_2.lpProp = detail
                                            End If
                                    End Select
                                    ' Every Case assigns detail, so this tests the number read for
                                    ' the current DID. A blank or spaces-only number adds no
                                    ' variants.
                                    If Len(Replace(detail, " ", "")) <> 0 Then
                                        ' detail is overwritten with GetNumber's result, and
                                        ' retValue is set by the same call. Both feed the variant
                                        ' loops below, so this call has to come first. The
                                        ' per-field match above has already used the raw value.
                                        detail = GetNumber(detail, retValue)
                                        ' Every non-blank phone number is expanded into formatted
                                        ' variants: four separators, each idx from 0 to the
                                        ' retValue GetNumber returned, and each position j from 0
                                        ' to the length of the formatted result, inclusive at both
                                        ' ends. Each variant adds nineteen substring matches to
                                        ' the OR node. With retValue 2 and a 10-character result
                                        ' that is up to 4 × 3 × 11 = 132 variants, or 2,508
                                        ' restrictions, for a single number.
                                        For iSep = 1 To 4
                                            ' With retValue 0 this loop runs once, with idx 0, and
                                            ' the skip rule in the j loop never applies, because
                                            ' it requires a non-zero idx.
                                            For idx = 0 To retValue
                                                ' detailresult depends only on iSep and idx, so it
                                                ' is computed once here and reused for every j.
                                                detailresult = FormatPhoneNumber(detail, iSep, idx)
                                                ' Len of Nothing is 0, so an empty formatted result
                                                ' still gives one j pass, with j equal to 0.
                                                lenResult = Len(detailresult)
                                                ' Both ends are included, so a 10-character
                                                ' detailresult gives j from 0 to 10. When idx is 0
                                                ' that is eleven passes.
                                                For j = 0 To lenResult
                                                    ' When j reaches a non-zero idx, positions idx and
                                                    ' idx + 1 are skipped and j + 2 is used instead;
                                                    ' Next then adds one, so j carries on from idx + 3.
                                                    ' If idx + 2 would reach the end of the formatted
                                                    ' string, the j loop stops there. The skip depends
                                                    ' on changing j before FormatPhoneNumber is called,
                                                    ' so this block has to stay ahead of that call.
                                                    ' Example: idx 4 and length 10 give j values 0, 1,
                                                    ' 2, 3, 6, 7, 8, 9, 10.
                                                    If idx = j And idx <> 0 Then
                                                        ' For example, idx 8 and length 10 give j + 2 = 10,
                                                        ' which reaches the length, so the loop stops at j =
                                                        ' 8. Only j from 0 to 7 produce variants.
                                                        If j + 2 >= lenResult Then
                                                            Exit For
                                                        Else
                                                            ' j becomes idx + 2, and the variant for this pass
                                                            ' is built at that position.
                                                            j = j + 2
                                                        End If
                                                    End If
                                                    ' The second call takes detailresult, not detail,
                                                    ' with j as its third argument, so each appo comes
                                                    ' from the already formatted string.
                                                    appo = FormatPhoneNumber(detailresult, iSep, j)

                                                    ' Each variant is tried against every phone
                                                    ' property, not only the field it came from. A
                                                    ' number filed as mobile on one contact and as
                                                    ' business on another still matches.
                                                    newrestriction0_2 = newrestriction0. _
                                                           add(Redemption.RestrictionKind.RES_CONTENT)
                                                    ' Every variant leaf uses the same fuzzy level as
                                                    ' the direct matches, so a variant only has to
                                                    ' appear inside a candidate's stored number.
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_ASSISTANT_TELEPHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo

                                                    ' The nineteen tags in this block are the ones used
                                                    ' in the direct matches above, in the same order.
                                                    newrestriction0_2 = newrestriction0. _
                                                        add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_BUSINESS_TELEPHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo

                                                    ' Each add returns a new node, so reusing
                                                    ' newrestriction0_2 leaves the previous restriction
                                                    ' in the tree.
                                                    newrestriction0_2 = newrestriction0. _
                                                     add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_BUSINESS2_TELEPHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo


                                                    newrestriction0_2 = newrestriction0. _
                                                      add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_BUSINESS_FAX_NUMBER
                                                    newrestriction0_2.lpProp = appo

                                                    newrestriction0_2 = newrestriction0. _
                                                          add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_CALLBACK_TELEPHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo

                                                    newrestriction0_2 = newrestriction0. _
                                                        add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_CAR_TELEPHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo

                                                    newrestriction0_2 = newrestriction0. _
                                                    add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_COMPANY_MAIN_PHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo

                                                    newrestriction0_2 = newrestriction0. _
                                                    add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_HOME_TELEPHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo

                                                    newrestriction0_2 = newrestriction0. _
                                                  add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_HOME2_TELEPHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo

                                                    newrestriction0_2 = newrestriction0. _
                                                  add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_HOME_FAX_NUMBER
                                                    newrestriction0_2.lpProp = appo
                                                    newrestriction0_2 = newrestriction0. _
                                                   add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_ISDN_NUMBER
                                                    newrestriction0_2.lpProp = appo

                                                    ' A variant reaches other contacts' mobile numbers
                                                    ' through this tag. Dropping a tag from this list
                                                    ' stops variants from reaching that field, although
                                                    ' the direct match above still covers the item's own
                                                    ' field.
                                                    newrestriction0_2 = newrestriction0. _
                                                        add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_CELLULAR_TELEPHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo

                                                    newrestriction0_2 = newrestriction0. _
                                                  add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_OTHER_TELEPHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo
                                                    newrestriction0_2 = newrestriction0. _
                                                  add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_PRIMARY_FAX_NUMBER
                                                    newrestriction0_2.lpProp = appo
                                                    newrestriction0_2 = newrestriction0. _
                                                      add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_BEEPER_TELEPHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo
                                                    newrestriction0_2 = newrestriction0. _
                                                        add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_PRIMARY_TELEPHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo
                                                    newrestriction0_2 = newrestriction0. _
                                                        add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_RADIO_TELEPHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo


                                                    newrestriction0_2 = newrestriction0. _
                                                        add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_TELEX_NUMBER
                                                    newrestriction0_2.lpProp = appo

                                                    newrestriction0_2 = newrestriction0. _
                                                     add(Redemption.RestrictionKind.RES_CONTENT)
                                                    newrestriction0_2.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_SUBSTRING
                                                    newrestriction0_2.ulPropTag = Redemption.MAPITags.PR_TTYTDD_PHONE_NUMBER
                                                    newrestriction0_2.lpProp = appo
                                                    ' found is set only inside the innermost loop. It
                                                    ' stays False when no phone number is non-blank or
                                                    ' when retValue comes back below zero, because then
                                                    ' the idx loop never runs.
                                                    found = True
                                                Next
                                            Next
                                        Next
                                    End If
                                Next
                                ' Filter is passed ByRef, so this replaces the caller's variable.
                                ' The tree built so far, the root AND with its empty OR child, can
                                ' no longer be reached through it.
                                If Not found Then Filter = Nothing
                            End If

                        End If
                    End If
                ' Distribution lists without a subject set Filter to Nothing instead of adding a
                ' child.
                Case "IPM.DistList"
                    ' Distribution lists are matched on subject alone, as a whole string, ignoring
                    ' case.
                    If Len(oItem.Subject) <> 0 Then
                        newrestriction0 = newrestriction. _
                    add(Redemption.RestrictionKind.RES_AND)
                        newrestriction1 = newrestriction0. _
                       add(Redemption.RestrictionKind.RES_CONTENT)
                        newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                        newrestriction1.ulPropTag = Redemption.MAPITags.PR_SUBJECT
                        newrestriction1.lpProp = oItem.Subject
                    Else
                        ' Filter is ByRef, so the caller is left holding Nothing, and the empty
                        ' AND root that SetKind created is dropped with it.
                        Filter = Nothing
                    End If
                ' Journal entries put four leaves under one AND: subject or duration, Type, and
                ' the two bounds of the start window.
                Case "IPM.Activity"

                    ' Journal items match on subject, or on an equal Duration when the subject is
                    ' empty. In both cases they must also match on Type and on a start window.
                    If Len(oItem.Subject) <> 0 Then
                        newrestriction0 = newrestriction. _
                    add(Redemption.RestrictionKind.RES_AND)
                        newrestriction1 = newrestriction0. _
                       add(Redemption.RestrictionKind.RES_CONTENT)
                        newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                        newrestriction1.ulPropTag = Redemption.MAPITags.PR_SUBJECT
                        newrestriction1.lpProp = oItem.Subject
                    Else
                        newrestriction0 = newrestriction. _
                            add(Redemption.RestrictionKind.RES_AND)

                        newrestriction1 = newrestriction0. _
                            add(Redemption.RestrictionKind.RES_PROPERTY)

                        ' The duration must be exactly equal, as for appointments. The named
                        ' property here comes from a different property set than the appointment
                        ' one.
                        newrestriction1.relop = Redemption.PropsRelop.RELOP_EQ
                        newrestriction1.ulPropTag = _
                            oItem.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", 34567) + 3
                        newrestriction1.lpProp = oItem.Duration
                    End If

                    ' The Type leaf is added after the If, so both branches reach it with
                    ' newrestriction0 already set.
                    newrestriction1 = newrestriction0. _
                        add(Redemption.RestrictionKind.RES_PROPERTY)
                    ' Two journal entries with the same subject and start time but different Type
                    ' values are therefore not treated as duplicates.
                    newrestriction1.relop = Redemption.PropsRelop.RELOP_EQ
                    ' Type is compared for equality under a string-typed tag.
                    newrestriction1.ulPropTag = _
                        oItem.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", 34560) + 31

                    newrestriction1.lpProp = oItem.Type
                    ' Both bounds look up the same named-property id. They must refer to one
                    ' property to form a single window.
                    newrestriction1 = newrestriction0. _
                        add(Redemption.RestrictionKind.RES_PROPERTY)
                    newrestriction1.relop = Redemption.PropsRelop.RELOP_LE
                    newrestriction1.ulPropTag = _
                        oItem.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", 34566) + 64

                    ' Start is converted to UTC before the one-second window on each side is
                    ' built.
                    dt = oItem.Start
                    ' ToUniversalTime treats a Date of Local or Unspecified kind as local time and
                    ' leaves one of Utc kind unchanged. For example, at UTC+2 a Start of 14:30:00
                    ' gives an upper bound of 12:30:01 and a lower bound of 12:29:59.
                    newrestriction1.lpProp = DateAdd(DateInterval.Second, 1, dt.ToUniversalTime)
                    newrestriction1 = newrestriction0. _
                        add(Redemption.RestrictionKind.RES_PROPERTY)
                    newrestriction1.relop = Redemption.PropsRelop.RELOP_GE
                    newrestriction1.ulPropTag = _
                        oItem.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", 34566) + 64
                    newrestriction1.lpProp = DateAdd(DateInterval.Second, -1, dt.ToUniversalTime)
                ' The subject leaf is added before the folder test, so every mail filter contains
                ' it, including one left partly built by a later exception.
                Case "IPM.Mail", "IPM.Note"
                    newrestriction0 = newrestriction. _
                    add(Redemption.RestrictionKind.RES_AND)
                    newrestriction1 = newrestriction0. _
                       add(Redemption.RestrictionKind.RES_CONTENT)
                    ' FL_IGNORENONSPACE is added to the subject match for mail, posts, tasks and
                    ' documents. Unlike appointments, the subject is added here without a length
                    ' check.
                    newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_IGNORENONSPACE
                    ' FL_IGNORENONSPACE makes the comparison ignore non-spacing characters, such
                    ' as accents, as well as case.
                    newrestriction1.ulPropTag = Redemption.MAPITags.PR_SUBJECT
                    newrestriction1.lpProp = oItem.Subject
                    ' Membership of Sent Items is decided by comparing the parent folder's EntryID
                    ' with the session's default Sent Items folder. Mail there matches on To and
                    ' CC display strings and delivery time. Any other mail, including sent mail
                    ' moved to another folder, matches on sender address and a submit or delivery
                    ' time.
                    If FTDuplicatesManager.RDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail).EntryID = _
                     oItem.Parent.EntryID Then
                        ' To and CC are each added only when non-empty, so an empty CC places no
                        ' constraint on the match.
                        If Len(oItem.To) <> 0 Then
                            ' PR_DISPLAY_TO holds all recipients' display names as one string. The
                            ' whole To text must match, ignoring case, so the same recipients in a
                            ' different order do not match.
                            newrestriction1 = newrestriction0. _
                                      add(Redemption.RestrictionKind.RES_CONTENT)
                            newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            newrestriction1.ulPropTag = Redemption.MAPITags.PR_DISPLAY_TO
                            newrestriction1.lpProp = oItem.To
                        End If
                        ' CC follows the same whole-string rule as To.
                        If Len(oItem.CC) <> 0 Then
                            newrestriction1 = newrestriction0. _
                                      add(Redemption.RestrictionKind.RES_CONTENT)
                            newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            newrestriction1.ulPropTag = Redemption.MAPITags.PR_DISPLAY_CC
                            newrestriction1.lpProp = oItem.CC
                        End If
                        ' Mail in Sent Items is windowed on delivery time taken from ReceivedTime,
                        ' not on submit time.
                        newrestriction1 = newrestriction0. _
                        add(Redemption.RestrictionKind.RES_PROPERTY)
                        newrestriction1.relop = Redemption.PropsRelop.RELOP_LE
                        newrestriction1.ulPropTag = Redemption.MAPITags.PR_MESSAGE_DELIVERY_TIME
                        ' CType converts the result of the late-bound ToUniversalTime call to a
                        ' Date before DateAdd uses it.
                        newrestriction1.lpProp = _
                             DateAdd(DateInterval.Second, 1, CType(oItem.ReceivedTime.ToUniversalTime, Date))

                        newrestriction1 = newrestriction0. _
                        add(Redemption.RestrictionKind.RES_PROPERTY)
                        newrestriction1.relop = Redemption.PropsRelop.RELOP_GE
                        newrestriction1.ulPropTag = Redemption.MAPITags.PR_MESSAGE_DELIVERY_TIME
                        newrestriction1.lpProp = _
                            DateAdd(DateInterval.Second, -1, CType(oItem.ReceivedTime.ToUniversalTime, Date))
                    Else
                        ' The sender address is added only when non-empty; the time window is
                        ' added in either case.
                        If Len(oItem.SenderEmailAddress) <> 0 Then
                            ' The whole-string comparison means the address must match exactly
                            ' apart from case.
                            newrestriction1 = newrestriction0. _
                                      add(Redemption.RestrictionKind.RES_CONTENT)
                            newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            newrestriction1.ulPropTag = Redemption.MAPITags.PR_SENDER_EMAIL_ADDRESS
                            newrestriction1.lpProp = oItem.SenderEmailAddress
                        End If
                        ' Sent chooses the time stamp used: submit time from SentOn for sent
                        ' items, and delivery time from ReceivedTime otherwise.
                        If oItem.Sent Then
                            ' For example, a SentOn of 09:15:30 at UTC+1 gives a submit-time
                            ' window from 08:15:29 to 08:15:31 UTC.
                            newrestriction1 = newrestriction0. _
                             add(Redemption.RestrictionKind.RES_PROPERTY)
                            newrestriction1.relop = Redemption.PropsRelop.RELOP_LE
                            newrestriction1.ulPropTag = Redemption.MAPITags.PR_CLIENT_SUBMIT_TIME
                            newrestriction1.lpProp = _
                       DateAdd(DateInterval.Second, 1, CType(oItem.SentOn.ToUniversalTime, Date))

                            newrestriction1 = newrestriction0. _
                         add(Redemption.RestrictionKind.RES_PROPERTY)
                            newrestriction1.relop = Redemption.PropsRelop.RELOP_GE
                            newrestriction1.ulPropTag = Redemption.MAPITags.PR_CLIENT_SUBMIT_TIME
                            newrestriction1.lpProp = _
                                DateAdd(DateInterval.Second, -1, CType(oItem.SentOn.ToUniversalTime, Date))

                        Else
                            ' This keeps the shape of the Sent Items branch, with the sender
                            ' address in place of To and CC.
                            newrestriction1 = newrestriction0. _
                              add(Redemption.RestrictionKind.RES_PROPERTY)
                            newrestriction1.relop = Redemption.PropsRelop.RELOP_LE
                            newrestriction1.ulPropTag = Redemption.MAPITags.PR_MESSAGE_DELIVERY_TIME
                            newrestriction1.lpProp = _
                    DateAdd(DateInterval.Second, 1, CType(oItem.ReceivedTime.ToUniversalTime, Date))
                            newrestriction1 = newrestriction0. _
                            add(Redemption.RestrictionKind.RES_PROPERTY)
                            newrestriction1.relop = Redemption.PropsRelop.RELOP_GE
                            newrestriction1.ulPropTag = Redemption.MAPITags.PR_MESSAGE_DELIVERY_TIME
                            newrestriction1.lpProp = _
                    DateAdd(DateInterval.Second, -1, CType(oItem.ReceivedTime.ToUniversalTime(), Date))
                        End If
                    End If

                ' Sticky notes are matched on subject alone, like distribution lists. Without a
                ' subject the caller's Filter becomes Nothing.
                Case "IPM.StickyNote"
                    If Len(oItem.Subject) <> 0 Then
                        newrestriction0 = newrestriction. _
                    add(Redemption.RestrictionKind.RES_AND)
                        newrestriction1 = newrestriction0. _
                       add(Redemption.RestrictionKind.RES_CONTENT)
                        ' This is a whole-string subject match that ignores case, without
                        ' FL_IGNORENONSPACE.
                        newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                        newrestriction1.ulPropTag = Redemption.MAPITags.PR_SUBJECT
                        newrestriction1.lpProp = oItem.Subject
                    Else
                        Filter = Nothing
                    End If
                ' Posts put four leaves under one AND: subject, sender address, and the two bounds
                ' of the delivery-time window.
                Case "IPM.Post"


                    newrestriction0 = newrestriction. _
                    add(Redemption.RestrictionKind.RES_AND)
                    newrestriction1 = newrestriction0. _
                       add(Redemption.RestrictionKind.RES_CONTENT)
                    newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_IGNORENONSPACE
                    newrestriction1.ulPropTag = Redemption.MAPITags.PR_SUBJECT
                    newrestriction1.lpProp = oItem.Subject
                    newrestriction1 = newrestriction0. _
                       add(Redemption.RestrictionKind.RES_CONTENT)
                    ' The sender address here also uses FL_IGNORENONSPACE, unlike the sender match
                    ' for mail.
                    newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_IGNORENONSPACE
                    newrestriction1.ulPropTag = Redemption.MAPITags.PR_SENDER_EMAIL_ADDRESS
                    newrestriction1.lpProp = oItem.SenderEmailAddress
                    ' The window is built from ReceivedTime and tested against
                    ' PR_MESSAGE_DELIVERY_TIME. Subject and sender address are added even when empty.
                    newrestriction1 = newrestriction0. _
                        add(Redemption.RestrictionKind.RES_PROPERTY)
                    newrestriction1.relop = Redemption.PropsRelop.RELOP_LE
                    ' This branch never reads Sent or SentOn, so every post is windowed on
                    ' delivery time.
                    newrestriction1.ulPropTag = Redemption.MAPITags.PR_MESSAGE_DELIVERY_TIME
                    newrestriction1.lpProp = _
                    DateAdd(DateInterval.Second, 1, CType(oItem.ReceivedTime.ToUniversalTime(), Date))
                    newrestriction1 = newrestriction0. _
                        add(Redemption.RestrictionKind.RES_PROPERTY)
                    newrestriction1.relop = Redemption.PropsRelop.RELOP_GE
                    newrestriction1.ulPropTag = Redemption.MAPITags.PR_MESSAGE_DELIVERY_TIME
                    newrestriction1.lpProp = _
                        DateAdd(DateInterval.Second, -1, CType(oItem.ReceivedTime.ToUniversalTime, Date))

                ' Tasks always get the subject leaf, then for each of the two date fields either
                ' two window bounds or one NOT EXIST test.
                Case "IPM.Task"
                    newrestriction0 = newrestriction. _
                    add(Redemption.RestrictionKind.RES_AND)
                    newrestriction1 = newrestriction0. _
                       add(Redemption.RestrictionKind.RES_CONTENT)
                    newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or Redemption.ContentFuzzyLevel.FL_IGNORENONSPACE
                    newrestriction1.ulPropTag = Redemption.MAPITags.PR_SUBJECT
                    newrestriction1.lpProp = oItem.Subject

                    ' Any failure while reading or adding the task date fields is swallowed. The
                    ' subject match stays, along with any date restrictions added before the
                    ' failure.
                    Try
                        ' A task with a value in this date field must have a duplicate whose value
                        ' falls within one second of it. A task without a value requires the
                        ' property to be absent (NOT EXIST), so a dated task never matches an
                        ' undated one. The value is used as stored, without conversion to UTC.
                        If Len(oItem.Fields(oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8104) + 64)) <> 0 Then
                            ' The tag is rebuilt by a fresh GetIDsFromNames call each time it is
                            ' needed. Each call must return the same id so that the read, both
                            ' bounds and the EXIST test all refer to one property.
                            dt = CDate(oItem.Fields(oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8104) + 64))
                            newrestriction1 = newrestriction0. _
                                    add(Redemption.RestrictionKind.RES_PROPERTY)
                            ' For example, a stored value of 18:00:00 gives a window from 17:59:59
                            ' to 18:00:01.
                            newrestriction1.relop = Redemption.PropsRelop.RELOP_LE
                            newrestriction1.ulPropTag = _
                                    oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8104) + 64
                            newrestriction1.lpProp = DateAdd(DateInterval.Second, 1, dt)
                            newrestriction1 = newrestriction0. _
                                       add(Redemption.RestrictionKind.RES_PROPERTY)
                            newrestriction1.relop = Redemption.PropsRelop.RELOP_GE
                            newrestriction1.ulPropTag = _
                                    oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8104) + 64
                            newrestriction1.lpProp = DateAdd(DateInterval.Second, -1, dt)
                        Else
                            ' SetKind on the NOT returns its inner node, here of kind EXIST, and
                            ' that node's tag is set next.
                            newrestriction1 = newrestriction0. _
                                     add(Redemption.RestrictionKind.RES_NOT)
                            newrestriction0_2 = newrestriction1.SetKind(Redemption.RestrictionKind.RES_EXIST)
                            ' This is the same tag as the value test above, so absence is checked
                            ' on the very property that had no value.
                            newrestriction0_2.ulPropTag = _
                                             oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8104) + 64
                        End If

                        ' The second date field follows the same rule: a window when a value is
                        ' present, NOT EXIST when it is not.
                        If Len(oItem.Fields(oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8105) + 64)) <> 0 Then
                            dt = CDate(oItem.Fields(oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8105) + 64))
                            newrestriction1 = newrestriction0. _
                                  add(Redemption.RestrictionKind.RES_PROPERTY)
                            newrestriction1.relop = Redemption.PropsRelop.RELOP_LE
                            newrestriction1.ulPropTag = _
                                    oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8105) + 64
                            newrestriction1.lpProp = DateAdd(DateInterval.Second, 1, dt)
                            newrestriction1 = newrestriction0. _
                                       add(Redemption.RestrictionKind.RES_PROPERTY)
                            newrestriction1.relop = Redemption.PropsRelop.RELOP_GE
                            newrestriction1.ulPropTag = _
                                    oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8105) + 64
                            newrestriction1.lpProp = DateAdd(DateInterval.Second, -1, dt)
                        Else
                            newrestriction1 = newrestriction0. _
                                 add(Redemption.RestrictionKind.RES_NOT)
                            ' When both fields are empty, both NOT EXIST tests are added, so such
                            ' a task matches only tasks that lack both properties.
                            newrestriction0_2 = newrestriction1.SetKind(Redemption.RestrictionKind.RES_EXIST)
                            newrestriction0_2.ulPropTag = _
                                    oItem.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", &H8105) + 64
                        End If
                    Catch
                    End Try



                ' Case Else has three outcomes: any class containing IPM.Document; any other class
                ' with a subject; and any other class without one, which sets Filter to Nothing.
                Case Else
                    ' InStr returns a position, so any class containing IPM.Document, with or
                    ' without a suffix, takes this path.
                    If InStr(oItem.MessageClass, "IPM.Document") Then
                        newrestriction0 = newrestriction. _
                            add(Redemption.RestrictionKind.RES_AND)
                        newrestriction1 = newrestriction0. _
                           add(Redemption.RestrictionKind.RES_CONTENT)
                        newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE Or _
                                Redemption.ContentFuzzyLevel.FL_IGNORENONSPACE
                        newrestriction1.ulPropTag = Redemption.MAPITags.PR_SUBJECT
                        ' The subject match here uses FL_IGNORENONSPACE, as mail does. The generic
                        ' branch below does not.
                        newrestriction1.lpProp = oItem.Subject
                        ' If reading Author throws, the empty Catch leaves sAuthor empty, and the
                        ' NOT EXIST branch below is taken.
                        Try
                            ' Author is found by string name rather than numeric id and read with
                            ' the string type offset, so the value read is text.
                            sAuthor = _
                                oItem.Fields( _
                                    oItem.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "Author") + 31)
                        Catch
                        End Try

                        ' If an author is present, the duplicate must have the same author,
                        ' ignoring case. If none is present, the duplicate must have no Author
                        ' property.
                        If Len(sAuthor) <> 0 Then
                            ' The author tag is looked up again by the same name, so it refers to
                            ' the property just read.
                            newrestriction1 = newrestriction0. _
                                add(Redemption.RestrictionKind.RES_CONTENT)
                            newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                            newrestriction1.ulPropTag = _
                                oItem.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "Author") + 31
                            newrestriction1.lpProp = sAuthor
                        Else
                            ' A document whose Author exists but is empty also comes here, so its
                            ' duplicate must have no Author property at all.
                            newrestriction1 = newrestriction0. _
                                add(Redemption.RestrictionKind.RES_NOT)
                            newrestriction0_2 = newrestriction1.SetKind(Redemption.RestrictionKind.RES_EXIST)
                            ' The NOT EXIST test uses the same name-based tag as the read.
                            newrestriction0_2.ulPropTag = _
                                oItem.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "Author") + 31
                        End If

                        ' Documents also require delivery time within one second either side of
                        ' ReceivedTime, converted to UTC.
                        newrestriction1 = newrestriction0. _
                            add(Redemption.RestrictionKind.RES_PROPERTY)
                        newrestriction1.relop = Redemption.PropsRelop.RELOP_LE
                        newrestriction1.ulPropTag = Redemption.MAPITags.PR_MESSAGE_DELIVERY_TIME
                        ' Because documents also require this window, two copies with the same
                        ' subject and author but different delivery times are not treated as
                        ' duplicates.
                        newrestriction1.lpProp = _
                            DateAdd(DateInterval.Second, 1, CType(oItem.ReceivedTime.ToUniversalTime(), Date))
                        newrestriction1 = newrestriction0. _
                            add(Redemption.RestrictionKind.RES_PROPERTY)
                        newrestriction1.relop = Redemption.PropsRelop.RELOP_GE
                        newrestriction1.ulPropTag = Redemption.MAPITags.PR_MESSAGE_DELIVERY_TIME
                        newrestriction1.lpProp = _
                            DateAdd(DateInterval.Second, -1, CType(oItem.ReceivedTime.ToUniversalTime(), Date))
                    ElseIf Len(oItem.Subject) <> 0 Then
                        ' Any other class with a subject, including one that only extends a class
                        ' matched above, falls back to a single subject match.
                        newrestriction0 = newrestriction. _
                        add(Redemption.RestrictionKind.RES_AND)

                        newrestriction1 = newrestriction0. _
                           add(Redemption.RestrictionKind.RES_CONTENT)
                        ' Only FL_IGNORECASE is set here, so non-spacing characters such as
                        ' accents must match, unlike in the document branch.
                        newrestriction1.ulFuzzyLevel = Redemption.ContentFuzzyLevel.FL_IGNORECASE
                        newrestriction1.ulPropTag = Redemption.MAPITags.PR_SUBJECT
                        newrestriction1.lpProp = oItem.Subject
                    Else
                        ' An untitled item of any other class leaves the caller with Filter set to
                        ' Nothing.
                        Filter = Nothing
                    End If
            End Select
        Catch ex As Exception
            ' Logging is the only handling here. Restrictions added before the failure stay in
            ' Filter, so a caller can receive a partly built filter.
            FTErrorLogger.Log(ex)
        End Try
    End Sub

End Class
