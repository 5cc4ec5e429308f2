' Helpers the pages share: startup scripts, the error log, settings and dates.
Public Class GenFunction

    ' Stand-in: the sign-in that opens a CRM session belongs to the rest of the hospital system
    ' and is not rebuilt here. It checks nothing and lets the page run.
    Public Sub CheckCRMSession()
    End Sub

    ' Each script is its own key, so different scripts on one page all reach the output in the
    ' order they were registered.
    Public Sub RunScript(ByVal page As System.Web.UI.Page, ByVal script As String, ByVal addScriptTags As Boolean)
        page.ClientScript.RegisterStartupScript(page.GetType(), script, script, addScriptTags)
    End Sub

    ' Appends the entry and the exception to the site's error log, App_Data/ErrorLog.txt.
    Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal userName As String, ByVal pageName As String)
        Dim logPath As String = System.Web.HttpContext.Current.Server.MapPath("~/App_Data/ErrorLog.txt")
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(logPath))
        System.IO.File.AppendAllText(logPath, Date.Now.ToString("s") & " " & userName & " " & pageName & " " & message & Environment.NewLine & ex.ToString() & Environment.NewLine)
    End Sub

    Public Function GetConfiguration(ByVal key As String) As String
        Return System.Configuration.ConfigurationManager.AppSettings(key)
    End Function

    Public Function GetDateString(ByVal value As Date, ByVal format As String) As String
        Return value.ToString(format, System.Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
