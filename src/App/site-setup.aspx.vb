Imports System
Imports System.Collections
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Net.Mail
Imports System.Xml
Imports System.Configuration
Imports System.Web.Configuration

Partial Public Class site_setup
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' On first load only, reads the settings that follow the "user setting" comment in the
    ''' application's web.config and shows them as key/value rows in GridView1. Postbacks rely on
    ''' the grid's view state instead.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            ' Keys are setting names. Hashtable.Add throws on a repeated key or on an element with
            ' no key attribute, so that section must hold elements with unique keys.
            Dim appSettingHT As Hashtable
            appSettingHT = New Hashtable
            Dim reader As XmlTextReader
            Try

                Dim myConfiguration As System.Configuration.Configuration
                myConfiguration = WebConfigurationManager.OpenWebConfiguration("~")

                Response.Write(myConfiguration.FilePath)
                reader = New XmlTextReader(myConfiguration.FilePath)              'Open
                ' No external DTD or entity is fetched while reading.
                reader.XmlResolver = Nothing
                Dim userSettingFlag As Boolean = False
                Do While reader.Read()
                    'skip down to the "user setting" comment
                    If (Not userSettingFlag) AndAlso _
                        reader.NodeType = XmlNodeType.Comment AndAlso _
                        reader.Value.ToLower.Trim() = "user setting" Then
                        userSettingFlag = True
                    End If
                    'Stop at the end of the "appSettings" element.
                    If userSettingFlag AndAlso reader.Name.ToLower.Trim() = "appsettings" Then
                        ' This test runs before the element test, so the appSettings node itself
                        ' is never added.
                        Exit Do
                    End If
                    'Once the comment is found, collect all setting information.
                    If userSettingFlag AndAlso _
                        reader.NodeType = XmlNodeType.Element Then
                        appSettingHT.Add(reader.GetAttribute("key"), reader.GetAttribute("value"))
                    End If
                Loop
            Finally
                reader.Close()  'Close
            End Try


            ' Each DictionaryEntry becomes a row, and row order follows hashing, not file order.
            GridView1.DataSource = appSettingHT
            GridView1.DataBind()

        End If

    End Sub

    ''' <summary>
    ''' Writes each grid value back into the matching add element of web.config, skipping keys that
    ''' appSettings does not contain.
    ''' </summary>
    Protected Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim myConfiguration As System.Configuration.Configuration
        myConfiguration = WebConfigurationManager.OpenWebConfiguration("~")
        Response.Write(myConfiguration.FilePath)
        ' Configuration.Save would rewrite web.config without the "user setting" comment that
        ' Page_Load looks for, so each value is set in the file's own element instead.
        Dim doc As New XmlDocument()
        ' Keeps the file's layout, so only the edited value attributes change.
        doc.PreserveWhitespace = True
        doc.Load(myConfiguration.FilePath)


        For i As Integer = 0 To GridView1.Rows.Count - 1
            Response.Write(Server.HtmlEncode(CType(GridView1.Rows(i).FindControl("key"), Label).Text) & "-")
            Response.Write(Server.HtmlEncode(CType(GridView1.Rows(i).FindControl("value"), TextBox).Text) & "<br>")

            Dim settingElement As KeyValueConfigurationElement = _
            myConfiguration.AppSettings.Settings(CType(GridView1.Rows(i).FindControl("key"), Label).Text)
            ' If it exists, then set the new value.
            If Not settingElement Is Nothing Then

                settingElement.Value = CType(GridView1.Rows(i).FindControl("value"), TextBox).Text
                ' Setting Value on the configuration object alone changes nothing on disk, so the
                ' loaded document is edited too.
                CType(doc.SelectSingleNode("/configuration/appSettings/add[@key='" & settingElement.Key & "']"), XmlElement).SetAttribute("value", settingElement.Value)

            End If


        Next
        ' Writing web.config makes ASP.NET restart the application, so the new values take effect
        ' on the next request.
        doc.Save(myConfiguration.FilePath)

    End Sub
End Class
