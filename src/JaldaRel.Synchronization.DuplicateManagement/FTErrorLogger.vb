''' <summary>
''' Appends exception details and info messages to files in the directory given as LogPath at LogOn.
''' Exceptions are written only when SaveDebugInfo is set, while LogInfo always writes. The file
''' name is appended directly to PersonalDir, so the path needs a trailing separator. A failed write
''' is printed to the console, not thrown.
''' </summary>
Friend Class FTErrorLogger
    Public Shared Property SaveDebugInfo As Boolean
    Public Shared Sub Log(ByVal ex As Exception)
        If SaveDebugInfo Then
            LogMerge(ex)
        End If
    End Sub

    Private Shared Sub LogMerge(ByVal ex As Exception)
        Try
            Dim errStr As New Text.StringBuilder(FTDuplicatesManager.PersonalDir)
            ' If LogOn has not run or the directory is missing, the entry is dropped without
            ' notice.
            If Not IO.Directory.Exists(errStr.ToString) Then Exit Sub
            errStr.Append("Lib4Dups.err")

            Using sw As New System.IO.StreamWriter(errStr.ToString, True)
                sw.WriteLine(ex.Message & Environment.NewLine & ex.StackTrace)
            End Using
        Catch exp As Exception
            Console.WriteLine(exp.Message & Environment.NewLine & exp.StackTrace)
        End Try
    End Sub
    Public Shared Sub LogInfo(Message As String)
        Try
            Dim errStr As New Text.StringBuilder(FTDuplicatesManager.PersonalDir)
            If Not IO.Directory.Exists(errStr.ToString) Then Exit Sub
            errStr.Append("Lib4Dups.log")
            Using sw As New System.IO.StreamWriter(errStr.ToString, True)
                sw.WriteLine(Message)
            End Using
        Catch exp As Exception
            Console.WriteLine(exp.Message & Environment.NewLine & exp.StackTrace)
        End Try
    End Sub
End Class
