Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.UI

Namespace Cylaza.Mediware.CAS.Core
    ' Common helpers of the pages: dates, client scripts and the error log.
    Public Class GenFunction

        Public Function ConvertToDate(ByVal strDate As String, ByRef dtDate As Date, ByVal strFormat As String) As Boolean
            ' The string must match strFormat exactly in the invariant culture. With dd/MM/yyyy,
            ' 31/02/2026 returns False and sets dtDate to Date.MinValue.
            Return Date.TryParseExact(strDate, strFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dtDate)
        End Function

        Public Function GetDateString(ByVal dtDate As Date, ByVal strFormat As String) As String
            Return dtDate.ToString(strFormat, CultureInfo.InvariantCulture)
        End Function

        Public Sub RunScript(ByVal page As Page, ByVal Script As String, ByVal addScriptTag As Boolean)
            If addScriptTag Then
                ' jQuery's ready handler delays the script until the page's DOM is loaded.
                Script = "$(document).ready(function() {   " & Script & "});"
            End If
            ' The key joins the time to the second with a random number, so scripts registered in
            ' the same second get different keys and none is dropped as a duplicate.
            ScriptManager.RegisterClientScriptBlock(page, page.GetType, DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
        End Sub

        Public Sub AddToLogFile(ByVal strMessage As String, ByVal ex As Exception, ByVal strUser As String, ByVal strModule As String)
            Dim strPath As String = Path.Combine(HttpRuntime.AppDomainAppPath, System.Configuration.ConfigurationManager.AppSettings("LogFile"))
            Directory.CreateDirectory(Path.GetDirectoryName(strPath))
            ' The path is relative to the application root. ex must be set, as its full text is
            ' appended after the message.
            File.AppendAllText(strPath, DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & strUser & " " & strModule & " " & strMessage & Environment.NewLine & ex.ToString & Environment.NewLine)
        End Sub
    End Class
End Namespace
