' Stand-in for the program's sign-in, which is not part of this project. It checks nothing: it
' stores the user name, working year (Minguo) and unit in the session, as the sign-in does, and
' goes on to the report page with the menu number given.
Public Class Login
    Inherits System.Web.UI.Page

    Protected WithEvents TBUser As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBYear As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBUnit As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBMenu As System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnLogin As System.Web.UI.WebControls.Button

    Protected Sub BtnLogin_Click(sender As Object, e As EventArgs) Handles BtnLogin.Click
        Session("Default_UserName") = TBUser.Text
        Session("Default_Year") = CInt(Val(TBYear.Text))
        Session("Default_UnitNo") = TBUnit.Text
        Response.Redirect("FrmReport41.aspx?MenuID=" & Server.UrlEncode(TBMenu.Text))
    End Sub
End Class
