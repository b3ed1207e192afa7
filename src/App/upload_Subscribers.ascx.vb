Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Text
Imports System.Data.OleDb
Imports System.IO
Imports System.Web.Mail
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Code-behind for a user control that adds subscribers to one subscription (the category in the
''' "category_id" query string) from an uploaded .txt/.csv/.xls file or from pasted text. The data
''' is staged in a temporary SQL table and merged into the subscriber and category-subscriber tables
''' in a fixed sequence of statements.
''' </summary>
Public Class DesktopModules_Spread_upload_Subscribers
    Inherits System.Web.UI.UserControl

    Protected WithEvents hlinkHome As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents lbSubscription As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlinkInstruction As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents tbSubscriber As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents hlinkInstruction2 As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents FileUploadSubscriber As Global.System.Web.UI.WebControls.FileUpload
    Protected WithEvents lbInvalidEmail As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbCount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbUnsubscribedEmail As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbPending As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bAdd As Global.System.Web.UI.WebControls.Button
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents AddTable As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents hlReturn As Global.System.Web.UI.WebControls.HyperLink

    ''' <summary>
    ''' Status codes compared against status_id in both NewsLetterSystem_Subscriber and
    ''' NewsLetterSystem_CategorySubscriber. The import also writes a temporary negative status,
    ''' minus the subscription id, that none of these constants covers.
    ''' </summary>
    Const intDeleted As Integer = 0
    Const intActive As Integer = 1
    Const intUnsubscribed As Integer = 3
    Const intPermanentlyDeleted As Integer = 7
    Const intPending As Integer = 8
    ''' <summary>
    ''' These backing fields are declared without a type, so they hold Object. The typed properties
    ''' below convert on each get and set.
    ''' </summary>
    Private _intUserID
    Private _intSubscriptionID
    Private _tableName

    ''' <summary>
    ''' Owner of every subscriber row touched by the import. Page_Load sets it on every request, and
    ''' ASP.NET runs Load before the click handler, so the SQL builders always see the current
    ''' user's id.
    ''' </summary>
    Private Property intUserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal value As Integer)
            _intUserID = value
        End Set
    End Property

    ''' <summary>
    ''' Category the subscribers are linked to. bAdd_Click parses it from the "category_id" query
    ''' string before any SQL is built, and it is concatenated straight into every statement.
    ''' </summary>
    Private Property intSubscriptionID() As Integer
        Get
            Return _intSubscriptionID
        End Get
        Set(ByVal value As Integer)
            _intSubscriptionID = value
        End Set
    End Property

    ''' <summary>
    ''' Name of the staging table, "_" plus the temporary file name without its extension. It stays
    ''' empty until ImportSubscriber sets it, and the Finally block in bAdd_Click drops the table
    ''' only when it is set.
    ''' </summary>
    Private Property tableName()
        Get
            Return _tableName
        End Get
        Set(ByVal value)
            _tableName = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Dim startingTime As Date = Date.Now
            Dim ident As System.Security.Principal.IIdentity
            ident = System.Web.HttpContext.Current.User.Identity
            ' An empty identity name means the request is not authenticated. Response.End stops
            ' the rest of the page from running after the redirect is issued.
            If ident.Name Is Nothing Or ident.Name = "" Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If
            ' Resolved on postbacks too, because the import SQL needs the user id and private
            ' fields do not survive between requests.
            intUserID = Spread.Manager.UserM.intGetUserID(ident.Name)
            ' Result labels are cleared on every load, so messages from a previous submit never
            ' linger.
            lbCount.Text = ""
            lbInvalidEmail.Text = ""
            lbUnsubscribedEmail.Text = ""
            lbPending.Text = ""
            If Not IsPostBack Then
                ' Links and the subscription name are filled only on the first GET. If category_id
                ' is not numeric, CType throws and the outer Catch writes the error text instead.
                If Request.QueryString("category_id") Is Nothing = False And Request.QueryString("category_id") <> "" Then
                    Dim intSubscribeID As Integer = CType(Request.QueryString("category_id"), Integer)

                    LoadSubscription(intSubscribeID)

                    ' On postbacks these NavigateUrl values are not set again, so they rely on the
                    ' controls' view state.
                    hlinkHome.NavigateUrl = "~/Management/Subscription/SubscriptionMgt.aspx"
                    lbSubscription.NavigateUrl = "~/Management/Subscription/SubscriptionDetail.aspx?category_id=" & Request.QueryString("category_id")
                    hlReturn.NavigateUrl = "~/Management/Subscription/SubscriptionDetail.aspx?category_id=" & Request.QueryString("category_id")
                End If
            End If
        Catch ex As Exception
            ' The exception message is HTML-encoded before it is written into the response.
            Response.Write("Error occurred, please refresh this page to retry or report to us at <a href=mailto:support@newsletter.example>support@newsletter.example</a>." & "<br>" & Server.HtmlEncode(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Load Data
    ''' </summary>
    Private Sub LoadSubscription(ByVal intSubscriptionID As Integer)
        ' Copies the category name into the link text. If several rows come back, the last one
        ' wins; with no rows, the label keeps its markup text.
        Dim dsSubscribe As DataSet = Spread.Manager.CategoryM.dsGetSingleCategory(intSubscriptionID)
        Dim dtSubscribe As DataTable = dsSubscribe.Tables(0)
        For Each Dr As DataRow In dtSubscribe.Rows
            lbSubscription.Text = Dr("category_name").ToString
        Next
    End Sub

    Protected Sub bAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bAdd.Click
        Dim strFileName As String
        Dim strPhyscialPath As String = ""
        strFileName = ""

        ' Parsed again here because the field is not kept across postbacks. A missing value leaves
        ' intSubscriptionID at 0.
        If String.IsNullOrEmpty(Request.QueryString("category_id")) = False Then
            intSubscriptionID = CType(Request.QueryString("category_id"), Integer)
        End If

        Try

            ' Stops when any validator on the page failed, for example RequiredFieldValidator1.
            If Me.Page.IsValid <> True Then
                Exit Sub
            End If

            Dim strExtension As String
            ' A posted file takes priority over the textbox. The textbox is read only when no file
            ' was chosen.
            If FileUploadSubscriber.PostedFile.FileName Is Nothing = False And FileUploadSubscriber.PostedFile.FileName <> "" Then
                strExtension = Path.GetExtension(FileUploadSubscriber.FileName).ToLower
                ' The extension is lower-cased first, so ".CSV" passes. Any other type only sets
                ' the message, and nothing is saved or imported.
                If strExtension <> ".txt" And strExtension <> ".csv" And strExtension <> ".xls" Then
                    lbInvalidEmail.Text = "* The file format must be .txt, .csv or .xls"
                Else
                    ' Files are written into the folder named by the "SpreadTemp" app setting
                    ' under the site root. The names are appended directly to this path, so the
                    ' mapped path must end with a separator.
                    strPhyscialPath = Server.MapPath("~/" & ConfigurationManager.AppSettings("SpreadTemp"))
                    ' UploadFile returns the timestamp base name without its extension, which is
                    ' added here so that the Finally block deletes the same file that was saved.
                    strFileName = UploadFile() & strExtension
                    ImportSubscriber(strPhyscialPath, strFileName)
                End If

            Else
                If tbSubscriber.Text <> "" Then

                    ' Only the first line is examined, to decide whether the pasted text already
                    ' carries a header row.
                    Dim arrHeader() As String = tbSubscriber.Text.Split(Environment.NewLine)
                    Dim arrFirstLine() As String = arrHeader(0).Split(",")
                    strPhyscialPath = Server.MapPath("~/" & ConfigurationManager.AppSettings("SpreadTemp"))
                    If arrFirstLine.Length > 1 Or arrFirstLine(0).ToLower = "email address" Then
                        strFileName = strCreateTextFile(tbSubscriber.Text)
                    Else
                        strFileName = strCreateTextFile("email address" + Environment.NewLine + tbSubscriber.Text)
                    End If

                    ImportSubscriber(strPhyscialPath, strFileName)

                Else
                    lbInvalidEmail.Text = "* Please fill in the textbox or import file"
                End If
            End If

            ' Runs whenever no exception escaped, including the branches that only set an error
            ' message in lbInvalidEmail.
            AddPeakRecord()

        Catch ex As OleDbException
            ' Two known Jet messages are matched by exact text and turned into friendly hints. Any
            ' other OleDb error shows its raw message.
            If ex.Message = "Query must have at least one destination field." Then
                lbInvalidEmail.Text = "* File does not exist."
                Exit Sub
            ElseIf ex.Message = "'Sheet1$' is not a valid name. Make sure that it does not include invalid characters or punctuation and that it is not too long." Then
                lbInvalidEmail.Text = "* Please put subscribers into 'sheet1' of your excel file."
                Exit Sub
            End If

            lbInvalidEmail.Text = ex.Message
            Exit Sub
        Catch exSql As SqlException
            ' Raised when the staging table lacks a column the generated SQL names, for example a
            ' file without an "Email Address" header.
            If exSql.Message.Contains("Invalid column name") Then
                lbInvalidEmail.Text = "* Please fill in proper headers in import file. Import is Aborted."
                Exit Sub
            End If

            lbInvalidEmail.Text = exSql.Message
            Exit Sub
        Catch ex As Exception
            ' Matches the exception thrown by strUpdateSubscriberSQL when no header is recognised.
            If ex.Message = "Header is missing." Then
                lbInvalidEmail.Text = "* Please fill in proper headers in import file. Import is Aborted."
                Exit Sub
            End If

            lbInvalidEmail.Text = ex.Message
            Exit Sub
        Finally
            ' Cleans up in every outcome. When no file was written, strFileName is empty, the path
            ' points at the folder, and File.Exists returns False.
            If File.Exists(strPhyscialPath & strFileName) = True Then
                File.Delete(strPhyscialPath & strFileName)
            End If

            ' The staging table is dropped only after ImportSubscriber has named it.
            ' strDeleteTableSQL checks that the table exists, so this is also harmless when
            ' creating it failed.
            If tableName <> "" Then
                intExecuteSQL(Me.strDeleteTableSQL)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Saves the posted file under a name built from the current time and returns that name without
    ''' its extension. It returns "" when no file was posted.
    ''' </summary>
    Private Function UploadFile() As String
        Dim SaveLocation As String
        Dim strFileName As String
        Dim strExtension As String
        strFileName = ""
        If FileUploadSubscriber.PostedFile.FileName Is Nothing = False And FileUploadSubscriber.PostedFile.FileName <> "" Then
            SaveLocation = ""

            Dim strPhyscialPath As String = Server.MapPath("~/" & ConfigurationManager.AppSettings("SpreadTemp"))
            ' Each date part is appended unpadded, so names vary in length. Date.Now is read
            ' separately for every part.
            strFileName = Date.Now.Year.ToString & Date.Now.Month.ToString & Date.Now.Day.ToString & Date.Now.Hour.ToString & Date.Now.Minute.ToString & Date.Now.Second.ToString & Date.Now.Millisecond.ToString

            strExtension = Path.GetExtension(FileUploadSubscriber.FileName).ToLower
            ' Only the three accepted extensions get a save path. bAdd_Click has already rejected
            ' all others before calling this.
            If strExtension = ".txt" Or strExtension = ".xls" Or strExtension = ".csv" Then
                SaveLocation = strPhyscialPath & strFileName + strExtension
            End If
            FileUploadSubscriber.SaveAs(SaveLocation)
        End If
        Return strFileName
    End Function

    ''' <summary>
    ''' Writes pasted text to a timestamp-named .txt file in the temp folder, so the same Jet text
    ''' import path handles typed and uploaded input. Returns the name with ".txt".
    ''' </summary>
    Private Function strCreateTextFile(ByVal strContent As String) As String
        Dim strFileName As String
        Dim strPhyscialPath As String

        strPhyscialPath = Server.MapPath("~/" & System.Configuration.ConfigurationManager.AppSettings("SpreadTemp"))

        strFileName = Date.Now.Year.ToString & Date.Now.Month.ToString & Date.Now.Day.ToString & Date.Now.Hour.ToString & Date.Now.Minute.ToString & Date.Now.Second.ToString & Date.Now.Millisecond.ToString & ".txt"
        ' False means overwrite rather than append. Encoding.Default is the server's ANSI code
        ' page, which the Jet text driver reads.
        My.Computer.FileSystem.WriteAllText(strPhyscialPath + strFileName, strContent, False, System.Text.Encoding.Default)

        Return strFileName
    End Function

    ''' <summary>
    ''' Runs the merge in a fixed order and then fills the result labels. The existing-link insert
    ''' must run before new subscribers are inserted: otherwise it would also pick up the new rows
    ''' (their status is not "permanently deleted") and they would be linked twice.
    ''' </summary>
    Private Sub ImportSubscriber(ByVal strPhysicalPath As String, ByVal strFileName As String)
        Dim intUpdatedSubscriber As Integer = 0
        Dim intInsertedSubscriber As Integer = 0
        Dim intTotalInvalidSubscriber As Integer = 0
        Dim intTotalUnsubscribedSubscriber As Integer = 0
        Dim intTotalPendingSubscriber As Integer = 0
        Dim objTimeChecker As New Reasonable.TimeChecker
        ' clearResults and start/stop bracket each step. writeAllResult below is handed the
        ' Response once all steps have run.
        Reasonable.TimeChecker.clearResults()

        ' The table name is derived from the file name up to its first dot, for example "123.csv"
        ' gives "_123". Setting it here, before any SQL, also lets bAdd_Click's Finally drop the
        ' table if a later step fails.
        tableName = "_" & strFileName.Substring(0, strFileName.IndexOf("."))
        objTimeChecker.start("Create Table:")
        intExecuteSQL(createTableSQL(strPhysicalPath, strFileName))

        objTimeChecker.stop()
        objTimeChecker.start("strUpdateSubscriberSQL")
        ' The rows affected by the UPDATE become the "existing subscribers updated" count.
        intUpdatedSubscriber = intExecuteSQL(strUpdateSubscriberSQL(strPhysicalPath, strFileName))
        objTimeChecker.stop()

        objTimeChecker.start("strUpdateSubscriptionSubscriberSQL")
        intExecuteSQL(Me.strUpdateSubscriptionSubscriberSQL)
        objTimeChecker.stop()

        objTimeChecker.start("strInsertExistSubscriptionSubscriberSQL")
        intExecuteSQL(Me.strInsertExistSubscriptionSubscriberSQL)
        objTimeChecker.stop()

        objTimeChecker.start("strInsertSubscriberSQL")
        ' The rows affected become the "new subscribers" count. Only valid, previously unknown
        ' emails are inserted.
        intInsertedSubscriber = intExecuteSQL(strInsertSubscriberSQL(strPhysicalPath, strFileName))
        objTimeChecker.stop()

        objTimeChecker.start("strInsertNewSubscriptionSubscriberSQL")
        intExecuteSQL(Me.strInsertNewSubscriptionSubscriberSQL)
        objTimeChecker.stop()

        objTimeChecker.start("strSubscriberCountSQL1")
        ' The unsubscribed and pending counts cover file rows matched to this user's subscribers
        ' in those statuses. They are reported only when some existing subscriber was updated.
        intTotalUnsubscribedSubscriber = intGetCount(Me.strSubscriberCountSQL(intUnsubscribed))
        objTimeChecker.stop()

        objTimeChecker.start("strSubscriberCountSQL2")
        intTotalPendingSubscriber = intGetCount(Me.strSubscriberCountSQL(intPending))
        objTimeChecker.stop()

        ' Also rewrites tbSubscriber with the invalid rows, so the user can correct them and press
        ' Add again.
        intTotalInvalidSubscriber = intGetInValidSubscriber(strPhysicalPath, strFileName)
        Reasonable.TimeChecker.writeAllResult(Response)

        If intTotalInvalidSubscriber > 0 Then
            lbInvalidEmail.Text = intTotalInvalidSubscriber.ToString & " invalid emails was listed above, please correct and click Add to re-submit.<br>"
        Else
            lbInvalidEmail.Text = ""
        End If

        ' Singular and plural texts are chosen by count. A count of 0 adds nothing to lbCount.
        If intInsertedSubscriber = 1 Then
            lbCount.Text &= intInsertedSubscriber.ToString & " new subscriber is added.<br>"

        ElseIf intInsertedSubscriber > 0 Then
            lbCount.Text &= intInsertedSubscriber.ToString & " new subscribers are added.<br>"
        End If

        If intUpdatedSubscriber = 1 Then
            lbCount.Text &= intUpdatedSubscriber.ToString & " existing subscriber is added and updated."
            ' When exactly one existing subscriber was updated, the unsubscribed note takes
            ' precedence and the pending note is shown only if it was not unsubscribed.
            If intTotalUnsubscribedSubscriber > 0 Then
                lbUnsubscribedEmail.Text = "<br>The added subscriber is unsubscribed."

            ElseIf intTotalPendingSubscriber > 0 Then
                lbPending.Text = "<br>The added subscriber is awaiting for confirmation."
            End If
        ElseIf intUpdatedSubscriber > 0 Then

            lbCount.Text &= intUpdatedSubscriber.ToString & " existing subscribers are added and updated."
            If intTotalUnsubscribedSubscriber = 1 Then
                lbUnsubscribedEmail.Text = "<br>" & intTotalUnsubscribedSubscriber.ToString & " of them is unsubscribed."
            ElseIf intTotalUnsubscribedSubscriber > 0 Then
                lbUnsubscribedEmail.Text = "<br>" & intTotalUnsubscribedSubscriber.ToString & " of them are unsubscribed."
            End If

            If intTotalPendingSubscriber = 1 Then
                lbPending.Text = "<br>" & intTotalPendingSubscriber.ToString & " of them is awaiting for confirmation."
            ElseIf intTotalPendingSubscriber > 0 Then
                lbPending.Text = "<br>" & intTotalPendingSubscriber.ToString & " of them are awaiting for confirmation."
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a SELECT INTO that copies the file into the staging table through OpenRowset with the
    ''' Jet provider. The staging columns are the file's columns followed by RANK.
    ''' </summary>
    Private Function createTableSQL(ByVal strPhysicalPath As String, ByVal strFileName As String)
        Dim strExtension As String
        strExtension = Path.GetExtension(strFileName).ToLower
        Dim strSQL As New StringBuilder
        With strSQL
            .AppendLine("select * into " & tableName & " from(")
            .AppendLine("select * ,ROW_NUMBER() OVER (PARTITION BY [email address] order by [email address]) as RANK from ")
            If strExtension = ".txt" Or strExtension = ".csv" Then
                ' The text driver treats the folder as the database and the file name as the
                ' table. HDR=Yes makes the first line supply column names, which is why pasted
                ' text without a header gets one added.
                .AppendLine("OpenRowset('Microsoft.Jet.OLEDB.4.0','Text;Database=" & strPhysicalPath & ";HDR=Yes','select * from " & strFileName & "') as i")
            ElseIf strExtension = ".xls" Then
                ' The Excel driver opens the workbook file itself and reads only the sheet named
                ' Sheet1. Another sheet name triggers the "not a valid name" message handled in
                ' bAdd_Click.
                .AppendLine("OpenRowset('Microsoft.Jet.OLEDB.4.0','Excel 8.0;Database=" & strPhysicalPath & strFileName & ";HDR=Yes','select * from [Sheet1$]') as i")
            End If
            ' Rows with no email are dropped before ranking, so they are neither imported nor
            ' reported as invalid.
            .AppendLine("Where i.[Email Address] is not null")
            .AppendLine(")as tmp where RANK = 1")

        End With

        Return strSQL.ToString
    End Function

    ''' <summary>
    ''' Counts staging rows whose email fails dbo.isvalidemail and writes them back into
    ''' tbSubscriber as quoted CSV under the file's original header line. The textbox is emptied
    ''' when there are none.
    ''' </summary>
    Private Function intGetInValidSubscriber(ByVal strPhyscialPath As String, ByVal strFileName As String) As Integer
        Dim dr As OleDbDataReader = drGetImportHeader(strPhyscialPath, strFileName)
        Dim intInvalidSubscriber As Integer = 0
        Try
            Dim intFieldCount As Integer = dr.FieldCount
            Dim strHeader As String = ""
            Dim i As Integer = 0

            For i = 0 To intFieldCount - 1
                ' Header names come from the file itself, not the staging table, so the RANK
                ' column is not part of the header.
                strHeader &= dr.GetName(i) & ","
            Next

            strHeader = strHeader.Remove(strHeader.Length - 1, 1)
            dr.Close()

            Dim ds As DataSet = dsGetSubscriber(strPhyscialPath, strFileName, strGetInvalidSubscriberSQL(strPhyscialPath, strFileName))
            Dim dt As DataTable = ds.Tables(0)
            Dim strSub As String = ""
            Dim dataRow As DataRow

            For Each dataRow In dt.Rows
                For i = 0 To intFieldCount - 1
                    ' Only the first intFieldCount columns are written, which excludes the
                    ' trailing RANK column that createTableSQL adds to the staging table.
                    strSub &= ControlChars.Quote & dataRow(i) & ControlChars.Quote & ","
                Next
                strSub = strSub.Remove(strSub.Length - 1, 1)
                strSub &= Environment.NewLine

                intInvalidSubscriber += 1
            Next

            If strSub Is Nothing = False And strSub <> "" Then
                tbSubscriber.Text = strHeader & Environment.NewLine & strSub
            Else
                tbSubscriber.Text = ""
            End If

        Finally
            dr.Close()
        End Try

        Return intInvalidSubscriber
    End Function

    ''' <summary>
    ''' Opens a reader over the first data row of the imported file, used only for its column names.
    ''' The caller must close it; CommandBehavior.CloseConnection closes the OleDb connection with
    ''' it.
    ''' </summary>
    Private Function drGetImportHeader(ByVal strPhyscialPath As String, ByVal strFileName As String) As OleDbDataReader
        Dim strExtention As String
        Dim strConn As String
        Dim oleDbCmd As OleDbCommand

        strExtention = Path.GetExtension(strFileName).ToLower
        strConn = ""

        If strExtention = ".txt" Or strExtention = ".csv" Then
            ' These connection strings mirror the OpenRowset arguments in createTableSQL, so
            ' header names read here match the staging table's columns.
            strConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPhyscialPath & ";Extended Properties=""text;HDR=Yes;FMT=Delimited"""
        ElseIf strExtention = ".xls" Then
            strConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPhyscialPath & strFileName & ";Extended Properties=""Excel 8.0;HDR=YES"""
        End If

        Dim cn As New OleDbConnection(strConn)
        Dim drHeader As OleDbDataReader

        oleDbCmd = New OleDbCommand

        If strExtention = ".txt" Or strExtention = ".csv" Then
            oleDbCmd = New OleDbCommand("select top 1 * from " & strFileName, cn)
        ElseIf strExtention = ".xls" Then
            oleDbCmd = New OleDbCommand("select top 1 * from [Sheet1$]", cn)
        End If

        cn.Open()
        drHeader = oleDbCmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return drHeader
    End Function

    ''' <summary>
    ''' Runs a query against the "DefConnStr" database and returns all result sets in a new DataSet.
    ''' The connection is closed only when Fill succeeds.
    ''' </summary>
    Private Function dsGetSubscriber(ByVal strPhyscialPath As String, ByVal strFileName As String, ByVal strSQL As String) As DataSet
        Dim cn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString.ToString)

        Dim cm As New SqlCommand(strSQL, cn)
        cm.CommandTimeout = 1200
        Dim da As New SqlDataAdapter
        da.SelectCommand = cm
        cn.Open()
        Dim ds As New DataSet

        da.Fill(ds)
        cn.Close()
        Return ds
    End Function

    Private Function strGetInvalidSubscriberSQL(ByVal strPhyscialPath As String, ByVal strFileName As String) As String

        Dim strExtension As String = Path.GetExtension(strFileName).ToLower
        Dim sql As New StringBuilder

        With sql
            .AppendLine("select *")
            .AppendLine("from")

            .AppendLine(tableName)
            .AppendLine("where")
            ' The SQL function dbo.isvalidemail decides validity. strInsertSubscriberSQL uses the
            ' same test with "= 1", so every staged row is either inserted or reported.
            .AppendLine("dbo.isvalidemail([email address])=0")

        End With
        Return sql.ToString
    End Function

    ''' <summary>
    ''' Runs one batch on a new connection with a 1200-second timeout and returns ExecuteNonQuery's
    ''' affected-row count. The connection is closed even when the command throws.
    ''' </summary>
    Private Function intExecuteSQL(ByVal strSQL As String) As Integer

        Dim sqlConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString.ToString)
        Dim cm As New SqlCommand(strSQL, sqlConnection)
        cm.CommandTimeout = 1200
        Dim intRowAffected As Integer = 0

        Try
            sqlConnection.Open()
            intRowAffected = cm.ExecuteNonQuery()
        Finally
            If sqlConnection.State = ConnectionState.Open Then
                sqlConnection.Close()
            End If
        End Try

        Return intRowAffected
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites this user's existing subscribers from matching staging
    ''' rows. Only recognised headers become SET clauses, so a file with "Email Address,First Name"
    ''' updates just those two columns and leaves the others unchanged.
    ''' </summary>
    Private Function strUpdateSubscriberSQL(ByVal strPhysicalPath As String, ByVal strFileName As String) As String
        Dim dr As OleDbDataReader = drGetImportHeader(strPhysicalPath, strFileName)
        Dim strHeader As String = ""
        Dim strTableName As String = ""
        Dim strName As String = ""
        Dim blnCountryExist As Boolean = False

        Dim sql As New StringBuilder
        Dim i As Integer = 0
        Try
            For i = 0 To dr.FieldCount - 1
                ' Header matching is case-insensitive and exact. Unrecognised headers are skipped
                ' silently.
                strName = dr.GetName(i).ToString.ToLower
                If strName = "email address" Then
                    strHeader &= "subscriber_email = i.[email address],"
                ElseIf strName = "first name" Then
                    strHeader &= "first_name = i.[first name],"
                ElseIf strName = "middle name" Then
                    strHeader &= "middle_name = i.[middle name],"
                ElseIf strName = "last name" Then
                    strHeader &= "last_name = i.[last name],"
                ElseIf strName = "job title" Then
                    strHeader &= "job_title = i.[job title],"
                ElseIf strName = "company name" Then
                    strHeader &= "company_name = i.[company name],"
                ElseIf strName = "home phone" Then
                    strHeader &= "home_phone = i.[home phone],"
                ElseIf strName = "address1" Then
                    strHeader &= "address1 = i.[address1],"
                ElseIf strName = "address2" Then
                    strHeader &= "address2 = i.[address2],"
                ElseIf strName = "address3" Then
                    strHeader &= "address3 = i.[address3],"
                ElseIf strName = "city" Then
                    strHeader &= "city = i.[city],"
                ElseIf strName = "state" Then
                    strHeader &= "state = i.[state],"
                ElseIf strName = "country" Then
                    ' The country is stored as an id looked up by name through a left join. An
                    ' unknown or blank name stores 0.
                    strHeader &= "country_id = case when Country.country_id is null then 0 else Country.country_id end,"
                    strTableName &= "left join NewsLetterSystem_Country as Country on i.[country] COLLATE database_default = Country.country"
                    blnCountryExist = True
                ElseIf strName = "postal code" Then
                    strHeader &= "postal_code = i.[postal code],"
                ElseIf strName = "sub postal code" Then
                    strHeader &= "sub_post_code = i.[sub postal code],"
                ElseIf strName = "custom field1" Then
                    strHeader &= "custom_field1 = i.[custom field1],"
                ElseIf strName = "custom field2" Then
                    strHeader &= "custom_field2 = i.[custom field2],"
                ElseIf strName = "custom field3" Then
                    strHeader &= "custom_field3 = i.[custom field3],"
                End If
            Next

            ' Raised when no header maps to a subscriber column. bAdd_Click's generic handler
            ' turns it into the header message.
            If strHeader = "" Then
                Throw New Exception("Header is missing.")
            End If

            ' Removes the trailing comma left by the last appended clause.
            strHeader = strHeader.Remove(strHeader.Length - 1, 1)

            With sql
                .AppendLine("update NewsLetterSystem_Subscriber")
                .AppendLine("set")
                .AppendLine(strHeader)
                .AppendLine("from " & tableName & " as i")
                .AppendLine(strTableName)
                .AppendLine("where")
                ' Rows match by email under the database collation. Subscribers of any status
                ' except permanently deleted are updated, including unsubscribed and pending ones.
                .AppendLine("subscriber_email = i.[email address] COLLATE database_default and")
                .AppendLine("status_id <> " & intPermanentlyDeleted.ToString & " and")
                .AppendLine("[user_id] = " & intUserID.ToString)
            End With


        Finally
            dr.Close()

        End Try

        Return sql.ToString
    End Function

    ''' <summary>
    ''' Builds an UPDATE that reactivates this category's deleted links for subscribers in the file.
    ''' Only subscribers whose own status is active qualify, so unsubscribed or pending subscribers
    ''' keep their deleted link.
    ''' </summary>
    Private Function strUpdateSubscriptionSubscriberSQL() As String
        Dim sql As New StringBuilder
        With sql
            .AppendLine("update NewsLetterSystem_CategorySubscriber")
            .AppendLine("set")
            .AppendLine("status_id = " & intActive.ToString)
            .AppendLine("where")
            .AppendLine("subscriber_id in")
            .AppendLine("(")
            .AppendLine("select S.subscriber_id")
            .AppendLine("from")
            .AppendLine("NewsLetterSystem_Subscriber as S")
            .AppendLine("where")
            .AppendLine("S.subscriber_email in")
            .AppendLine("(")
            .AppendLine("select i.[email address] COLLATE database_default")
            .AppendLine("from")
            .AppendLine(tableName & " as i")
            .AppendLine(") and")
            .AppendLine("S.[user_id] = " & intUserID.ToString & " and")
            .AppendLine("S.status_id = " & intActive.ToString & " and")
            .AppendLine("S.subscriber_id in")
            .AppendLine("(")
            .AppendLine("select CS.subscriber_id")
            .AppendLine("from")
            .AppendLine("NewsLetterSystem_CategorySubscriber as CS")
            .AppendLine("where")
            .AppendLine("CS.category_id = " & intSubscriptionID.ToString)
            .AppendLine("and CS.status_id = " & intDeleted.ToString)
            .AppendLine(")")
            .AppendLine(") and")
            .AppendLine("category_id = " & intSubscriptionID.ToString)
            .AppendLine("and status_id = " & intDeleted.ToString)

        End With

        Return sql.ToString
    End Function

    ''' <summary>
    ''' Builds an INSERT that creates an active link to this category for every existing, not
    ''' permanently deleted subscriber in the file. The left join with "T.subscriber_id Is null"
    ''' skips subscribers that already have any link row for the category, whatever its status.
    ''' </summary>
    Private Function strInsertExistSubscriptionSubscriberSQL() As String
        Dim sql As New StringBuilder
        With sql
            .AppendLine("insert into NewsLetterSystem_CategorySubscriber (category_id, subscriber_id, added_date, status_id)")
            .AppendLine("select " & intSubscriptionID.ToString & ", tmp.subscriber_id, getdate()," & intActive.ToString)
            .AppendLine("from")
            .AppendLine("(")
            .AppendLine("SELECT  S.subscriber_id, S.[user_id], S.[status_id],S.subscriber_email FROM")
            .AppendLine("NewsLetterSystem_Subscriber as S ")
            .AppendLine("inner Join")
            .AppendLine(tableName & " as i")
            .AppendLine("on s.subscriber_email = i.[Email Address] COLLATE database_default")
            .AppendLine("where")
            .AppendLine("S.[user_id] = " & intUserID.ToString & " and")
            .AppendLine("S.[status_id] <> " & intPermanentlyDeleted.ToString)
            .AppendLine(")as tmp")
            .AppendLine("Left Join")
            .AppendLine("(")
            .AppendLine("select CS.subscriber_id ,CS.category_ID")
            .AppendLine("from")
            .AppendLine("NewsLetterSystem_CategorySubscriber as CS")
            .AppendLine("where")
            .AppendLine("CS.category_id = " & intSubscriptionID.ToString)
            .AppendLine(") as T on  tmp.subscriber_id = T.subscriber_id")
            .AppendLine("where T.subscriber_id Is null")

        End With

        Return sql.ToString

    End Function

    ''' <summary>
    ''' Builds an INSERT of new subscribers from the staging rows. The target column list follows
    ''' the file's recognised headers, and user, status, date and country columns are appended.
    ''' </summary>
    Private Function strInsertSubscriberSQL(ByVal strPhyscialPath As String, ByVal strFileName As String) As String
        Dim dr As OleDbDataReader = drGetImportHeader(strPhyscialPath, strFileName)
        Dim strTableName As String = ""
        Dim strHeader As String = ""
        Dim strValue As String = ""
        Dim strName As String = ""
        Dim blnCountryExist As Boolean = False
        Dim sql As New StringBuilder
        Dim i As Integer = 0

        Try

            For i = 0 To dr.FieldCount - 1
                strName = dr.GetName(i).ToString.ToLower
                If strName = "email address" Then
                    strHeader &= "subscriber_email,"
                    strValue &= "[email address],"
                ElseIf strName = "first name" Then
                    strHeader &= "first_name,"
                    strValue &= "[first name],"
                ElseIf strName = "middle name" Then
                    strHeader &= "middle_name,"
                    strValue &= "[middle name],"
                ElseIf strName = "last name" Then
                    strHeader &= "last_name,"
                    strValue &= "[last name],"
                ElseIf strName = "job title" Then
                    strHeader &= "job_title,"
                    strValue &= "[job title],"
                ElseIf strName = "company name" Then
                    strHeader &= "company_name,"
                    strValue &= "[company name],"
                ElseIf strName = "home phone" Then
                    strHeader &= "home_phone,"
                    strValue &= "[home phone],"
                ElseIf strName = "address1" Then
                    strHeader &= "address1,"
                    strValue &= "[address1],"
                ElseIf strName = "address2" Then
                    strHeader &= "address2,"
                    strValue &= "[address2],"
                ElseIf strName = "address3" Then
                    strHeader &= "address3,"
                    strValue &= "[address3],"
                ElseIf strName = "city" Then
                    strHeader &= "city,"
                    strValue &= "[city],"
                ElseIf strName = "state" Then
                    strHeader &= "state,"
                    strValue &= "[state],"
                ElseIf strName = "country" Then
                    ' Country is not copied as text. It only switches the country_id value to the
                    ' lookup below.
                    blnCountryExist = True
                ElseIf strName = "postal code" Then
                    strHeader &= "postal_code,"
                    strValue &= "[postal code],"
                ElseIf strName = "sub postal code" Then
                    strHeader &= "sub_post_code,"
                    strValue &= "[sub postal code],"
                ElseIf strName = "custom field1" Then
                    strHeader &= "custom_field1,"
                    strValue &= "[custom field1],"
                ElseIf strName = "custom field2" Then
                    strHeader &= "custom_field2,"
                    strValue &= "[custom field2],"
                ElseIf strName = "custom field3" Then
                    strHeader &= "custom_field3,"
                    strValue &= "[custom field3],"
                End If
            Next

            strHeader &= "[user_id], status_id, subscriber_date_added, country_id"

            If blnCountryExist = False Then
                ' The subscriber status is written as minus the subscription id, for example -42
                ' for subscription 42. This marks the rows inserted by this import so
                ' strInsertNewSubscriptionSubscriberSQL can find them. Without a country column,
                ' country_id is 0.
                strValue &= intUserID.ToString & ", -" & intSubscriptionID.ToString & ", getdate(), 0"
            Else
                ' "country_id= case ..." is a column alias in the SELECT list. It yields the
                ' joined Country id, or 0 when no name matched.
                strValue &= intUserID.ToString & ", -" & intSubscriptionID.ToString & ", getdate(), " & "country_id= case when country_id is null then 0 else country_id end"
                strTableName &= "left join NewsLetterSystem_Country as Country on i.[country] COLLATE database_default = Country.country"
            End If

            With sql
                .AppendLine("insert into")
                .AppendLine("NewsLetterSystem_Subscriber(" & strHeader & ")")

                .AppendLine("Select " & strValue & " from")
                .AppendLine(tableName & " as i")

                .AppendLine(strTableName)

                .AppendLine("Left Join")
                .AppendLine("(")
                .AppendLine("Select S.subscriber_email")
                .AppendLine("from")
                .AppendLine("NewsLetterSystem_Subscriber as S")
                .AppendLine("where")
                .AppendLine("S.[user_id] = " & intUserID.ToString & " and ")
                .AppendLine("S.[status_id] <> " & intPermanentlyDeleted.ToString)
                ' The anti-join leaves only emails this user does not already have, ignoring
                ' permanently deleted rows. Such emails therefore get a fresh subscriber row.
                .AppendLine(") as sub on i.[Email Address] COLLATE database_default = sub.subscriber_email")
                .AppendLine("where sub.subscriber_email is null")
                ' Invalid emails are not inserted. intGetInValidSubscriber reports them instead.
                .AppendLine("and dbo.isvalidemail(i.[Email Address]) = 1")
            End With
        Finally
            dr.Close()
        End Try

        Return sql.ToString

    End Function

    ''' <summary>
    ''' Builds one batch of two statements. It first links every subscriber of this user that
    ''' carries the negative-id marker to the category as active, then sets the marker rows' status
    ''' to active. The order matters because the insert finds the new rows through the marker.
    ''' </summary>
    Private Function strInsertNewSubscriptionSubscriberSQL() As String
        Dim sql As New StringBuilder
        With sql
            .AppendLine("insert into NewsLetterSystem_CategorySubscriber")
            .AppendLine("(category_id, subscriber_id, added_date, status_id)")
            .AppendLine("select " & intSubscriptionID.ToString & ", S.subscriber_id, getdate(), " & intActive.ToString)
            .AppendLine("from")
            .AppendLine("NewsLetterSystem_Subscriber as S")
            .AppendLine("where")
            .AppendLine("S.[user_id] = " & intUserID.ToString & " and")
            .AppendLine("S.status_id = -" & intSubscriptionID.ToString)
            .AppendLine("update NewsLetterSystem_Subscriber set status_id = " & intActive.ToString & " where status_id = -" & intSubscriptionID.ToString)
        End With

        Return sql.ToString

    End Function

    ''' <summary>
    ''' Runs a scalar query and converts the first column of the first row to Integer. The
    ''' connection is closed whether or not the query succeeds.
    ''' </summary>
    Private Function intGetCount(ByVal strSQL As String) As Integer
        Dim sqlConnection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString.ToString)
        Dim cm As New SqlCommand(strSQL, sqlConnection)
        Dim intRowAffected As Integer
        cm.CommandTimeout = 1200

        Try
            sqlConnection.Open()
            intRowAffected = CType(cm.ExecuteScalar, Integer)
        Finally
            If sqlConnection.State = ConnectionState.Open Then
                sqlConnection.Close()
            End If
        End Try

        Return intRowAffected

    End Function

    Private Function strSubscriberCountSQL(ByVal intStatus As Integer) As String
        Dim sql As New StringBuilder
        With sql
            .AppendLine("select count(*) as unsubscriber_no")
            .AppendLine("from")
            .AppendLine(tableName & " as i")
            ' The WHERE conditions on S discard unmatched rows, so the left join counts only file
            ' rows with a subscriber of this user in the given status. The alias unsubscriber_no
            ' is used for both statuses.
            .AppendLine("left join NewsLetterSystem_subscriber as S on i.[email address] COLLATE database_default = S.subscriber_email")
            .AppendLine("where")
            .AppendLine("S.status_id = " & intStatus.ToString)
            .AppendLine("and S.user_id = " & intUserID.ToString)
        End With

        Return sql.ToString
    End Function

    ''' <summary>
    ''' Builds a batch that drops the staging table only when information_schema lists exactly one
    ''' table with that name, so it can run after a failed or skipped create.
    ''' </summary>
    Private Function strDeleteTableSQL() As String
        'delete table if it exist
        Dim sql As New StringBuilder
        With sql

            .AppendLine("declare @tableCount int")
            .AppendLine("select @tableCount = Count(table_name)")
            .AppendLine("from information_schema.tables")
            .AppendLine("where table_name='" & tableName & "'")
            .AppendLine("if @tableCount=1")
            .AppendLine("Begin")
            .AppendLine("drop table " & tableName)
            .AppendLine("End")
        End With

        Return sql.ToString
    End Function

    ''' <summary>
    ''' Records a peak entry for the current user after each Add. It relies on intUserID having been
    ''' set in Page_Load.
    ''' </summary>
    Private Sub AddPeakRecord()
        Spread.Manager.PeakSubscriberM.intAddPeakRecord(intUserID)
    End Sub

End Class
