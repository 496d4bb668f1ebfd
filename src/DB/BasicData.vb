Imports System.Configuration
Imports System.Web.UI

Namespace Global.DB.LSBAct.DAT

    Public Class BasicData

        ''' <summary>
        ''' With no signed-in user (empty session user name), sends the browser to the sign-in page
        ''' of appSettings "LoginUrl" and ends the request; otherwise does nothing.
        ''' </summary>
        Public Shared Sub CheckSession(ByVal page As Page, ByVal userName As String, Optional ByVal flag As Integer = 0)
            If userName & "" <> "" Then Return
            page.Response.Redirect(page.ResolveUrl(ConfigurationManager.AppSettings("LoginUrl")), True)
        End Sub

    End Class

End Namespace
