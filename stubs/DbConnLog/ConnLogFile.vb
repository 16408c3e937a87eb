' Stand-in for the maker's DbConnLog library, which no registry serves: only the member that
' POSMySQL calls. Each line is appended, with its date and time, to DbConnLog.txt in the
' application's base folder.
Namespace DbConnLog
    Public Class ConnLogFile
        Public Shared Sub WriteLogInfo(ByVal Info As String)
            System.IO.File.AppendAllText(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DbConnLog.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Info & Environment.NewLine)
        End Sub
    End Class
End Namespace
