' Lets the signed-in user choose a language and save it as a user option. Load resolves the login
' name to a user ID, which the submit handler passes to UpdateOption along with the selected
' dropdown value. When the language list binds, each item's text is rewritten to show its
' culture's names.
#Region "Imports"

Imports Spread.Data.UserDB
Imports Spread.Manager
Imports System.Security.Principal

#End Region

Partial Class DesktopModules_Spread_User_Setting
    Inherits System.Web.UI.UserControl

#Region "Variables"

    Private _intUserID As Integer
#End Region

#Region "Properties"

    Private Property intUserID() As Integer
        Get
            Return Me._intUserID
        End Get
        Set(ByVal Value As Integer)
            Me._intUserID = Value
        End Set
    End Property
#End Region

#Region "Functions"


#End Region

#Region "Events"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Get user data
        Dim _objCurrUserTmp As IIdentity = Web.HttpContext.Current.User.Identity
        If _objCurrUserTmp.Name Is Nothing Or _objCurrUserTmp.Name = "" Then
            Web.Security.FormsAuthentication.RedirectToLoginPage()
        End If
        ' This runs on every request, postbacks included, because the field does not persist;
        ' bSubmit_Click relies on Load having set it first.
        intUserID = UserM.intGetUserID(_objCurrUserTmp.Name)

        ' Load runs before the click handler, so only a message set on this request is shown.
        Me.lblResult.Text = ""

    End Sub
   

    Protected Sub bSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSubmit.Click
        ' Only a positive return counts as a successful save.
        If UpdateOption(Me.intUserID, UserOption.language, Me.ddlLang.SelectedValue) > 0 Then
            Me.lblResult.Text = "Save Complete."
        Else
            Me.lblResult.Text = "Save Failure. Please contact our administrator"

        End If
    End Sub


    Protected Sub ddlLang_DataBound(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlLang.DataBound
        Dim _objCulture As Globalization.CultureInfo
        Dim _strName As String = ""
        For i As Integer = 0 To Me.ddlLang.Items.Count - 1
            Try
                ' Item values are treated as culture names, and an invalid one throws, so the else
                ' branch handles it. For example, value "de" with empty text becomes "Deutsch (
                ' German )".
                _objCulture = New Globalization.CultureInfo(Me.ddlLang.Items(i).Value)
            Catch ex As Exception
                _objCulture = Nothing
            End Try

            If Not _objCulture Is Nothing Then
                _strName = _objCulture.NativeName & " ( " & _objCulture.EnglishName & " )"
                If Not String.IsNullOrEmpty(Me.ddlLang.Items(i).Text) Then _strName &= " - "
                Me.ddlLang.Items(i).Text = (_strName & Me.ddlLang.Items(i).Text)
            Else
                ' An unrecognised value repeats the existing text, so "X" becomes "X ( X )".
                Me.ddlLang.Items(i).Text = (Me.ddlLang.Items(i).Text & " ( " & Me.ddlLang.Items(i).Text & " )")
            End If
            _objCulture = Nothing
        Next
    End Sub
#End Region

End Class
