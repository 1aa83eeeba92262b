Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Web.UI
Imports System.Web.Hosting

Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>
    ''' General helpers shared by the page: dates, client scripts and the log file.
    ''' </summary>
    Public Class GenFunction

        ''' <summary>
        ''' STAND-IN: the hospital system's sign-in fills the user's session, and that sign-in is
        ''' not part of this program. This plain stand-in checks nothing and lets the page run.
        ''' </summary>
        Public Sub CheckSession()
        End Sub

        ''' <summary>
        ''' True, with the value, when the text reads exactly in the format. Without a format the
        ''' day-first, 12-hour form every EditDate comes in is used.
        ''' </summary>
        Public Function ConvertToDate(ByVal text As String, ByRef value As Date, Optional ByVal format As String = "dd/MM/yyyy hh:mm:ss tt") As Boolean
            Return Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, value)
        End Function

        ''' <summary>
        ''' The date in the given format, or an empty string for DBNull.
        ''' </summary>
        Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
            If IsDBNull(value) Then Return ""
            Return CDate(value).ToString(format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Registers the script to run when the response reaches the browser: through the
        ''' ScriptManager, which also serves partial postbacks, or through the page's ClientScript.
        ''' </summary>
        Public Sub RunScript(ByVal page As Page, ByVal script As String, Optional ByVal useScriptManager As Boolean = True)
            If useScriptManager Then
                ScriptManager.RegisterStartupScript(page, page.GetType(), script, script, True)
            Else
                page.ClientScript.RegisterStartupScript(page.GetType(), script, script, True)
            End If
        End Sub

        ''' <summary>
        ''' Appends a dated line with the message, the exception and any non-empty extra text to
        ''' the log file that the LogFile setting names.
        ''' </summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, Optional ByVal extra1 As String = "", Optional ByVal extra2 As String = "")
            Dim path As String = HostingEnvironment.MapPath(ConfigurationManager.AppSettings("LogFile"))
            Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            Dim line As String = Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & " " & message & " " & ex.ToString()
            For Each extra As String In {extra1, extra2}
                If Not String.IsNullOrEmpty(extra) Then line &= " " & extra
            Next
            File.AppendAllText(path, line.Replace(vbCr, " ").Replace(vbLf, " ") & Environment.NewLine)
        End Sub

    End Class
End Namespace
