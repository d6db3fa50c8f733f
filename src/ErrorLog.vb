''' <summary>
''' The error log of the library's classes. Each call adds one line: date and time, the source
''' where one is given, and the message. The log is clUposObjectsErrorLog.txt in the folder that
''' ErrorPath names, or in the temporary folder when ErrorPath is Nothing or empty.
''' </summary>
Public Module ErrorLogging
    Private ReadOnly LogLock As New Object

    Public Sub ErrorLog(ByVal ex As Exception, Optional ByVal Source As String = Nothing, Optional ByVal ErrorPath As String = Nothing)
        If String.IsNullOrEmpty(Source) Then
            ErrorLog(ex.Message, ErrorPath)
        Else
            ErrorLog(Source & ": " & ex.Message, ErrorPath)
        End If
    End Sub

    Public Sub ErrorLog(ByVal Message As String, ByVal ErrorPath As String)
        If String.IsNullOrEmpty(ErrorPath) Then ErrorPath = IO.Path.GetTempPath()
        Try
            SyncLock LogLock
                IO.File.AppendAllText(IO.Path.Combine(ErrorPath, "clUposObjectsErrorLog.txt"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Message & Environment.NewLine)
            End SyncLock
        Catch ex As Exception
            ' The callers log from their Catch blocks and go on, so a log that cannot be written
            ' is passed over.
        End Try
    End Sub
End Module
