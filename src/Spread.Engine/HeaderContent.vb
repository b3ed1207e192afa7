''' <summary>
''' Loads header HTML files from a folder into a lookup keyed first by language and then by host
''' name, and picks the header text for an email address and language. Language scans the folder
''' when built, Hosts holds one Host per name, and each Host reads its whole file as soon as it is
''' created, so every header sits in memory from construction on. GetHeader asks GetHost for the
''' domain after the "@" and falls back to the DEFAULT entry. Language also carries IIS lookup
''' helpers that the header lookup never calls.
''' </summary>
Public Class HeaderContent
    Public Class Language
        Inherits Dictionary(Of String, Hosts)
        Public Root As String = ""
        Public DefHeader As String = ""
        Public HeaderFolder As String = ""
        Public DEFAULT_Tag As String = "DEFAULT"
        Public Sub New(ByVal Root As String, ByVal HeaderFolder As String, ByVal DefHeader As String)
            Me.Root = Root

            If String.IsNullOrEmpty(HeaderFolder) Then
                Throw New ArgumentException("Please enter the HeaderFolder")
            Else
                ' Root and HeaderFolder are joined with no separator added, so any separator must
                ' already end Root or start HeaderFolder.
                Me.HeaderFolder = Root & "" & HeaderFolder

            End If
            ' The fallback is a Hosts keyed DEFAULT holding one Host keyed DEFAULT, and DefHeader
            ' is a file path that Host reads at once.
            Me.Add(DEFAULT_Tag, New Hosts(DEFAULT_Tag, DefHeader))

            ' When Root is Nothing the folder is not scanned and only the DEFAULT entry exists.
            If Not Root Is Nothing Then
                Me.ReadFolder(Me.HeaderFolder)
            End If

        End Sub

        Public Function DefaultHeader() As String
            ' Both levels are checked, because the language and the host inside it are separate
            ' keys.
            If Me.ContainsKey(DEFAULT_Tag) AndAlso Me(DEFAULT_Tag).ContainsKey(DEFAULT_Tag) Then
                Return Me(DEFAULT_Tag)(DEFAULT_Tag).Content
            Else
                Return ""
            End If

        End Function
        Private Sub ReadFolder(ByVal folderPath As String)
            Dim Files As String()
            Dim arrParts As String()
            Dim sName As String = ""
            Dim sLang As String = ""
            Dim sFileName As String = ""

            ' The pattern matches both .htm and .html files.
            Files = System.IO.Directory.GetFiles(folderPath, "*.htm*")
            If Not Files Is Nothing Then
                For i = 0 To Files.Length - 1
                    ' Mono gives "/" as the separator.
                    arrParts = Files(i).Split("\"c, "/"c)
                    sFileName = arrParts(arrParts.Length - 1)
                    arrParts = sFileName.Split(".")
                    ' A name needs at least three dot parts: "example.com.en.htm" gives language
                    ' "en" from the second-to-last part and host "example.com" from every part
                    ' before it.
                    If arrParts.Length >= 3 Then

                        sLang = arrParts(arrParts.Length - 2)
                        sLang = sLang.ToLower

                        For j = 0 To arrParts.Length - 3
                            sName = sName & arrParts(j)
                            If j < arrParts.Length - 3 Then
                                sName = sName & "."
                            End If
                        Next


                        sName = sName.ToLower
                        ' The first file found for a language and host wins, and later duplicates
                        ' are skipped without error.
                        If Me.ContainsKey(sLang) Then
                            If Not Me(sLang).ContainsKey(sName) Then
                                Me(sLang).Add(sName, Files(i))

                            End If
                        Else
                            ' A new language starts its Hosts with this file as its first entry.
                            Me.Add(sLang, New Hosts(sName, Files(i)))
                        End If

                        ' sName is declared outside the loop and built by appending, so it must be
                        ' cleared before the next file.
                        sFileName = ""
                        sName = ""
                        sLang = ""

                    End If
                Next
            End If
        End Sub
        Public Overrides Function ToString() As String
            Dim strResult As String = ""
            Dim e = Me.GetEnumerator

            While e.MoveNext()
                strResult = strResult & "Lang:&nbsp;" & e.Current.Key.ToString & "<BR>" & vbCrLf
                strResult = strResult & "<div style='left:20px;position:relative'>" & e.Current().Value.ToString & "</div><BR>" & vbCrLf
            End While

            Return strResult
        End Function

        Private Function GetIISObject(ByVal strFullObjectPath As String) As Object

            Try
                Return GetObject(strFullObjectPath)
            Catch ex As Exception
                ' Err.Raise throws, so callers get error 9999 naming the path instead of a return
                ' value.
                Err.Raise(9999, "GetIISObject", "Error opening: " & strFullObjectPath & ". " & ex.Message)
            End Try

        End Function

        Public Function FindServerNum(ByVal strPort As String) As Integer
            Dim objIPCol As New Collection
            Dim sMachineName As String
            Dim strFullObjectPath As String
            Dim objSites As Object
            Dim objSite As Object
            Dim objServer As Object
            Dim i As Integer
            Dim arrBinds As Array
            Dim strIPForDisplay As String
            Dim strBinding As String
            Dim strPortForUse As String

            sMachineName = Environment.MachineName
            strFullObjectPath = "IIS://" & sMachineName & "/W3SVC"
            objSites = GetIISObject(strFullObjectPath)

            ' Only sites whose last path segment converts to an integer are kept; the conversion
            ' fails for others and the empty Catch skips them.
            For Each objSite In objSites
                strBinding = objSite.AdsPath
                strBinding = Microsoft.VisualBasic.Right(strBinding, Len(strBinding) - InStrRev(strBinding, "/"))
                Try
                    Dim intSiteNum As Integer
                    intSiteNum = strBinding
                    objIPCol.Add(intSiteNum)
                Catch
                End Try
            Next

            ' The loop runs backwards over the 1-based Collection so Remove(i) never shifts
            ' entries still to be visited.
            For i = objIPCol.Count To 1 Step -1
                strFullObjectPath = "IIS://" & sMachineName & "/W3SVC/" & objIPCol(i)
                objServer = GetIISObject(strFullObjectPath)
                arrBinds = objServer.ServerBindings
                ' Only the first binding is read. For ":80:" the first step keeps ":80",
                ' everything before the last colon, and the second keeps "80", everything after
                ' the first colon.
                strBinding = arrBinds(0)
                strIPForDisplay = Microsoft.VisualBasic.Left(strBinding, InStrRev(strBinding, ":") - 1)
                strPortForUse = Microsoft.VisualBasic.Right(strIPForDisplay, Len(strIPForDisplay) - InStr(strIPForDisplay, ":"))

                If strPort = strPortForUse Then

                    ' A running site with the port returns at once, while a stopped one stays in
                    ' the collection.
                    If objServer.ServerState = 2 Then   'server is running
                        FindServerNum = objIPCol.Item(i) : Exit Function
                    End If
                Else
                    objIPCol.Remove(i)
                End If
            Next

            '*************************************************************************************
            'No active servers with requested port was found.
            'At this point in the function, objIPCol contains only servers with proper bindings
            '*************************************************************************************

            Select Case objIPCol.Count
                ' Here no matching site was running; one remaining match is still returned, while
                ' zero or several raise error 9999.
                Case 0
                    Err.Raise(9999, "FindServerNum", "No Active Servers with the requested port were found. " & "Port=" & strPort & ". ")
                Case 1
                    FindServerNum = objIPCol.Item(1)
                Case Else
                    Err.Raise(9999, "FindServerNum", "More than one Active servers with the requested port were found. " & "Port=" & strPort & ". ")
            End Select

        End Function

    End Class
    Public Class Hosts
        Inherits Dictionary(Of String, Host)

        Public Sub New(ByVal Hostname As String, ByVal Path As String)
            Me.Add(Hostname, New Host(Hostname, Path))

        End Sub


        ''' <summary>
        ''' Adding by path builds a Host, which reads the file at once, so an unreadable path throws
        ''' here.
        ''' </summary>
        Public Overloads Sub Add(ByVal hostname As String, ByVal path As String)
            MyBase.Add(hostname, New Host(hostname, path))

        End Sub


        ''' <summary>
        ''' When there is no exact match, trailing labels are dropped one at a time:
        ''' "mail.example.com" tries "mail.example" and then "mail", and gives Nothing if none is
        ''' found.
        ''' </summary>
        Public Overloads Property item(ByVal Hostname As String) As Host
            Get
                If String.IsNullOrEmpty(Hostname) Then
                    Return Nothing
                End If
                If Me.ContainsKey(Hostname) Then
                    Return MyBase.Item(Hostname)
                Else
                    Dim arrLabels() As String = Hostname.Split(".")
                    Dim hostNew As String
                    For j As Integer = arrLabels.Length - 1 To 1 Step -1
                        hostNew = String.Join(".", arrLabels, 0, j)
                        If Me.ContainsKey(hostNew) Then Return MyBase.Item(hostNew)
                    Next
                    Return Nothing
                End If
            End Get
            Set(ByVal value As Host)
                ' The key is taken from value.Hostname, not from the index argument, and an
                ' existing entry is replaced.
                If Me.ContainsKey(value.Hostname) Then
                    MyBase.Item(value.Hostname) = value
                Else
                    MyBase.Add(value.Hostname, value)
                End If
            End Set
        End Property

        Public Overrides Function ToString() As String
            Dim strResult As String = ""
            Dim e = Me.GetEnumerator
            Dim i As Integer = 1

            While e.MoveNext()
                ' Each entry is numbered from 1 and shown with its full file content in a
                ' scrolling box for diagnostics.
                strResult = strResult & i & "&nbsp;:&nbsp;" & e.Current.Value.Hostname & " => " & e.Current.Value.Path & "<div style='left:10px;position:relative;height:100px; overflow :scroll ;border:1px solid #ddd;'>" + e.Current.Value.Content + "</div><BR>" & vbCrLf
                i += 1
            End While

            Return strResult

        End Function

    End Class
    Public Class Host

        Public Sub New(ByVal Hostname As String, ByVal Path As String)
            Me.Hostname = Hostname
            Me.Path = Path
            ' File errors here propagate out of the constructor, so a bad path stops the whole
            ' Language from being built.
            Content = ReadFile(Path)
        End Sub
        Private Function ReadFile(ByVal fullFilePath As String) As String
            Dim sr As IO.StreamReader
            ' Finally closes the reader whether or not ReadToEnd succeeds.
            Try
                sr = New IO.StreamReader(fullFilePath)
                Return sr.ReadToEnd()
            Finally
                If Not sr Is Nothing Then
                    sr.Close()
                End If
            End Try


        End Function
        Public Hostname As String
        Public Path As String
        Public Content As String
    End Class
    ''' <summary>
    ''' Built once by the constructor, and GetHost and GetHeader only read it afterwards.
    ''' </summary>
    Public Content As Language
    Public Sub New(ByVal Root As String, ByVal HeaderFolder As String, ByVal DefHeader As String)
        Me.Content = New Language(Root, HeaderFolder, DefHeader)
    End Sub
    Public Overrides Function ToString() As String
        Return Content.ToString()
    End Function

    Public Function GetHeader(ByVal emailAddress As String, ByVal language As String) As String
        Dim host As Host = GetHost(emailAddress, language)
        If Not host Is Nothing Then
            Return host.Content
        Else
            ' Any failed lookup, whether an unknown language, a bad address or an unknown host,
            ' gives the DEFAULT header.
            Return Me.Content.DefaultHeader()
        End If

    End Function

    Public Function GetHost(ByVal emailAddress As String, ByVal language As String) As Host
        Dim intAt As Integer
        Dim sHost As String
        ' The Dictionary compares keys by case, and ReadFolder lowercases languages, so callers
        ' should pass lowercase language names.
        If Me.Content.ContainsKey(language) Then
            intAt = 0
            intAt = emailAddress.IndexOf("@")
            ' Requires at least one character before the first "@", and the next check requires at
            ' least one after it.
            If intAt > 0 Then
                sHost = ""
                If intAt + 1 < emailAddress.Length Then
                    sHost = emailAddress.Substring(intAt + 1)
                    sHost = sHost.ToLower
                    ' Hosts.item, not the Dictionary indexer, which throws for an unknown host.
                    Dim objHost As Host = Content(language).item(sHost)
                    If Not objHost Is Nothing Then
                        Return objHost
                    End If
                End If
            End If
        End If
        Return Nothing
    End Function
End Class
