' What a setup program does with IISInterface: install a virtual directory, attach and grant
' a database, then detach it and uninstall the directory, with IISInterface's log in a file.
' Usage: IIS_METABASE=<metabase.xml> mono DeploymentExample.exe [log file]
Module Program
    Private failed As Integer

    Function Main(ByVal args As String()) As Integer
        Dim logFile As String = If(args.Length > 0, args(0), "deployment.log")
        Dim iis As New Spread.Deployment.IISInterface()
        Using log As New StreamWriter(logFile) With {.AutoFlush = True}
            iis.streamwriter = log
            Run("Install SpreadDemo on port 80", Sub() iis.Install("SpreadDemo", "80", "Spread"))
            Run("SetupDatabase SpreadDemo", Sub() iis.SetupDatabase("Spread", "\data", "80", "SpreadDemo", "\SpreadDemo.mdf", "\SpreadDemo_log.ldf"))
            Run("GrantPermissionForDB SpreadDemo", Sub() iis.GrantPermissionForDB("SpreadDemo", Environment.MachineName & "\ASPNET"))
            Run("DetachDatabase SpreadDemo", Sub() iis.DetachDatabase("SpreadDemo"))
            Run("Uninstall SpreadDemo on port 80", Sub() iis.Uninstall("SpreadDemo", "80"))
        End Using
        Console.WriteLine("IISInterface's log: " & Path.GetFullPath(logFile))
        Return failed
    End Function

    ' A failed step is reported and the next one still runs.
    Private Sub Run(ByVal name As String, ByVal job As Action)
        Try
            job()
            Console.WriteLine(name & ": done")
        Catch ex As Exception
            failed += 1
            Console.WriteLine(name & ": failed: " & ex.Message)
        End Try
    End Sub
End Module
