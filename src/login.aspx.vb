''' <summary>
''' Stand-in for the larger system's sign-in page: a postback signs in (forms authentication) and
''' returns to inspection.aspx.
''' </summary>
Public Class login
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack Then
            FormsAuthentication.SetAuthCookie("user", False)
            Response.Redirect("inspection.aspx")
        End If
    End Sub
End Class
