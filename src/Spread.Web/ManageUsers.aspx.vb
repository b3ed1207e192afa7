' An admin page for editing one user's e-mail, password and roles. Page_Load sends anyone not in
' the Admins role to the login page and reads userid and username from the query string. On the
' first request it either creates a placeholder user and redirects back to this page, or fills the
' controls through BindData. The update, add-role and remove-role handlers all act on userId. The
' two role handlers call BindData again afterwards. Every postback therefore relies on the query
' string still carrying userid and username.
Imports System.Web.Security
Imports System.Data.SqlClient


Public Class ManageUsers
    Inherits System.Web.UI.Page

    ' A plain field: as a WithEvents property, Mono's page compiler finds "title" and Page.Title ambiguous.
    Protected title As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Email As System.Web.UI.WebControls.TextBox
    Protected WithEvents Password As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ConfirmPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents UpdateUserBtn As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblResult As System.Web.UI.WebControls.Label
    Protected WithEvents allRoles As System.Web.UI.WebControls.DropDownList
    Protected WithEvents addExisting As System.Web.UI.WebControls.LinkButton
    Protected WithEvents userRoles As System.Web.UI.WebControls.DataList
    Protected WithEvents lnkBack As System.Web.UI.WebControls.HyperLink

    ''' <summary>
    ''' These keep their defaults of -1 and empty unless the query string supplies values, and the
    ''' handlers use them as they are.
    ''' </summary>
    Dim userId As Integer = -1
    Dim userName As String = ""
    Dim tabIndex As Integer = 0
    Dim tabId As Integer = 0

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not System.Web.HttpContext.Current.User.IsInRole("Admins") Then
            FormsAuthentication.RedirectToLoginPage()
            ' Response.End stops the rest of the page from running once the login redirect has
            ' been issued.
            Response.End()
        End If

        If Not Request.Params("userid") Is Nothing Then
            ' Integer.Parse throws if userid is not a whole number.
            userId = Integer.Parse(Request.Params("userid"))
        End If

        If Not Request.Params("username") Is Nothing Then
            userName = Request.Params("username")
        End If

        If Not IsPostBack Then

            'If username is empty, create a new user with a temp user name
            If userName = "" Then
                Dim db As New UsersDB()
                Dim retValue As Integer = -1
                Dim i As Integer = 0
                ' The loop tries "New User0", then "New User1", and so on, and keeps going while
                ' AddUser returns -1. For example, if AddUser returns -1 for "New User0", the next
                ' pass tries "New User1".
                While (retValue = -1)
                    Dim strMessage As String = "New User created " & (System.DateTime.Now()).ToString()
                    userName = "New User" & i.ToString()
                    retValue = db.AddUser(strMessage, userName, "")
                    i = i + 1

                End While
                ' Redirecting with the new id and name makes the next request take the normal
                ' path, which ends in BindData.
                Response.Redirect("~/Admin/ManageUsers.aspx?userId=" & retValue & "&username=" & userName)
            End If

            ' Binding happens only on the first request. On postbacks the controls keep their
            ' posted state, and the handlers rebind after they change data.
            BindData()

            If Not Request.UrlReferrer Is Nothing Then
                ' The back link points to the referring page when one exists, otherwise to the
                ' site root.
                lnkBack.NavigateUrl = Request.UrlReferrer.ToString
            Else
                lnkBack.NavigateUrl = "~/"
            End If

        End If


    End Sub


    Private Sub AddRole_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles addExisting.Click

        ' The selected item's value is parsed as the role id.
        Dim roleId As Integer = Integer.Parse(allRoles.SelectedItem.Value)
        Dim db As New RolesDB
        db.AddUserRole(roleId, userId)
        BindData()
    End Sub


    Private Sub UpdateUser_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpdateUserBtn.Click


        If Page.IsValid Then
            lblResult.Text = ""
            Try

                Dim db As New UsersDB

                ' The password text goes through SpreadSecurity.Encrypt before it is stored with
                ' the new e-mail.
                db.UpdateUser(userId, Email.Text, SpreadSecurity.Encrypt(Password.Text))
                lblResult.Text = "Password Saved"
                ' The page finds the user by the e-mail in its query string: follow the new one.
                Response.Redirect("~/Admin/ManageUsers.aspx?userId=" & userId & "&username=" & Server.UrlEncode(Email.Text), False)

            Catch ex As Exception
                ' If any exception occurs, the label reports failure and the exception message is
                ' written straight into the response.
                lblResult.Text = "Password Not Saved. Error Occured"
                Response.Write(ex.Message)
            End Try

        Else
            lblResult.Text = "Please check the fields entered."
        End If

    End Sub

    Private Sub UserRoles_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs) Handles userRoles.ItemCommand
        Dim roleId As Integer
        Dim db As New RolesDB
        ' The key of the clicked row is taken as the id of the role to remove.
        roleId = CInt(userRoles.DataKeys(e.Item.ItemIndex))
        db.DeleteUserRole(roleId, userId)


        ' Resetting the edit index puts every row back in display mode before rebinding.
        userRoles.EditItemIndex = -1
        BindData()
    End Sub


    Sub BindData()

        '
        ' Display results in a DataList server control
        '
        Dim users As New UsersDB()

        Dim dr As SqlDataReader
        dr = users.GetSingleUser(userName)
        ' Only the first row is read, and the Email column is taken from it.
        dr.Read()

        Email.Text = CStr(dr("Email"))
        dr.Close()



        If userName <> "" Then
            ' The heading is set only when a user name is known.
            title.InnerText = "Manage User: " & userName
        End If

        userRoles.DataSource = users.GetRolesByUser(userName)
        userRoles.DataBind()


        Dim roles As New RolesDB()

        ' The drop-down is refilled from the full role list on every bind.
        allRoles.DataSource = roles.GetRoles()
        allRoles.DataBind()


    End Sub


End Class
