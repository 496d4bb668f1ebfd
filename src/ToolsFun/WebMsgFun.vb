Imports System.Web

Namespace Global.ToolsFun

    Public Class WebMsgFun

        ''' <summary>
        ''' Writes a browser alert straight into the response, so it reaches the browser even when
        ''' the caller ends the request right afterwards.
        ''' </summary>
        Public Shared Sub Show(ByVal message As String)
            HttpContext.Current.Response.Write("<script type=""text/javascript"">alert(" & HttpUtility.JavaScriptStringEncode(message, True) & ");</script>")
        End Sub

    End Class

End Namespace
