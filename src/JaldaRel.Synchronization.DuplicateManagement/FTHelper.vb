Imports System.Runtime.InteropServices

Friend Class FTHelper

    ''' <summary>
    ''' GetLocaleInfoA is the ANSI variant, so String arguments are marshaled as ANSI buffers.
    ''' </summary>
    Private Declare Function GetThreadLocale Lib "KERNEL32" () _
    As Integer
    ' Windows constants: locale values, codepages, and languages.
    Private Const LOCALE_SLIST As Short = &HC
    '// list-item separator
    ' Windows function: get locale information.
    Private Declare Function GetLocaleInfo Lib "KERNEL32" _
   Alias "GetLocaleInfoA" (ByVal Locale As Integer, _
       ByVal LCType As Integer, ByVal lpLCData As String, _
       ByVal cchData As Integer) As Integer

    Public Shared Function CreateGUID() As String
        Dim sb As New Text.StringBuilder
        sb.Append("{")
        ' The default format has no braces, so they are added, e.g.
        ' "{xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx}", 38 characters.
        sb.Append(Guid.NewGuid.ToString)
        sb.Append("}")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Falls back to ";" when the lookup yields an empty result or throws.
    ''' </summary>
    Public Shared Function GetListSep() As String
        Try
            '// setup variables
            Dim sListSep As String = ""
            Dim nLocale As Short = GetThreadLocale()
            Dim nRet As Short
            Dim nSize As Integer
            '// attempt to access the locale property
            nRet = GetLocaleInfo(nLocale, LOCALE_SLIST, _
            sListSep, nSize)
            '// if access failed, try again with real buffer size
            If nRet <> 0 Then
                '// nSize now includes the null terminating
                '// character. We dont want to expose this character
                '// to the user so we decrement nSize to remove the
                '// null terminating character from the buffer
                '// size.
                nSize = nRet
                ' The buffer is filled with spaces to the reported size, which counts the
                ' terminating null, before the second call writes into it.
                sListSep = Space(nSize)
                nRet = GetLocaleInfo(nLocale, LOCALE_SLIST, _
                sListSep, nSize)
            End If
            '// was it successful?
            Dim sList As String = Left$(sListSep, nSize - 1)
            If Len(sList) Then
                Return sList
            Else
                Return ";"
            End If
        Catch ex As Exception
            FTErrorLogger.Log(ex)
            Return ";"
        End Try
    End Function
End Class
