' Appends one line per call to the daily log file under the PathErrorLog setting. Logging never
' throws to its caller.
Namespace Global.CommonLib

    Public Class clsWriteErrorLog

        ''' <summary>
        ''' A single lock for the process serializes appends from concurrent threads so lines do not
        ''' interleave.
        ''' </summary>
        Private Shared ReadOnly objLock As New Object

        Public Shared Sub WriteLogFilethrd(ByVal strLocation As String, ByVal strStackTrace As String, ByVal strErrNumber As String, Optional ByVal strMessage As String = "", Optional ByVal strDetail1 As String = "", Optional ByVal strDetail2 As String = "", Optional ByVal strDetail3 As String = "")
            Try
                Dim strFolder As String = IO.Path.Combine(AppContext.BaseDirectory, Configuration.ConfigurationManager.AppSettings("PathErrorLog"))
                ' Carriage returns and line feeds, including those in stack traces, become spaces.
                ' Each call therefore stays one tab-separated line.
                Dim strLine As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & String.Join(vbTab, {strLocation, strErrNumber, strMessage, strStackTrace, strDetail1, strDetail2, strDetail3}).Replace(vbCr, " ").Replace(vbLf, " ")
                SyncLock objLock
                    IO.Directory.CreateDirectory(strFolder)
                    ' The file name takes the current day in yyyyMMdd form at each write. Writes
                    ' after midnight go to a new file.
                    IO.File.AppendAllText(IO.Path.Combine(strFolder, "ErrorLog_" & Date.Now.ToString("yyyyMMdd") & ".txt"), strLine & Environment.NewLine)
                End SyncLock
            Catch
            End Try
        End Sub

    End Class

End Namespace
