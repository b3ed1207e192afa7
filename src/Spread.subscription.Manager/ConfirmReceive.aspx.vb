' The [CONFIRM_LINK] of the engine's mandatory header: ConfirmReceive.aspx?subid=&campid=
' confirms that the subscriber receives the mails, so the header is no longer added.
Public Class ConfirmReceive
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim intSubscriberID As Integer
        If Not Integer.TryParse(Request.QueryString("subid"), intSubscriberID) OrElse Not SubscriberM.boolConfirmInHeader(intSubscriberID) Then
            Response.Redirect("InvalidPage.aspx")
        End If
    End Sub

End Class
