' Unsubscribes from the links of the engine's mails (type h/p), of the web service's and this
' site's mails (type c): Unsubscribe.aspx?sub=&user=&campid=&type=
Public Class UnsubscribeProcess
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Status values written through intUpdateSubscriberStatus and compared against the
    ''' subscriber's status_id column.
    ''' </summary>
    Const intUnsubscribed As Integer = 3
    Const intPermanentDeleted As Integer = 7

    Protected WithEvents lbResult As System.Web.UI.WebControls.Label

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Unsubscribing happens once, on the initial GET from the mail link. A postback does
        ' nothing.
        If IsPostBack Then Return
        Dim intSubscriberID, intUserID As Integer
        ' Stays -1 when campid is absent. A campid that is present but not numeric is rejected
        ' instead.
        Dim intCampaignID As Integer = -1
        Dim strType As String = Request.QueryString("type")
        If Not Integer.TryParse(Request.QueryString("sub"), intSubscriberID) OrElse Not Integer.TryParse(Request.QueryString("user"), intUserID) _
            OrElse String.IsNullOrEmpty(strType) Then
            Response.Redirect("InvalidPage.aspx")
        End If
        If Not String.IsNullOrEmpty(Request.QueryString("campid")) AndAlso Not Integer.TryParse(Request.QueryString("campid"), intCampaignID) Then
            Response.Redirect("InvalidPage.aspx")
        End If

        ' the subscriber must belong to the user and not be permanently deleted
        Dim dt As DataTable = SubscriberM.dsGetSingleSubscriber(intSubscriberID).Tables(0)
        If dt.Rows.Count = 0 OrElse CInt(dt.Rows(0)("user_id")) <> intUserID OrElse CInt(dt.Rows(0)("status_id")) = intPermanentDeleted Then
            Response.Redirect("InvalidPage.aspx")
        End If

        ' The unsubscribe report row is inserted only after the status update affects at least one
        ' row. If either step fails, the redirect is skipped and the error text below is shown.
        If SubscriberM.intUpdateSubscriberStatus(intSubscriberID, intUnsubscribed) > 0 _
            AndAlso Spread.Manager.ReportM.boolInsertUnsubscribeRecord(intSubscriberID, strType, intCampaignID) Then
            Response.Redirect("SuccessfulSubscribe.aspx?SubID=" & intSubscriberID & "&type=unsubscribe")
        End If
        lbResult.Text = "Sorry, the unsubscription failed. Please try again later."
    End Sub

End Class
