''' <summary>
''' Shows the text of the ErrorMsg query-string parameter in its label each time the page loads.
''' </summary>
Public Class ErrorPage
    Inherits System.Web.UI.Page
    Protected WithEvents ErrorMsg As Global.System.Web.UI.WebControls.Label

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ErrorMsg.Text = Request.QueryString("ErrorMsg")
    End Sub
End Class
