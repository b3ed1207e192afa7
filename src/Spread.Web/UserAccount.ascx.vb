' Shows the signed-in user's account summary: name, email, registration date, plan status, trial
' end, subscriber counts, peak, and the double opt-in setting. Page_Load looks up the user ID from
' the identity name on every request and stores it in intUserID, which every loader reads, so it
' must be set before them. The loaders run only on the first request, not on postback. LoadUser
' passes the status and registration date it reads to LoadUserExpiry, then fills the counts.
Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.Security


Partial Class UserAccount
    Inherits System.Web.UI.UserControl

	''' <summary>
	''' Status IDs, compared with the user's status_id and also passed as the status filter for
	''' subscriber counts.
	''' </summary>
	Private Const intActive As Integer = 1
	Private Const intExpired As Integer = 2
	Private Const intTrial As Integer = 4
	Private Const intPending As Integer = 8

	''' <summary>
	''' Option ID passed to intGetOption for the double opt-in setting.
	''' </summary>
	Private Const intDoubleOpt As Integer = 1

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

#Region "Variables"
	Private _intUserID As Integer

	Private Property intUserID() As Integer
		Get
			Return _intUserID
		End Get
		Set(ByVal value As Integer)
			_intUserID = value
		End Set
	End Property
#End Region

#Region "Show Data"

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' get user identity name
		Dim obUser As System.Security.Principal.IIdentity = HttpContext.Current.User.Identity

		If obUser.Name Is Nothing Or obUser.Name = "" Then	'user not login, pass user back to login page
			FormsAuthentication.RedirectToLoginPage()
			' Ending the response stops the page before an anonymous name is used to look up a
			' user ID.
			Response.End()
		End If
		intUserID = Manager.UserM.intGetUserID(obUser.Name)
		If Not IsPostBack Then
			LoadUser()
			LoadPeak()

			LoadUserDoubleOptInOption()

		End If

	End Sub

	Private Sub LoadPeak()
		' Adds a peak record for the user on each first load of the control.
		Manager.PeakSubscriberM.intAddPeakRecord(intUserID)
	End Sub

	Private Sub LoadUser()
		Dim dsUser As DataSet = Manager.UserM.dsGetUser(intUserID)
		Dim dtUser As DataTable = dsUser.Tables(0)
		Dim drUser As DataRow

		Dim intStatusID As Integer = 0
		Dim dRegDate As Date = DateTime.Now
		Dim intGroupID As Integer = 0

		' If there are several rows, the last one wins. If there are none, the status stays 0 and
		' no expiry branch matches.
		For Each drUser In dtUser.Rows
			lbName.Text = HttpUtility.HtmlEncode(drUser("Name").ToString)
			lbEmail.Text = HttpUtility.HtmlEncode(drUser("Email").ToString)
			lbDateRegistered.Text = CType(drUser("date_registered"), Date).ToString("dd MMM yyyy")
			intStatusID = CType(drUser("status_id"), Integer)

			' The "Active" status is shown as "Premium". Other status text is HTML-encoded before
			' display.
			If drUser("status").ToString = "Active" Then
				lbStatus.Text = "Premium"
			Else
				lbStatus.Text = HttpUtility.HtmlEncode(drUser("status").ToString)
			End If

			dRegDate = CType(drUser("date_registered"), Date)
		Next

		LoadUserExpiry(intStatusID, dRegDate)
		LoadUserSubscriberCount()
	End Sub

	Private Sub LoadUserSubscriberCount()

		Dim intPendingCount As Integer = Manager.PeakSubscriberM.intGetSubscriberCount(intUserID, intPending)
		If intPendingCount > 0 Then
			lbPend.Text = CType(intPendingCount, String)
			lbPending.Text = " unconfirmed subscribers"
		Else
			lbPend.Text = ""
			lbPending.Text = ""
		End If


		lbCurrent.Text = CType(Manager.PeakSubscriberM.intGetSubscriberCount(intUserID, intActive), String)
		lbPeak.Text = CType(Manager.PeakSubscriberM.intGetLatestPeak(intUserID), String)
	End Sub

	Private Sub LoadUserExpiry(ByVal intStatusID As Integer, ByVal dRegDate As Date)
		Dim intDays As Integer = 0
		Dim dExpireDate As Date = DateTime.Now		'default date

		If intStatusID = intActive Then 'active show last peaked month
			Dim dsPeak As DataSet = Manager.PeakSubscriberM.dsGetLatestPeak(intUserID)
			Dim dtPeak As DataTable = dsPeak.Tables(0)
			Dim drPeak As DataRow

			For Each drPeak In dtPeak.Rows
				' 12 Apr 2005 change requirement from add 4 weeks to add 1 month to latest peaked month
				dExpireDate = CType(drPeak("month"), Date).AddMonths(1)
			Next
			lbExpireRemain.Text = ""
			lbExpireDate.Text = ""
		ElseIf intStatusID = intTrial Then	'Trial number of days left
			' 4 May 2005: first 60 days is free for all trial account users
			dExpireDate = dRegDate.AddDays(60)
			' CInt rounds to the nearest whole day. For example, if registration was 45.6 days
			' ago, 14.4 days remain and 14 is shown. After day 60 the value goes negative.
			intDays = CInt((dExpireDate - Date.Now).TotalDays)
			lbExpireRemain.Text = "Free trial ends:"
			lbExpireDate.Text = "in <font color='red'>" & intDays.ToString & "</font> days"
		ElseIf intStatusID = intExpired Then	'show when expired
			lbExpireDate.Text = ""
			lbExpireRemain.Text = ""
		End If

	End Sub


	Private Sub LoadUserDoubleOptInOption()
		' A value of 0 means off, and any other value means on.
		If Manager.UserM.intGetOption(intUserID, intDoubleOpt) = 0 Then
			lbdouble.Text = "OFF"
		Else
			lbdouble.Text = "ON"
		End If
	End Sub

#End Region


End Class
