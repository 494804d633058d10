''' <summary>
''' Appends each caught exception to ErrorLog.txt beside the running program.
''' </summary>
Public Class clsErrorLog

    Private Shared ReadOnly Property LogPath() As String
        Get
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt")
        End Get
    End Property

    Public Sub errLog(ByVal ex As Exception, Optional ByVal psTag As String = "")
        SyncLock GetType(clsErrorLog)
            IO.File.AppendAllText(LogPath, Now.ToString("yyyy/MM/dd HH:mm:ss") & " [" & psTag & "] " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & vbCrLf)
        End SyncLock
    End Sub

End Class
