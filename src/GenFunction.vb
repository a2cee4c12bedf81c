Namespace Cylaza
    Public Class GenFunction

        ' Appends the message and the exception to ErrorLog.txt under the application root.
        Public Sub AddToLogFile(ByVal Message As String, ByVal Ex As Exception, ByVal UserCode As String, ByVal PageName As String)
            Dim LogPath As String = Path.Combine(System.Web.HttpRuntime.AppDomainAppPath, "ErrorLog.txt")
            ' Each entry is one line with the local timestamp, user, page and message, followed by
            ' Ex.ToString with its stack trace. AppendAllText creates the file when it is missing.
            File.AppendAllText(LogPath, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & UserCode & " " & PageName & " " & Message & Environment.NewLine & Ex.ToString & Environment.NewLine)
        End Sub

        Public Function GetDateString(ByVal Value As Object, ByVal DateFormat As String) As String
            ' With the invariant culture, "dd/MM/yyyy hh:mm tt" gives "10/03/2026 09:00 AM" on any
            ' server.
            Return CDate(Value).ToString(DateFormat, CultureInfo.InvariantCulture)
        End Function

        Public Function ConvertToDate(ByVal Text As String, ByRef Result As DateTime, ByVal DateFormat As String) As Boolean
            ' Text must match DateFormat exactly, with no surrounding whitespace; on failure the
            ' function returns False and Result becomes DateTime.MinValue.
            Return DateTime.TryParseExact(Text, DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, Result)
        End Function

    End Class
End Namespace
