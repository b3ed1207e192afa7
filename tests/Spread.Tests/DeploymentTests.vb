Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Linq
Imports Spread.Deployment

' Spread.Deployment's IISInterface against the IIS stand-in's metabase file (stubs/IIS) and the database stand-in.
Public Class DeploymentTests

    ' Writes a metabase with the given sites (number, binding, state) and points IIS_METABASE at it.
    Private Shared Function Metabase(ByVal ParamArray sites As String()()) As String
        ' A fresh temp file per call, so each test reads its own metabase.
        Dim file As String = Path.Combine(Path.GetTempPath(), "metabase-" & Guid.NewGuid().ToString("N") & ".xml")
        Dim root As New XElement("W3SVC")
        For Each s In sites
            ' Each site array is number, bindings, state. Example: {"2", ":8080:", "2"} gives site
            ' 2 on port 8080 with root path C:\Inetpub\site2.
            root.Add(New XElement("Site", New XAttribute("Number", s(0)), New XAttribute("ServerBindings", s(1)), New XAttribute("ServerState", s(2)),
                                  New XElement("VirtualDir", New XAttribute("Name", "ROOT"), New XAttribute("Path", "C:\Inetpub\site" & s(0)))))
        Next
        root.Save(file)
        ' IISInterface finds the metabase through this process-wide variable, so each test points
        ' it at its own file.
        Environment.SetEnvironmentVariable("IIS_METABASE", file)
        Return file
    End Function

    Private Shared Function VDir(ByVal file As String, ByVal site As String, ByVal name As String) As XElement
        ' Single fails if the site number is missing. SingleOrDefault gives Nothing when the
        ' directory is absent, which the "gone" asserts use.
        Return XDocument.Load(file).Descendants("Site").Single(Function(s) s.@Number = site).Element("VirtualDir").Elements("VirtualDir").SingleOrDefault(Function(v) v.@Name = name)
    End Function

    <Fact>
    Public Sub Install_ThenUninstall_VirtualDirectory()
        Dim file As String = Metabase({"1", ":80:", "2"}, {"2", ":8080:", "2"})
        Dim log As New MemoryStream()
        ' AutoFlush pushes every log write into the MemoryStream, so the log can be read without
        ' closing the writer.
        Dim iis As New IISInterface() With {.streamwriter = New StreamWriter(log) With {.AutoFlush = True}}

        ' Port 8080 selects site 2. The path becomes that site's root path, then the root folder,
        ' then the directory name.
        iis.Install("Demo", "8080", "Spread")
        Dim v As XElement = VDir(file, "2", "Demo")
        Assert.Equal("C:\Inetpub\site2\Spread\Demo", v.@Path)
        Assert.Equal("true", v.@AccessScript)
        Assert.Equal("false", v.@AccessWrite)
        Assert.Equal("false", v.@AccessExecute)
        Assert.Equal("true", v.@AuthNTLM)
        Assert.Equal("IUSR_" & Environment.MachineName, v.@AnonymousUserName)
        Assert.Equal("default.aspx,default.htm,default.asp", v.@DefaultDoc)
        Assert.Equal("/LM/W3SVC/2/ROOT/Demo", v.@AppRoot)
        ' The directory is created only under the site bound to the requested port.
        Assert.Null(VDir(file, "1", "Demo"))

        ' Installing again reconfigures the existing directory; "\data" is relative to <site path>\<root>.
        iis.Install("Demo", "8080", "Spread", "\data")
        Assert.Equal("C:\Inetpub\site2\Spread\data", VDir(file, "2", "Demo").@Path)

        ' Uninstall finds the site by port the same way Install does.
        iis.Uninstall("Demo", "8080")
        Assert.Null(VDir(file, "2", "Demo"))
        ' Uninstalling a directory that is gone already does nothing.
        iis.Uninstall("Demo", "8080")
        ' Both the install and removal messages go to the same log stream.
        Dim written As String = System.Text.Encoding.UTF8.GetString(log.ToArray())
        Assert.Contains("Setting up Virutal Directory for IIS://" & Environment.MachineName & "/W3SVC/2/ROOT/Demo as Demo", written)
        Assert.Contains("Removed Virutal Directory Demo at port 8080", written)
    End Sub

    <Fact>
    Public Sub FindServerNum_OneTwoAndNoSites()
        ' Port 80 has one started site. 8080 has one stopped site. 8081 has a stopped site and a
        ' started one with a host name. 8082 has two stopped sites.
        Metabase({"1", ":80:", "2"}, {"2", ":8080:", "4"}, {"3", ":8081:", "4"}, {"4", "127.0.0.1:8081:www.example.com", "2"},
                 {"5", ":8082:", "4"}, {"6", ":8082:", "4"})
        Dim iis As New IISInterface()
        Assert.Equal(1, iis.FindServerNum("80"))
        ' State 2 is the started state that decides between sites sharing a port; a single site is
        ' chosen whatever its state.
        Assert.Equal(2, iis.FindServerNum("8080"))     ' the only site on the port, though stopped
        Assert.Equal(4, iis.FindServerNum("8081"))     ' two sites: the started one
        ' With two sites on a port and none started, FindServerNum throws rather than pick one.
        Assert.Contains("More than one Active servers with the requested port were found. Port=8082", Assert.ThrowsAny(Of Exception)(Function() iis.FindServerNum("8082")).Message)
        Assert.Contains("No Active Servers with the requested port were found. Port=9999", Assert.ThrowsAny(Of Exception)(Function() iis.FindServerNum("9999")).Message)
    End Sub

    ' The database calls log in with the Windows (trusted) login; gss-ntlmssp sends it from the
    ' credentials in the file NTLM_USER_FILE names. Attach makes the database, detach forgets it.
    <Fact>
    Public Sub DatabaseCalls_AttachGrantDetach()
        Metabase({"1", ":80:", "2"})
        Dim creds As String = Path.GetTempFileName()
        ' One credentials line: machine name, user name and password, separated by colons.
        File.WriteAllText(creds, Environment.MachineName & ":" & Environment.UserName & ":secret" & vbLf)
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", creds)
        Dim log As New MemoryStream()
        Dim iis As New IISInterface() With {.streamwriter = New StreamWriter(log) With {.AutoFlush = True}}
        ' Eight hex characters of a new GUID give a database name no other run shares.
        Dim dbName As String = "deploy" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Counts schemas of that name: 1 once attached, 0 once detached.
        Dim count As Func(Of Integer) = Function() CInt(Db.Scalar("SELECT COUNT(*) FROM information_schema.SCHEMATA WHERE SCHEMA_NAME = @p0", dbName))

        ' The metabase has no site on port 8080, so SetupDatabase throws before any database is
        ' made.
        Assert.Contains("Port=8080", Assert.ThrowsAny(Of Exception)(Sub() iis.SetupDatabase("Spread", "", "8080", dbName, "\a.mdf", "\a.ldf")).Message)
        Assert.Equal(0, count())
        iis.SetupDatabase("Spread", "", "80", dbName, "\a.mdf", "\a.ldf")
        Assert.Equal(1, count())
        ' The logged login has the machine name in place of the HOST part given here.
        iis.GrantPermissionForDB(dbName, "HOST\ASPNET")
        Assert.Contains("Finish Grant Database Ownership to : " & Environment.MachineName & "\ASPNET' in DB " & dbName, System.Text.Encoding.UTF8.GetString(log.ToArray()))
        ' Detach removes the database, so the schema count drops back to 0.
        iis.DetachDatabase(dbName)
        Assert.Equal(0, count())
    End Sub
End Class
