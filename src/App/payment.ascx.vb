' Sends a visitor with no session user ID to the login page. On first load, a user registered 60
' or more days ago has their subscriber total stored in session and is sent to the payment page.
' Each date check reads the user row through the manager class.
Imports System.Web.Security

Public Class DesktopModules_Spread_Payment
    Inherits System.Web.UI.UserControl


    Private _intUserID As Integer
    Private Property intUserID() As Integer
        Get
            Return Me._intUserID
        End Get
        Set(ByVal value As Integer)
            Me._intUserID = value
        End Set
    End Property


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("UserID") Is Nothing Then
            FormsAuthentication.RedirectToLoginPage()
        Else
            Me.intUserID = CInt(Session("UserID"))
            Session("UserID") = Me.intUserID.ToString
        End If

        If Not Page.IsPostBack Then
            ' Checked only on the first request, so postbacks never trigger the payment redirect.
            If isExpire(Me.intUserID) Then
                Session("total_subscriber") = Me.intTotalSubscriber(Me.intUserID)

                Me.Response.Redirect("~/DesktopModules/Spread/SpreadPayment.aspx")
            End If
        End If
    End Sub

    Private Function isTrial(ByVal intUserID As Integer)
        Dim dsUser As DataSet
        Dim objDT As DataTable
        Dim objDR As DataRow
        Dim datRegistered As Date

        dsUser = Spread.Manager.UserM.dsGetUser(intUserID)
        objDT = dsUser.Tables(0)
        datRegistered = System.DateTime.Now

        ' Several rows means the last one's date is used. No rows leaves the date at Now, so the
        ' check returns False.
        For Each objDR In objDT.Rows
            datRegistered = CDate(objDR("date_registered"))
        Next

        If datRegistered.AddDays(30) > System.DateTime.Now Then
            Return False
        End If

        Return True
    End Function

    Private Function isExpire(ByVal intUserID As Integer)
        Dim dsUser As DataSet
        Dim objDT As DataTable
        Dim objDR As DataRow
        Dim datRegistered As Date

        dsUser = Spread.Manager.UserM.dsGetUser(intUserID)
        objDT = dsUser.Tables(0)
        datRegistered = System.DateTime.Now

        For Each objDR In objDT.Rows
            datRegistered = CDate(objDR("date_registered"))
        Next

        ' A user registered 59 days ago gets a date one day ahead, returns False and stays. At 60
        ' days or more, it returns True.
        If datRegistered.AddDays(60) > System.DateTime.Now Then
            Return False
        End If

        Return True
    End Function

    Private Function intTotalSubscriber(ByVal intUserID As Integer)
        Dim dsSubscriber As DataSet
        Dim objDT As DataTable
        Dim objDR As DataRow
        Dim intTotal As Integer

        dsSubscriber = Spread.Manager.SubscriberM.dsGetTotalSubscriber(intUserID)
        objDT = dsSubscriber.Tables(0)
        intTotal = 0

        ' Keeps the last row's total, or 0 when the table is empty.
        For Each objDR In objDT.Rows
            intTotal = CInt(objDR("total_subscriber"))
        Next

        Return intTotal
    End Function
End Class
