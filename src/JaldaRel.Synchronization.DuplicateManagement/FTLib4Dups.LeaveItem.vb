' Provides helpers for duplicate handling. Two of them prepare phone-number text. The other two
' delete either a newly received item or its found duplicate, either by comparing modification
' times or by a fixed choice, and return a user-selection code. Both deleting functions return 0
' when the received item is Nothing or the list is empty. They stop after the first deletion that
' succeeds.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports ADODB
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports Redemption
Imports EDNS = JaldaRel.Synchronization.ExtendedData.DefaultNamingScheme

Partial Friend Class FTLib4Dups

    ''' <summary>
    ''' The iCount argument is overwritten with the string's length, so any value passed in has no
    ''' effect. If an error reaches PROC_ERR, the function returns Nothing.
    ''' </summary>
    Private Function GetNumber(ByVal sNumber As String, Optional ByVal iCount As Short = 0) As String
        On Error GoTo PROC_ERR
        Dim iResult As Short = -1
        Dim sResult As String = ""
        iCount = Len(sNumber)
        For i As Short = 1 To iCount
            On Error Resume Next
            If Convert.ToInt32(Mid(sNumber, i, 1)) < 0 And Convert.ToInt32(Mid(sNumber, i, 1)) > 10 Then
                iResult = -1
            Else
                iResult = Convert.ToInt32(Mid(sNumber, i, 1))
                sResult &= iResult
            End If
        Next
        On Error GoTo PROC_ERR
        ' The test uses the input length, not the number of digits collected. When the input is
        ' longer than 7 characters, only the last 7 collected characters are kept; for example,
        ' "0123456789" gives "3456789".
        If iCount > 7 Then
            sResult = Right(sResult, 7)
            iCount = 7
        End If
        Return sResult

PROC_ERR:
    End Function

    ''' <summary>
    ''' Inserts one separator before the 1-based position index. iSep 1 is a space, 2 a hyphen, 3 a
    ''' period and 4 a closing parenthesis; any other value returns the text unchanged. Example:
    ''' "5551234" with iSep 2 and index 4 gives "555-1234".
    ''' </summary>
    Private Function FormatPhoneNumber(ByVal sNumber As String, ByVal iSep As Short, ByVal index As Short) As String
        Try
            ' An index past the end makes Mid return an empty string, so the separator is
            ' appended. A negative index makes Left throw, and the Catch then logs the error and
            ' returns the original text.
            If Len(sNumber) = 0 Or index = 0 Then
                Return sNumber
            End If
            Dim sPhoneNumber As String
            Select Case iSep
                Case 1
                    If index = 1 Then
                        sPhoneNumber = " " & sNumber
                    Else
                        sPhoneNumber = Left(sNumber, index - 1) & " " & Mid(sNumber, index)
                    End If
                Case 2
                    If index = 1 Then
                        sPhoneNumber = "-" & sNumber
                    Else
                        sPhoneNumber = Left(sNumber, index - 1) & "-" & Mid(sNumber, index)
                    End If
                Case 3
                    If index = 1 Then
                        sPhoneNumber = "." & sNumber
                    Else
                        sPhoneNumber = Left(sNumber, index - 1) & "." & Mid(sNumber, index)
                    End If
                Case 4
                    If index = 1 Then
                        sPhoneNumber = ")" & sNumber
                    Else
                        sPhoneNumber = Left(sNumber, index - 1) & ")" & Mid(sNumber, index)
                    End If
                Case Else
                    sPhoneNumber = sNumber
            End Select
            Return sPhoneNumber
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return sNumber
        End Try
    End Function

    Private Function LeaveItemByDate(ByVal ReceivedItem As RDOMail,
                                     ByVal foundItemsList As List(Of RDOMail),
                                     Optional ByVal bLeaveOlder As Boolean = False,
                                     Optional ByVal sIdentificator As String = "") As Short
        Try
            ' Or does not short-circuit, so foundItemsList.Count is evaluated even when
            ' ReceivedItem is Nothing. If the list is Nothing, the outer Catch logs the error and
            ' 0 is returned.
            If ReceivedItem Is Nothing Or foundItemsList.Count = 0 Then
                Exit Function
            End If

            ' Only the first item whose comparison and delete succeed is used, because both
            ' branches return. A failure is swallowed and the loop tries the next item, and
            ' Conflict is reached only if every attempt fails.
            For Each itm As RDOMail In foundItemsList
                Try
                    If bLeaveOlder Then
                        ' When the times are equal, the found item is deleted in both modes,
                        ' because the comparisons are strict.
                        If ReceivedItem.LastModificationTime > itm.LastModificationTime Then
                            DirectCast(ReceivedItem, IRDOMail).Delete()
                        Else
                            DirectCast(itm, IRDOMail).Delete()
                        End If
                        Return FTDuplicatesManager.eUsrSelection.usrLeaveOlderItem
                    Else
                        If ReceivedItem.LastModificationTime < itm.LastModificationTime Then
                            DirectCast(ReceivedItem, IRDOMail).Delete()
                        Else
                            DirectCast(itm, IRDOMail).Delete()
                        End If
                        Return FTDuplicatesManager.eUsrSelection.usrLeaveNewerItem
                    End If
                Catch
                End Try
            Next

            Return Conflict(ReceivedItem, foundItemsList, sIdentificator)

        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the supplied getter and turns any exception into an empty string.
    ''' </summary>
    Private Function SafeString(ByVal f As Func(Of System.String)) As String
        Try
            Return f()
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Leave item without duplicates.
    ''' </summary>
    ''' <param name="ReceivedItem">Item to check.</param>
    ''' <param name="foundItemsList">List of found duplicates.</param>
    ''' <param name="bLeaveExisting">If True leave existing. If False leave the item.</param>
    ''' <param name="sIdentificator">The indetificator string.</param>
    ''' <returns>System.Int16</returns>
    Private Function LeaveItem(ByVal ReceivedItem As RDOMail,
                               ByVal foundItemsList As List(Of RDOMail),
                               Optional ByVal bLeaveExisting As Boolean = False,
                               Optional ByVal sIdentificator As String = "") As Short
        Try
            If ReceivedItem Is Nothing Or foundItemsList.Count = 0 Then
                Exit Function
            End If
            If bLeaveExisting Then
                For Each DupItem As RDOMail In foundItemsList
                    Try
                        ' 3 is returned after the first found item; a failed delete is logged
                        ' and returns 0.
                        DirectCast(ReceivedItem, IRDOMail).Delete()
                    Catch ex As Exception
                        FTErrorLogger.Log(ex)
                        Return 0
                    End Try
                    Return FTDuplicatesManager.eUsrSelection.usrLeaveExistingItem
                Next
            Else
                ' A failed delete here is not caught inside the loop. It goes to the outer Catch,
                ' which logs it and returns 0.
                For Each DupItem As IRDOMail In foundItemsList
                    DupItem.Delete()
                    Return FTDuplicatesManager.eUsrSelection.usrLeaveReceivedItem
                Next
            End If


            Return Conflict(ReceivedItem, foundItemsList, sIdentificator)
        Catch ex As Exception
            FTErrorLogger.Log(ex)
        End Try
    End Function

End Class
