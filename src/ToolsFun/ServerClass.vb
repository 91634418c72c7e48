Namespace Global.ToolsFun
    Public Class ServerClass
        ''' <summary>
        ''' Without a signed-in user the page answers only with a sign-in message and a link to the
        ''' sign-in page that Web.config names (appSettings "LoginUrl"), and the response ends.
        ''' </summary>
        Public Shared Sub CheckSession(ByVal page As System.Web.UI.Page, ByVal userName As Object, ByVal checkFlag As Integer)
            If (userName & "") <> "" Then Return
            Dim loginUrl As String = page.ResolveUrl(System.Configuration.ConfigurationManager.AppSettings("LoginUrl") & "")
            page.Response.Write("<html><body><p>請先登入系統。</p><a href=""" & HttpUtility.HtmlAttributeEncode(loginUrl) & """>登入</a></body></html>")
            page.Response.End()
        End Sub
    End Class
End Namespace
