Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class DesktopModules_Spread_RawReportNav
    Inherits System.Web.UI.UserControl

    Public Sub Redirect(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Exact type match only, so LinkButton subclasses and other senders cause no redirect.
        If sender.GetType().Equals(GetType(Web.UI.WebControls.LinkButton)) Then
            Dim navigateURL As String = CType(sender, Web.UI.WebControls.LinkButton).CommandArgument

            Response.Redirect(navigateURL)
        End If

    End Sub

End Class
