Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.UI

Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>General helpers the pages share: client script, the error log, the session and dates.</summary>
    Public Class GenFunction
        ''' <summary>Runs script in the browser after this request, also after a partial postback; runOnLoad waits for the page to be ready.</summary>
        Public Sub RunScript(ByVal page As Page, ByVal script As String, ByVal runOnLoad As Boolean)
            If runOnLoad Then
                script = "$(function () { " & script & " });"
            End If
            ScriptManager.RegisterStartupScript(page, page.GetType(), Guid.NewGuid().ToString(), script, True)
        End Sub

        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal moduleName As String, ByVal user As String)
            Dim logFile = Hosting.HostingEnvironment.MapPath("~/App_Data/ErrorLog.txt")
            SyncLock GetType(GenFunction)
                File.AppendAllText(logFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & moduleName & " " & user & " " & message & Environment.NewLine & If(ex Is Nothing, "", ex.ToString() & Environment.NewLine))
            End SyncLock
        End Sub

        ''' <summary>Stops the request when the sign-in has left no user in the session.</summary>
        Public Sub CheckSession()
            If HttpContext.Current.Session Is Nothing OrElse HttpContext.Current.Session("UserCode") Is Nothing Then
                Throw New InvalidOperationException("The session has expired; please sign in again.")
            End If
        End Sub

        Public Function GetClientIPAddress() As String
            Dim request = HttpContext.Current.Request
            Dim forwarded = request.ServerVariables("HTTP_X_FORWARDED_FOR")
            If Not String.IsNullOrEmpty(forwarded) Then
                Return forwarded.Split(","c)(0).Trim()
            End If
            Return request.UserHostAddress
        End Function

        Public Function GetDateString(ByVal value As Date, ByVal format As String) As String
            Return value.ToString(format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Reads text in the given format into result; day and month may also come without their leading zero.</summary>
        Public Function ConvertToDate(ByVal text As String, ByRef result As Date, ByVal format As String) As Boolean
            Dim formats = {format, format.Replace("dd/MM/", "d/M/")}
            Return Date.TryParseExact(text, formats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, result)
        End Function
    End Class
End Namespace
