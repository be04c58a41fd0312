Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>What the pages share: the session check, the error log and date input.</summary>
    Public Class GenFunction
        ''' <summary>Sends a request that has no signed-in user to the sign-in (appSettings LoginUrl).</summary>
        Public Sub CheckSession()
            Dim context As HttpContext = HttpContext.Current
            If context.Session("UserCode") Is Nothing Then
                context.Response.Redirect(ConfigurationManager.AppSettings("LoginUrl") & "?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl))
            End If
        End Sub

        ''' <summary>Appends the message and the exception to the error log (appSettings LogFile).</summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal userCode As String, ByVal screen As String)
            Dim line As String = Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & userCode & " " & screen & " " & message & vbCrLf & ex.ToString() & vbCrLf
            File.AppendAllText(HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings("LogFile")), line)
        End Sub

        ''' <summary>Reads text written in the given format into result; False when it is no such date.</summary>
        Public Function ConvertToDate(ByVal text As String, ByRef result As Date, ByVal format As String) As Boolean
            Return Date.TryParseExact(text.Trim(), format, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, result)
        End Function
    End Class
End Namespace
