Imports System.Web
Imports System.Web.Security
Imports System.Web.SessionState
Imports System.Configuration
Imports System.IO
Namespace Web
Public Class [Global]
    Inherits System.Web.HttpApplication


    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)

        'This is to set the language of the admin portal
        Try

            ' If user has set the browser to use language other than English
            ' then set the Thread's current UI culture to this language,
            ' otherwise use the factory default of English            
            If (Request.UserLanguages Is Nothing) = False Then
                ' The first Accept-Language entry is used. A neutral tag such as "fr" becomes
                ' "fr-FR", and an unknown tag throws into the Catch.
                System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(Request.UserLanguages(0))
            Else
                System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-us")
            End If
            ' The UI culture follows the formatting culture, so resource lookup matches number and
            ' date formats.
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Catch ex As Exception

            ' Only CurrentCulture is reset here. If the exception happened before the UI culture
            ' line, CurrentUICulture keeps its earlier value.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-us")

        End Try

        Dim requestedresource As String = Request.Path.ToLower()


        ' The "SpreaderFiles" app setting must exist, since ToLower on Nothing throws. This branch
        ' runs on every request whose path contains it.
        If requestedresource.Contains(ConfigurationManager.AppSettings("SpreaderFiles").ToLower()) Then
            Dim sPhysicalPath As String = Request.PhysicalPath
            Dim sAppPath As String = Request.PhysicalApplicationPath
            Dim iImageIndex As Integer = -1

            If Not String.IsNullOrEmpty(sAppPath) AndAlso sPhysicalPath.StartsWith(sAppPath, StringComparison.OrdinalIgnoreCase) Then
                ' The search starts after the application root, so an "image" folder above the
                ' root never matches. The search is case-sensitive.
                iImageIndex = sPhysicalPath.IndexOf("image", sAppPath.Length)
            End If

            If iImageIndex >= 0 Then
                ' For example, a root of C:\site\ and a file at C:\site\files\image\a\b.jpg give
                ' C:\site\files\image.
                sPhysicalPath = sPhysicalPath.Substring(0, iImageIndex + "image".Length)
                If Directory.Exists(sPhysicalPath) Then
                    ' The whole folder tree is scanned again on every matching request.
                    clearGalleryUnwantedFiles(sPhysicalPath)
                End If
            End If

        End If

    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)

        'check whether user is authenticated or not
        'if user is not authenticated code is skipped
        'otherwise code do cookie to Roles processing
        If Not (Request.IsAuthenticated) Then
            Return
        End If

        'this variable holds string representation of roles user is in
        Dim strRoles As String()

        ' With no cookie, or one whose ticket has expired or names another user, roles come from
        ' the database and a cookie is written. Otherwise roles are read back from the ticket.
        Dim rolesTicket As FormsAuthenticationTicket = Nothing
        If Not (Request.Cookies("portalroles") Is Nothing) Then rolesTicket = FormsAuthentication.Decrypt(Request.Cookies("portalroles").Value)
        If rolesTicket Is Nothing OrElse rolesTicket.Expired OrElse rolesTicket.Name <> Context.User.Identity.Name Then

            ' Create instance of UsersDB component that has to be called
            ' to get roles, if roles isn't found in the cookie.
            Dim dbUsers As New UsersDB()
            strRoles = dbUsers.GetRoles(Me.User.Identity.Name)

            'Dim variable that will hold all roles user belongs to, so
            'they can be set in the cookie
            Dim myStr As String = ""
            For Each role As String In strRoles
                ' Every role is followed by ";", so roles "a" and "b" give "a;b;". Splitting that
                ' later yields "a", "b" and an empty string.
                myStr += role
                myStr += ";"
            Next

            'Create authentication ticket and put roles in it
            Dim authTicket As System.Web.Security.FormsAuthenticationTicket = _
              New FormsAuthenticationTicket(1, _
                                            Context.User.Identity.Name, _
                                            DateTime.Now, _
                                            DateTime.Now.AddMinutes(1), _
                                            False, _
                                            myStr)

            ' Encrypt the authentication ticket and store it in a cookie
            Dim cookieStr As String = FormsAuthentication.Encrypt(authTicket)
            Response.Cookies("portalroles").Value = cookieStr
            Response.Cookies("portalroles").Path = "/"
            ' The cookie and its ticket last one minute, so roles reload from the database about
            ' every minute.
            Response.Cookies("portalroles").Expires = System.DateTime.Now.AddMinutes(1)

        Else
            Dim myArrayList As New ArrayList()
            For Each role As String In rolesTicket.UserData.Split(";"c)
                myArrayList.Add(role)
            Next

            strRoles = myArrayList.ToArray(GetType(String))


        End If

        ' The principal is replaced on each request so that role checks use the roles found above.
        Context.User = New System.Security.Principal.GenericPrincipal _
          (Context.User.Identity, strRoles)


    End Sub

    ''' <summary>
    ''' Returns the virtual application path, or an empty string for the root application
    ''' </summary>
    Public Shared Function GetApplicationPath(ByVal request As HttpRequest) As String
        Dim appPath As String = String.Empty
        Try
            ' The root application gives an empty string, so callers can prefix paths without
            ' doubling the "/".
            If (request.ApplicationPath <> "/") Then
                appPath = request.ApplicationPath
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return appPath
    End Function

    ''' <summary>
    ''' Deletes every file under path, including subfolders, that System.Drawing cannot load as an
    ''' image. A delete that fails is ignored and the file stays.
    ''' </summary>
    Private Sub clearGalleryUnwantedFiles(ByVal path As String)
        ' image/Announcement/Gallery
        ' image/layout/Gallery

        Dim sFiles() As String = getAllFiles(path)

        For i As Integer = 0 To sFiles.Length - 1
            Dim bValidImage As Boolean = False
            Try
                Dim img As System.Drawing.Image = System.Drawing.Image.FromFile(sFiles(i))
                bValidImage = True
                ' Image.FromFile keeps the file locked until it is disposed.
                img.Dispose()
            Catch ex As Exception
                bValidImage = False
            End Try

            If Not bValidImage Then
                Try
                    File.Delete(sFiles(i))
                Catch ex As Exception

                End Try
            End If

        Next


    End Sub

    ''' <summary>
    ''' Returns the files in path and all of its subfolders, with each folder's own files listed
    ''' before its subfolders' files.
    ''' </summary>
    Private Function getAllFiles(ByVal path As String) As String()
        Dim sCurrentFiles() As String
        Dim sSubDirs() As String
        Dim sSubFiles() As String
        Dim sAllFiles() As String

        sCurrentFiles = Directory.GetFiles(path)
        sSubDirs = Directory.GetDirectories(path)

        sAllFiles = sCurrentFiles

        For i As Integer = 0 To sSubDirs.Length - 1
            sSubFiles = getAllFiles(sSubDirs(i))
            Dim iCollected As Integer = sAllFiles.Length
            ' For example, 3 files collected plus 2 from a subfolder give an upper bound of 4. The
            ' new files are copied into indexes 3 and 4. An empty subfolder leaves the size
            ' unchanged.
            ReDim Preserve sAllFiles(iCollected + sSubFiles.Length - 1)
            Array.ConstrainedCopy(sSubFiles, 0, sAllFiles, iCollected, sSubFiles.Length)
        Next
        Return sAllFiles

    End Function

End Class
End Namespace
