Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Web.UI

Namespace Cylaza.Sysatro.CAS.Domain

    Public Class GenFunction

        ''' <summary>Sends a request whose session holds no UserCode to the sign-in page, with a ReturnUrl back.</summary>
        Public Sub CheckSession()
            Dim context As HttpContext = HttpContext.Current
            If context.Session Is Nothing OrElse CStr("" & context.Session("UserCode")) = "" Then
                context.Response.Redirect(ConfigurationManager.AppSettings("SignInUrl") & "?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl), True)
            End If
        End Sub

        ''' <summary>Fills the hospital placeholders of a report template from the hospital's row.</summary>
        Public Sub HospitalInformation(ByRef text As String, ByVal code As String)
            Dim hospital As DataTable = Fill("SELECT hsc_name, hsc_address, hsc_phone, hsc_email FROM hospital ORDER BY hsc_code LIMIT 1")
            Dim row As DataRow = If(hospital.Rows.Count > 0, hospital.Rows(0), Nothing)
            text = text.Replace("[HospitalName]", HttpUtility.HtmlEncode(If(row Is Nothing, "", row("hsc_name").ToString())))
            text = text.Replace("[HospitalAddress]", HttpUtility.HtmlEncode(If(row Is Nothing, "", row("hsc_address").ToString())))
            text = text.Replace("[HospitalPhone]", HttpUtility.HtmlEncode(If(row Is Nothing, "", row("hsc_phone").ToString())))
            text = text.Replace("[HospitalEmail]", HttpUtility.HtmlEncode(If(row Is Nothing, "", row("hsc_email").ToString())))
        End Sub

        ''' <summary>Appends the time, the message and the exception to the log file; never throws.</summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal source As String, ByVal user As String)
            Try
                Dim path As String = ConfigurationManager.AppSettings("LogFile")
                If Not IO.Path.IsPathRooted(path) Then path = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path)
                File.AppendAllText(path, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & message & If(ex Is Nothing, "", Environment.NewLine & ex.ToString()) & Environment.NewLine)
            Catch
            End Try
        End Sub

        ''' <summary>The date formatted with the invariant culture; "" for DBNull or Nothing.</summary>
        Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return CDate(value).ToString(format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Reads the text in the given format; True when it could.</summary>
        Public Function ConvertToDate(ByVal text As String, ByRef result As Date, ByVal format As String) As Boolean
            Return Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
        End Function

        ''' <summary>Registers the script on the page through ScriptManager, as the page's own RunScript does.</summary>
        Public Sub RunScript(ByVal page As Page, ByVal script As String, Optional ByVal addScriptTag As Boolean = False)
            If addScriptTag Then
                script = "$(document).ready(function() {   " & script & "});"
            End If
            ScriptManager.RegisterClientScriptBlock(page, page.GetType(), Guid.NewGuid().ToString(), script, True)
        End Sub

    End Class

End Namespace
