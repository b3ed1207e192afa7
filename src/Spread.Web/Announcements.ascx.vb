''' <summary>
''' Lists the current announcements of one module (ModuleID set in the markup). Where Editable is
''' set, Admins add, edit and delete them.
''' </summary>
Public Class Announcements
    Inherits System.Web.UI.UserControl

    Protected WithEvents dlAnnouncements As DataList
    Protected WithEvents pnlEdit As Panel
    Protected WithEvents lbItemID As Label
    Protected WithEvents tbTitle As TextBox
    Protected WithEvents tbDescription As TextBox
    Protected WithEvents tbMoreLink As TextBox
    Protected WithEvents tbExpireDate As TextBox
    Protected WithEvents bSave As Button

    ''' <summary>
    ''' Both are plain fields set from the markup; ModuleID selects which announcements are read and
    ''' written.
    ''' </summary>
    Private _moduleID As Integer
    Private _editable As Boolean

    Public Property ModuleID() As Integer
        Get
            Return _moduleID
        End Get
        Set(ByVal Value As Integer)
            _moduleID = Value
        End Set
    End Property

    Public Property Editable() As Boolean
        Get
            Return _editable
        End Get
        Set(ByVal Value As Boolean)
            _editable = Value
        End Set
    End Property

    ''' <summary>
    ''' Edit rights need Editable and the Admins role; each edit handler checks this again rather
    ''' than relying only on the panel's visibility.
    ''' </summary>
    Protected ReadOnly Property CanEdit() As Boolean
        Get
            Return Editable AndAlso SpreadSecurity.IsInRole("Admins")
        End Get
    End Property

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        pnlEdit.Visible = CanEdit
        ' Bound only on the first load; handlers that change data rebind explicitly.
        If Not IsPostBack Then BindList()
    End Sub

    Private Sub BindList()
        dlAnnouncements.DataSource = New AnnouncementsDB().GetAnnouncements(ModuleID, 10)
        dlAnnouncements.DataBind()
    End Sub

    Private Sub dlAnnouncements_ItemCommand(ByVal source As Object, ByVal e As DataListCommandEventArgs) Handles dlAnnouncements.ItemCommand
        If Not CanEdit Then Exit Sub
        ' CommandArgument carries the announcement's ID; CInt throws if it is not numeric.
        Dim itemID As Integer = CInt(e.CommandArgument)
        Dim announcements As New AnnouncementsDB()
        If e.CommandName = "Delete" Then
            announcements.DeleteAnnouncement(itemID)
        ElseIf e.CommandName = "Edit" Then
            ' Edit loads the item into the panel and keeps its ID in lbItemID, which makes the
            ' next save an update.
            Dim reader As SqlClient.SqlDataReader = announcements.GetSingleAnnouncement(itemID)
            If reader.Read() Then
                lbItemID.Text = itemID.ToString
                tbTitle.Text = reader("Title").ToString
                tbDescription.Text = reader("Description").ToString
                tbMoreLink.Text = reader("MoreLink").ToString
                tbExpireDate.Text = CDate(reader("ExpireDate")).ToString("yyyy-MM-dd")
            End If
            ' The reader is closed whether or not a row was found.
            reader.Close()
        End If
        BindList()
    End Sub

    Private Sub bSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bSave.Click
        If Not CanEdit Then Exit Sub
        Dim expireDate As Date
        ' An empty or unparsable expiry date becomes one year from today.
        If Not Date.TryParse(tbExpireDate.Text, expireDate) Then expireDate = Date.Today.AddYears(1)
        Dim announcements As New AnnouncementsDB()
        ' An empty lbItemID means no item was loaded for editing, so a new one is added.
        If lbItemID.Text = "" Then
            announcements.AddAnnouncement(ModuleID, 0, Context.User.Identity.Name, tbTitle.Text, expireDate, tbDescription.Text, tbMoreLink.Text, tbMoreLink.Text)
        Else
            announcements.UpdateAnnouncement(ModuleID, CInt(lbItemID.Text), Context.User.Identity.Name, tbTitle.Text, expireDate, tbDescription.Text, tbMoreLink.Text, tbMoreLink.Text)
        End If
        ' Clearing lbItemID and the fields returns the form to adding.
        lbItemID.Text = ""
        tbTitle.Text = ""
        tbDescription.Text = ""
        tbMoreLink.Text = ""
        tbExpireDate.Text = ""
        BindList()
    End Sub

End Class
