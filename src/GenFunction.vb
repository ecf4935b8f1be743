Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI

Public Class GenFunction

    Public Sub CheckSession()
        Dim context As HttpContext = HttpContext.Current
        ' A missing or empty "UserCode" in session sends the user to sign in with the current raw
        ' URL as the return target. Response.End then stops the rest of the page from running. A
        ' current HttpContext with session state is required.
        If String.IsNullOrEmpty(Convert.ToString(context.Session("UserCode"))) Then
            FormsAuthentication.RedirectToLoginPage("ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl))
            context.Response.End()
        End If
    End Sub

    Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal startup As Boolean)
        ' A new GUID key on every call means registrations never collide, so the same script
        ' registered twice is emitted twice. The True argument makes ScriptManager add the script
        ' tags.
        Dim key As String = Guid.NewGuid().ToString()
        If startup Then
            ScriptManager.RegisterStartupScript(page, page.GetType(), key, script, True)
        Else
            ScriptManager.RegisterClientScriptBlock(page, page.GetType(), key, script, True)
        End If
    End Sub

    Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal x As String, ByVal y As String)
        ' The file path comes from the "LogFile" app setting, mapped against the site. Each call
        ' appends a timestamp, the message and the full exception text, and it needs a current
        ' HttpContext.
        Dim logFile As String = HttpContext.Current.Server.MapPath(System.Configuration.ConfigurationManager.AppSettings("LogFile"))
        File.AppendAllText(logFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & Environment.NewLine & Convert.ToString(ex) & Environment.NewLine)
    End Sub

    Public Function ConvertToDate(ByVal text As String, ByRef value As Date, ByVal format As String) As Boolean
        ' The whole text must match the format exactly under the invariant culture; on failure it
        ' returns False and value is set to Date.MinValue.
        Return Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, value)
    End Function

End Class
