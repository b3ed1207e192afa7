Imports System.IO
Imports System.Data.SqlClient
Imports System.Configuration.Install

Public Class IISInterface
    Inherits System.Configuration.Install.Installer

    ''' <summary>
    ''' Optional log target. When it is Nothing, writeLog drops messages. The caller opens and
    ''' closes it.
    ''' </summary>
    Public streamwriter As StreamWriter

    'Alternate of the code from Microsoft
    'to remove vdir
    ' http://support.microsoft.com/default.aspx?scid=kb;en-us;814482
    Sub Uninstall(ByVal strVDir As String, ByVal strPort As String)
        Dim parent, vDir As Object
        Dim strIIS As String
        Dim iServerNum As Integer

        writeLog("Remove Virutal Directory " + strVDir + " at port " + strPort)
        ' FindServerNum raises an error when zero or several sites match, so nothing in the
        ' metabase is touched in that case.
        iServerNum = FindServerNum(strPort)

        strIIS = "IIS://" & Environment.MachineName & "/W3SVC/" & iServerNum.ToString & "/ROOT"
        parent = GetObject(strIIS)
        Try
            ' Only HRESULT &H80070003 is absorbed here. Any other COM failure still reaches the
            ' caller.
            vDir = GetObject(strIIS & "/" & strVDir)
        Catch ex As System.Runtime.InteropServices.COMException When ex.ErrorCode = &H80070003
            ' The directory no longer exists, so there is nothing to remove.
            vDir = Nothing
        End Try

        ' Delete runs only when the lookup found the directory, so a second uninstall still
        ' succeeds and logs completion.
        If Not vDir Is Nothing Then
            vDir = parent.Delete("IISWebVirtualDir", strVDir)
        End If
        writeLog("Removed Virutal Directory " + strVDir + " at port " + strPort)
    End Sub

    ''' <summary>
    ''' Every log call in the class goes through here, so a missing writer silences logging without
    ''' stopping an install.
    ''' </summary>
    Sub writeLog(ByVal message As String)
        If Not streamwriter Is Nothing Then
            streamwriter.WriteLine(message)
        End If
    End Sub

    Public Sub Install(ByVal strVDir As String, ByVal strPort As String, ByVal strRoot As String, _
                       Optional ByVal strPath As String = Nothing)
        ' Path rule for the new directory: an empty strPath gives site root + strRoot + strVDir. A
        ' strPath starting with / or \ is taken relative to site root + strRoot. Any other value
        ' is used unchanged as the physical path.
        Dim objService As Object
        Dim AccessScript As Boolean = True
        Dim AccessExecute As Boolean = False
        Dim AccessWrite As Boolean = False
        Dim AccessRead As Boolean = True

        Dim AppCreate As Boolean = False
        Dim AnonymousUserPasswordSync As Boolean

        Dim objVDir As Object = Nothing
        Try
            Dim iServerNum As Integer

            writeLog("Calling FindServerNum")
            iServerNum = FindServerNum(strPort)
            Dim strWeb As String = "IIS://" + Environment.MachineName + "/W3SVC/" + iServerNum.ToString & "/ROOT"
            Dim strSource As String = strWeb & "/" & strVDir

            writeLog("Setting up Virutal Directory for " & strSource & " as " & strVDir)

            Dim anonymousUserName As String = "IUSR_" + My.Computer.Name
            Dim sourveVDir As String = ""

            objService = GetObject(strWeb)
            ' Path is the physical folder of the site root. For example, C:\inetpub\wwwroot with
            ' strRoot "Spread" gives the base C:\inetpub\wwwroot\Spread.
            sourveVDir = objService.Path

            If Not String.IsNullOrEmpty(strRoot) Then
                sourveVDir += "\" + strRoot
            End If

            Try
                ' Any failure of Create, not only a name clash, falls back to binding the existing
                ' directory at strSource. If that bind also fails, the outer handler logs the
                ' error and raises it.
                objVDir = objService.Create("IISWebVirtualDir", strVDir)
            Catch ex As Exception
                objVDir = GetObject(strSource)
            End Try

            ' Worked cases with base C:\inetpub\wwwroot\Spread and strVDir "App": Nothing gives
            ' ...\Spread\App, "/data" gives ...\Spread\data, "\" gives ...\Spread\, and "D:\x"
            ' stays D:\x.
            If String.IsNullOrEmpty(strPath) Then
                strPath = sourveVDir + "\" + strVDir
            Else
                If strPath.Length > 0 AndAlso (strPath(0) = "/" Or strPath(0) = "\") Then
                    If strPath.Length > 1 Then
                        strPath = sourveVDir + "\" + strPath.Substring(1)
                    Else
                        strPath = sourveVDir + "\"
                    End If
                Else

                End If
            End If

            writeLog("setting att")

            objVDir.AccessScript = AccessScript
            objVDir.Path = strPath
            objVDir.AppCreate(AppCreate)
            objVDir.AccessWrite = AccessWrite
            objVDir.AccessRead = AccessRead
            objVDir.AccessExecute = AccessExecute
            ' Security

            objVDir.AuthAnonymous = True
            ' The anonymous account name is built from the machine name, e.g. IUSR_WEB01.
            objVDir.AnonymousUserName = anonymousUserName
            objVDir.AnonymousPasswordSync = True
            objVDir.AppCreate(True)
            objVDir.AuthNTLM = True

            ' A comma-separated list that IIS tries in the order given.
            objVDir.DefaultDoc = "default.aspx,default.htm,default.asp"

            writeLog("saving")
            writeLog("Finish set up Virutal Directory for as " + strVDir)
            ' Property assignments reach the metabase only on SetInfo. The Finally block calls it
            ' again, so settings made before a failure are also written.
            objVDir.SetInfo()

        Catch ex As System.Exception
            writeLog(ex.Message)
            ' This becomes VB error 9999 carrying only the message text, so callers do not see the
            ' original exception type.
            Err.Raise(9999, "something", ex.Message)
        Finally
            If Not objVDir Is Nothing Then
                objVDir.SetInfo()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Wraps GetObject so that a failed bind reports the path it tried, under error number 9999.
    ''' </summary>
    Private Function GetIISObject(ByVal strFullObjectPath As String) As Object
        Try

            Return GetObject(strFullObjectPath)

        Catch ex As System.Exception
            Err.Raise(9999, "GetIISObject", "Error opening: " + strFullObjectPath + ". " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Collects numeric site ids under W3SVC and scans them from last to first. The first site
    ''' whose first binding port equals strPort and whose ServerState is 2 (started) is returned at
    ''' once. Sites on other ports are removed. Sites with a matching port that are not started
    ''' stay, so afterwards exactly one such site is returned and zero or several raise error 9999.
    ''' </summary>
    Public Function FindServerNum(ByVal strPort As String) As Integer
        Dim col As New Collection
        Dim obj As Object
        Dim strServerPath As String
        Dim ServerNum As Integer
        Dim objService As Object
        Dim strIIS As String
        Dim sHostName As String

        'Ok, now let's see what Web Server instances already exist on it.
        sHostName = Environment.MachineName
        strIIS = "IIS://" & sHostName & "/W3SVC"
        objService = GetIISObject(strIIS)
        For Each obj In objService
            strServerPath = obj.AdsPath
            strServerPath = Right(strServerPath, Len(strServerPath) - InStrRev(strServerPath, "/"))
            Try
                ServerNum = CInt(strServerPath)
                col.Add(ServerNum)
            Catch
                ' Ignore info not related to server instance like schemas and master.
            End Try
        Next
        'Ok, now that we have a list of existing Web Servers, let's see
        'what's the last one in the list. And let's take its number.
        ServerNum = col.Count
        ' Walking down from Count lets Remove drop the current item without shifting the indexes
        ' still to be visited.
        Do While ServerNum >= 1
            'First, select a Server in the collection.
            strIIS = "IIS://" & sHostName & "/W3SVC/" & col.Item(ServerNum)
            objService = GetIISObject(strIIS)
            Dim bind As Array
            bind = objService.ServerBindings
            Dim server As String
            server = bind(0)
            Dim stPort As String
            stPort = Left(server, InStrRev(server, ":") - 1)
            stPort = Right(stPort, Len(stPort) - InStr(stPort, ":"))
            ' This is a plain string comparison, so "080" does not match "80".
            If strPort = stPort Then
                'Then, test its status.
                If objService.ServerState = 2 Then
                    FindServerNum = col.Item(ServerNum)
                    Exit Function
                End If
            Else
                col.Remove(ServerNum)
            End If
            ServerNum = ServerNum - 1
        Loop
        ' By this point col holds only sites on the requested port that were not started.
        Select Case col.Count
            Case 0
                Err.Raise(9999, "FindServerNum", "No Active Servers with the requested port were found. Port=" + strPort + ". ")
            Case 1
                FindServerNum = col.Item(1)
            Case Else
                Err.Raise(9999, "FindServerNum", "More than one Active servers with the requested port were found. Port=" + strPort + ". ")

        End Select


    End Function

    ''' <summary>
    ''' The file path is site root + strRoot + VdirOfFileLocated + dbfile, with no separator added
    ''' after VdirOfFileLocated. For example, "App_Data\" and "x.mdf" give
    ''' C:\inetpub\wwwroot\Spread\App_Data\x.mdf.
    ''' </summary>
    Public Sub SetupDatabase(ByVal strRoot As String, ByVal VdirOfFileLocated As String, ByVal strPortInstalled As String, _
                                ByVal DBName As String, ByVal dbfile1 As String, ByVal dbfile2 As String)

        Dim serverNum As Integer
        serverNum = FindServerNum(strPortInstalled)

        Dim objService As Object
        Dim strIIS As String
        strIIS = "IIS://" & Environment.MachineName & "/W3SVC/" & serverNum.ToString & "/ROOT"
        objService = GetObject(strIIS)

        Dim filePath As String
        filePath = objService.Path & "\"
        If Not String.IsNullOrEmpty(strRoot) Then
            filePath += strRoot + "\"
        End If

        If Not String.IsNullOrEmpty(VdirOfFileLocated) Then
            filePath += VdirOfFileLocated
        End If


        Dim Conn As SqlConnection
        ' Any open failure on the default instance switches to SQLEXPRESS against master. If that
        ' also fails, the exception propagates.
        Conn = New SqlConnection("server=localhost;Trusted_Connection=true;")
        Try
            Conn.Open() 'trying to connect to the base class
        Catch ex As Exception 'if fail, try to connect to the express database server
            Conn = New SqlConnection("server=localhost\sqlexpress;Trusted_Connection=true;database=master;")
            Conn.Open()
        End Try

        Dim sqlcmd As SqlCommand
        sqlcmd = New SqlCommand()
        sqlcmd.Connection = Conn

        sqlcmd.CommandText = "EXEC sp_attach_db @dbname = @dbname, @filename1 = @filename1, @filename2 = @filename2"
        ' Values go in as parameters, and a Nothing name becomes an empty string.
        sqlcmd.Parameters.AddWithValue("@dbname", If(DBName, ""))
        sqlcmd.Parameters.AddWithValue("@filename1", filePath + dbfile1)
        sqlcmd.Parameters.AddWithValue("@filename2", filePath + dbfile2)

        Try
            sqlcmd.ExecuteNonQuery()
            Conn.Close()
        Finally
            ' Closes the connection when ExecuteNonQuery throws, because the Close inside Try is
            ' then skipped.
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
            Conn = Nothing
            sqlcmd = Nothing
        End Try
    End Sub

    Public Sub DetachDatabase(ByVal DBName As String)
        Dim Conn As SqlConnection
        ' Uses the same default-then-SQLEXPRESS fallback as SetupDatabase.
        Conn = New SqlConnection("server=localhost;Trusted_Connection=true;")
        Try
            Conn.Open() 'trying to connect to the base class
        Catch ex As Exception 'if fail, try to connect to the express database server
            Conn = New SqlConnection("server=localhost\sqlexpress;Trusted_Connection=true;database=master;")
            Conn.Open()
        End Try

        Dim sqlcmd As SqlCommand
        sqlcmd = New SqlCommand()
        sqlcmd.Connection = Conn
        sqlcmd.CommandText = "EXEC sp_detach_db @dbname = @dbname"
        sqlcmd.Parameters.AddWithValue("@dbname", If(DBName, ""))
        Try
            sqlcmd.ExecuteNonQuery()
            Conn.Close()
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
            Conn = Nothing
            sqlcmd = Nothing
        End Try
    End Sub

    Public Sub GrantPermissionForDB(ByVal DBName As String, ByVal Username As String)
        Dim Conn As SqlConnection
        Conn = New SqlConnection("server=localhost;Trusted_Connection=true;")
        Try
            Conn.Open() 'trying to connect to the base class
        Catch ex As Exception 'if fail, try to connect to the express database server
            Conn = New SqlConnection("server=localhost\sqlexpress;Trusted_Connection=true;database=master;")
            Conn.Open()
        End Try

        Dim sqlcmd As SqlCommand
        sqlcmd = New SqlCommand()
        sqlcmd.Connection = Conn

        ' The login name travels as a parameter into a sysname variable. USE cannot take a
        ' variable, so the database name is spliced in as a bracketed identifier with ] doubled,
        ' e.g. a]b becomes [a]]b]. The batch adds the Windows login to the server, maps it as a
        ' user in the database and adds it to db_owner.
        sqlcmd.CommandText = "DECLARE @username sysname " + vbCrLf + _
                             "SELECT @username = @loginname" + vbCrLf + _
                             "USE [master] " + vbCrLf + _
                             "EXEC sp_grantlogin @username " + vbCrLf + _
                             "USE [" + If(DBName, "").Replace("]", "]]") + "] " + vbCrLf + _
                             "EXEC sp_grantdbaccess @username " + vbCrLf + _
                             "EXEC sp_addrolemember N'db_owner', @username "
        sqlcmd.Parameters.AddWithValue("@loginname", If(Username, ""))
        Try
            writeLog("Grant Database Ownership to : " + My.Computer.Name + "\ASPNET' in DB " + DBName)
            sqlcmd.ExecuteNonQuery()
            Conn.Close()
            writeLog("Finish Grant Database Ownership to : " + My.Computer.Name + "\ASPNET' in DB " + DBName)
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
            Conn = Nothing
            sqlcmd = Nothing
        End Try
    End Sub
End Class
