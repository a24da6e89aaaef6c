Imports System.IO
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.UI

Namespace Cylaza.Mediware.CAS.Core

    Public Class GenFunction

        ' Appends the message and the exception's details to the log file that web.config names (LogFile)
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal userCode As String, ByVal formName As String)
            File.AppendAllText(HttpContext.Current.Server.MapPath(WebConfigurationManager.AppSettings("LogFile")),
                               Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & " " & userCode & " " & formName & vbCrLf & ex.ToString() & vbCrLf)
        End Sub

        ' Runs the script in the browser once the page, or the UpdatePanel's part of it, is back
        Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal hasScriptTags As Boolean)
            ScriptManager.RegisterStartupScript(page, page.GetType(), "RunScript", script, Not hasScriptTags)
        End Sub

    End Class

End Namespace
