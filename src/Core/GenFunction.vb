Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Web

Namespace Cylaza.Sysatro.CAS.Core
    Public Class GenFunction
        ''' <summary>Sends a browser with no signed-in user to the sign-in page (appSetting LoginPage), which returns it here.</summary>
        Public Sub CheckSession()
            Dim context As HttpContext = HttpContext.Current
            If CStr(context.Session("UserCode")) = "" Then
                context.Response.Redirect(ConfigurationManager.AppSettings("LoginPage") & "?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl))
            End If
        End Sub

        Public Sub ConvertToDate(ByVal strDate As String, ByRef dtDate As Date, ByVal strFormat As String)
            dtDate = Date.ParseExact(strDate, strFormat, CultureInfo.InvariantCulture)
        End Sub

        ''' <summary>Appends a dated line to the log file of appSetting LogFile: the message, the module and user where given, and the exception.</summary>
        Public Sub AddToLogFile(ByVal strMessage As String, ByVal ex As Exception, ByVal strModule As String, ByVal strUserCode As String)
            File.AppendAllText(Hosting.HostingEnvironment.MapPath(ConfigurationManager.AppSettings("LogFile")),
                               Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & strMessage & " " & strModule & " " & strUserCode & " " & ex.ToString() & Environment.NewLine)
        End Sub
    End Class
End Namespace
