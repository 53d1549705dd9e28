Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Functions that the pages share: the session check, dates and the log file.
    ''' </summary>
    Public Class GenFunction

        ''' <summary>
        ''' Sends a browser that has not signed in (no hospital in the session) to the sign-in page,
        ''' which brings it back here; the current page then ends without rendering.
        ''' </summary>
        Public Sub CheckSession()
            Dim context As HttpContext = HttpContext.Current
            If context.Session Is Nothing OrElse Trim(context.Session("HoCode")) = "" Then
                context.Response.Redirect("~/SignIn?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl), True)
            End If
        End Sub

        Public Function ConvertToDate(sDate As String, ByRef dDate As Date, sFormat As String) As Boolean
            Return Date.TryParseExact(sDate, sFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dDate)
        End Function

        Public Function GetDateString(dDate As Date, sFormat As String) As String
            Return dDate.ToString(sFormat, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Appends the message, the user and the screen, and the exception to the file that the
        ''' LogFile setting names ("~/" starts at the site's root).
        ''' </summary>
        Public Sub AddToLogFile(sMessage As String, ex As Exception, sUser As String, sScreen As String)
            Dim sPath As String = ConfigurationManager.AppSettings("LogFile")
            If sPath.StartsWith("~/") Then
                sPath = Hosting.HostingEnvironment.MapPath(sPath)
            End If
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sPath))
            IO.File.AppendAllText(sPath, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} | {2} | {3}{4}{5}{4}",
                Date.Now, sMessage, sUser, sScreen, Environment.NewLine, ex))
        End Sub
    End Class
End Namespace
