Imports System.Net.Mail
Imports System.Security
Imports System.Security.Cryptography
Imports System.Web
Imports System.Text
Imports System.Web.Security

Namespace Web

Public Class SpreadSecurity

    Public Shared Function Encrypt(ByVal cleanString As String) As String

        ' Encode the string.
        Dim encodedPassword As Byte() = New UnicodeEncoding().GetBytes(cleanString)

        ' Compute the hash.
        Dim hash As Byte() = CType(CryptoConfig.CreateFromName("MD5"), HashAlgorithm).ComputeHash(encodedPassword)

        ' Populate and return the encrypted string.
        Return BitConverter.ToString(hash)
    End Function

    Public Shared Function IsInRole(ByVal role As String) As Boolean
        Return HttpContext.Current.User.IsInRole(role)
    End Function

    ' Users can log in to more than one role group. One group can be assigned
    ' with more than one role. This method is to determine if a user belongs
    'to a group or any of the group in the roles string.
    Public Shared Function IsInRoles(ByVal roles As String) As Boolean
        Dim context As HttpContext = HttpContext.Current
        Dim role As String
        For Each role In roles.Split(";"c)
            If (role <> "") And Not (role Is Nothing) And (role = "All Users" Or context.User.IsInRole(role)) Then
                Return True
            End If
        Next
        Return False
    End Function

   
    Public Shared Function SignIn(ByVal name As String, ByVal IsRememberMe As Boolean) As Boolean
        Try
            FormsAuthentication.SetAuthCookie(name, IsRememberMe)
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    Public Shared Function SignOut() As Boolean
        Try
            FormsAuthentication.SignOut()
            'remove "portalroles" cookie
            HttpContext.Current.Response.Cookies("portalroles").Value = Nothing
            HttpContext.Current.Response.Cookies("portalroles").Path = "/"
            HttpContext.Current.Response.Cookies("portalroles").Expires = _
            New System.DateTime(1999, 10, 12)
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

End Class

End Namespace
