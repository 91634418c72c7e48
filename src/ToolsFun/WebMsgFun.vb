Namespace Global.ToolsFun
    Public Class WebMsgFun
        ''' <summary>
        ''' Writes the message straight to the response as an alert, so it reaches the browser even
        ''' when the caller ends the response right after.
        ''' </summary>
        Public Shared Sub Show(ByVal message As String)
            HttpContext.Current.Response.Write("<script type=""text/javascript"">alert(""" & HttpUtility.JavaScriptStringEncode(message) & """);</script>")
        End Sub
    End Class
End Namespace
