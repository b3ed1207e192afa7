' Start page that shows a login panel to anonymous visitors and a welcome panel to signed-in
' users. Each load sets the panel visibility, and signing out calls the user manager and then
' requests this page again.
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Web.UI

Public Class DesktopDefault
    Inherits Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents announcementToPublic As Global.Spread.Web.Announcements
    Protected WithEvents Table2 As Global.System.Web.UI.WebControls.Table
    Protected WithEvents Signin1 As Global.Spread.Web.Signin
    Protected WithEvents Table1 As Global.System.Web.UI.WebControls.Table
    Protected WithEvents pnlLogin As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents announcementToSpreader As Global.Spread.Web.Announcements
    Protected WithEvents Table4 As Global.System.Web.UI.WebControls.Table
    Protected WithEvents pnlWelcome As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lbSignOut As Global.System.Web.UI.WebControls.LinkButton

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Both panels come from one flag, so exactly one of them is visible on each request.
        pnlLogin.Visible = Not Current.User.Identity.IsAuthenticated
        pnlWelcome.Visible = Current.User.Identity.IsAuthenticated

    End Sub

    Protected Sub lbSignOut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbSignOut.Click
        Spread.Manager.UserM.LogoutUser()
        ' RawUrl keeps the query string, so the visibility is re-evaluated on a new request
        ' instead of this postback.
        Response.Redirect(Request.RawUrl)
    End Sub

End Class
