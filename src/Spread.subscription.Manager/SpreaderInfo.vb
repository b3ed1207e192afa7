Imports Spread.subscription

''' <summary>
''' Fills a block of labels with the contact details of one user, chosen from whichever query value
''' is present.
''' </summary>
Public Class SpreaderInfo
    Inherits System.Web.UI.UserControl

    Protected WithEvents lbContactUs As System.Web.UI.WebControls.Label
    Protected WithEvents lbCompany As System.Web.UI.WebControls.Label
    Protected WithEvents lbAddress As System.Web.UI.WebControls.Label
    Protected WithEvents lbCity As System.Web.UI.WebControls.Label
    Protected WithEvents lbCountry As System.Web.UI.WebControls.Label
    Protected WithEvents lbBR As System.Web.UI.WebControls.Label
    Protected WithEvents lbPhone As System.Web.UI.WebControls.Label
    Protected WithEvents lbFax As System.Web.UI.WebControls.Label
    Protected WithEvents lbWeb As System.Web.UI.WebControls.Label
    Protected WithEvents lbBR2 As System.Web.UI.WebControls.Label
    Protected WithEvents hlSpread As System.Web.UI.WebControls.HyperLink

    ''' <summary>
    ''' Query values are tried in the order UserID, User, a, SubID. Only the first non-empty one is
    ''' used, and one that fails to convert leaves the id at 0.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intUserID As Integer
        If Not String.IsNullOrEmpty(Request.QueryString("UserID")) Then
            Try
                intUserID = CInt(Request.QueryString("UserID"))
            Catch ex As Exception

            End Try
        ElseIf Not String.IsNullOrEmpty(Request.QueryString("User")) Then
            Try
                intUserID = CInt(Request.QueryString("User"))
            Catch ex As Exception

            End Try
        ElseIf Not String.IsNullOrEmpty(Request.QueryString("a")) Then
            ' The hex value is read, a negative 16-bit result is shifted by 65536, and the result
            ' is divided by 7 with rounding: "23" is 35 and gives 5.
            intUserID = Val("&h" & Request.QueryString("a"))
            If intUserID < 0 Then intUserID = intUserID + 65536
            intUserID = intUserID / 7
        ElseIf Not String.IsNullOrEmpty(Request.QueryString("SubID")) Then
            Try
                ' A subscriber id is mapped to its owning user; if the lookup or the conversion
                ' throws, the id stays 0.
                intUserID = getUserID(CInt(Request.QueryString("SubID")))
            Catch ex As Exception

            End Try
        End If

        ' Runs even when no id was found; with 0, details appear only if dsGetUser returns a row
        ' for it.
        loadSpreader(intUserID)
        ' The link target is the site root from the "site" app setting, not the user's own web
        ' address.
        hlSpread.NavigateUrl = "http://" & System.Configuration.ConfigurationManager.AppSettings("site")

    End Sub

    ''' <summary>
    ''' Returns the user_id of the last row, or 0 when the subscriber has no row. A null user_id
    ''' makes CInt throw, which Page_Load catches.
    ''' </summary>
    Private Function getUserID(ByVal intSubscriberID As Integer) As Integer
        Dim dsUsers As DataSet = Manager.SubscriberM.dsGetSingleSubscriber(intSubscriberID)
        Dim dtUsers As DataTable = dsUsers.Tables(0)
        Dim intUserID As Integer = 0
        For Each row As DataRow In dtUsers.Rows
            intUserID = CInt(row("user_id"))
        Next
        Return intUserID
    End Function

    Private Sub loadSpreader(ByVal intUserID As Integer)
        ' Set once any field of the current group has been written; it decides whether a line
        ' break follows the address group and then the phone, fax and web group.
        Dim commaStatus As Boolean = False
        Dim dtUser As DataTable = Manager.UserM.dsGetUser(intUserID).Tables(0)
        If dtUser.Rows.Count > 0 Then
            ' Only the first row is used. Each field is skipped when null or empty, and any field
            ' that is shown makes lbContactUs visible.
            Dim row As DataRow = dtUser.Rows(0)
            If Not IsDBNull(row("company_name")) Then
                Dim userString As String = CStr(row("company_name"))
                If Not String.IsNullOrEmpty(userString) Then
                    lbContactUs.Visible = True
                    lbCompany.Visible = True
                    ' Appends rather than assigns, so any text the label already holds stays in
                    ' front; values are HTML-encoded before output.
                    lbCompany.Text &= Server.HtmlEncode(userString) & "<br>"
                End If
            End If
            If Not IsDBNull(row("address1")) Then
                Dim userString As String = CStr(row("address1"))
                If Not String.IsNullOrEmpty(userString) Then
                    lbContactUs.Visible = True
                    lbAddress.Visible = True
                    lbAddress.Text &= Server.HtmlEncode(userString)
                    commaStatus = True
                End If
            End If
            If Not IsDBNull(row("address2")) Then
                Dim userString As String = CStr(row("address2"))
                If Not String.IsNullOrEmpty(userString) Then
                    ' address2 and address3 join the address line with ", " separators.
                    lbAddress.Text &= ", " & Server.HtmlEncode(userString)
                    commaStatus = True
                End If
            End If
            If Not IsDBNull(row("address3")) Then
                Dim userString As String = CStr(row("address3"))
                If Not String.IsNullOrEmpty(userString) Then
                    lbAddress.Text &= ", " & Server.HtmlEncode(userString)
                    commaStatus = True
                End If
            End If
            If Not IsDBNull(row("city")) Then
                Dim userString As String = CStr(row("city"))
                If Not String.IsNullOrEmpty(userString) Then
                    lbContactUs.Visible = True
                    lbCity.Visible = True
                    ' The city gets a leading comma only when the address line holds text, so "1
                    ' High St" and "Leeds" render as "1 High St, Leeds".
                    lbCity.Text = IIf(String.IsNullOrEmpty(lbAddress.Text), "", ", ") & Server.HtmlEncode(userString)
                    commaStatus = True
                End If
            End If
            If Not IsDBNull(row("country_id")) Then
                Dim userString As String = Manager.UserM.strGetCountry(CInt(row("country_id")))
                If Not String.IsNullOrEmpty(userString) Then
                    lbContactUs.Visible = True
                    lbCountry.Visible = True
                    ' The country name comes from a country_id lookup and takes a comma when the
                    ' address or city label holds text, e.g. "1 High St, Leeds, UK".
                    lbCountry.Text = IIf(String.IsNullOrEmpty(lbAddress.Text) And String.IsNullOrEmpty(lbCity.Text), "", ", ") & userString
                    commaStatus = True
                End If
            End If
            ' Closes the address line with a break and resets the flag, so the second group is
            ' judged on its own.
            If commaStatus Then
                lbBR.Text = "<br>"
                commaStatus = False
            End If
            If Not IsDBNull(row("telephone_no")) Then
                Dim userString As String = CStr(row("telephone_no"))
                If Not String.IsNullOrEmpty(userString) Then
                    lbContactUs.Visible = True
                    lbPhone.Visible = True
                    lbPhone.Text &= Server.HtmlEncode(userString)
                    commaStatus = True
                End If
            End If
            If Not IsDBNull(row("fax")) Then
                Dim userString As String = CStr(row("fax"))
                If Not String.IsNullOrEmpty(userString) Then
                    lbContactUs.Visible = True
                    lbFax.Visible = True
                    lbFax.Text &= Server.HtmlEncode(userString)
                    commaStatus = True
                End If
            End If
            If Not IsDBNull(row("web_address")) Then
                Dim userString As String = CStr(row("web_address"))
                If Not String.IsNullOrEmpty(userString) Then
                    lbContactUs.Visible = True
                    userString = IIf(userString.ToLower.StartsWith("http://"), userString, "http://" & userString)
                    lbWeb.Visible = True
                    lbWeb.Text &= String.Format("<a href=""{0}"">{0}</a>", Server.HtmlEncode(userString))
                    commaStatus = True
                End If
            End If
            ' A second break follows only if a phone, fax or web value was shown.
            If commaStatus Then lbBR2.Text = "<br>"
            row = Nothing
        End If
    End Sub

End Class
