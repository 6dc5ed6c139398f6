Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' Helpers the pages share for session checks, client scripts, error logging and fixed-format
    ''' dates.
    ''' </summary>
    Public Class GenFunction

        ''' <summary>
        ''' sends a user who has not signed in to the sign-in page, to come back to this page
        ''' </summary>
        Public Sub CheckSession()
            Dim Context As HttpContext = HttpContext.Current
            ' A missing HoCode gives Nothing, which Convert.ToString turns into an empty string,
            ' so it counts as signed out just like a blank one.
            If Convert.ToString(Context.Session("HoCode")) = "" Then
                Context.Response.Redirect("~/Login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(Context.Request.RawUrl))
            End If
        End Sub

        Public Sub RunScript(ByVal Page As Page, ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
            If addScriptTag Then
                Script = "$(document).ready(function() {   " & Script & "});"
            End If
            ' A fresh Guid key keeps each script distinct, so several scripts registered in one
            ' request are all emitted instead of being dropped as duplicates.
            ScriptManager.RegisterClientScriptBlock(Page, Page.GetType, Guid.NewGuid.ToString, Script, True)
        End Sub

        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal sOption1 As String, ByVal sOption2 As String)
            Dim LogFolder As String = HttpContext.Current.Server.MapPath("~/App_Data")
            IO.Directory.CreateDirectory(LogFolder)
            ' Creates App_Data if absent, then appends the timestamp, the message and the full
            ' exception text to Error.log.
            IO.File.AppendAllText(IO.Path.Combine(LogFolder, "Error.log"), Date.Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & Message & vbCrLf & ex.ToString & vbCrLf)
        End Sub

        Public Function ConvertToDate(ByVal Text As String, ByRef Result As Date, ByVal Format As String) As Boolean
            ' The text must match Format exactly in invariant culture: "05/03/2024" passes
            ' "dd/MM/yyyy" but "5/3/2024" fails. On failure Result is set to its default and False
            ' comes back.
            Return Date.TryParseExact(Text, Format, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Result)
        End Function

        Public Function GetDateString(ByVal Value As Object, ByVal Format As String) As String
            Return CDate(Value).ToString(Format, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
