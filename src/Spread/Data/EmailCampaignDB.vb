Namespace Data
    ''' <summary>
    ''' Data access for campaigns and their category and subscriber links. Every call goes to a
    ''' stored procedure named by string. SqlClient binds stored procedure parameters by name, so
    ''' the order of the Add calls does not matter, but each name must match the procedure. Each
    ''' method builds its own connection from the "DefConnStr" connection string outside any Try, so
    ''' a missing or bad entry throws to the caller even in methods that otherwise return -1.
    ''' </summary>
    Public Class EmailCampaignDB
        Public Shared Function intAddCampaign(ByVal strCampaignName As String, ByVal strCampaignEmail As String, ByVal strCampaignFrom As String, ByVal strCampaignSubject As String, ByVal intTextFormat As Integer, ByVal strTextCoding As String, ByVal strCampaignGreet As String, ByVal strCampaignContent As String, ByVal strCampaignSignature As String, ByVal dDateCreated As Date, ByVal dSchedule As Date, ByVal intUserID As Integer, ByVal intCssID As Integer, ByVal intTemplateID As Integer, ByVal intRegularInterval As Integer, ByVal intStatusID As Integer) As Integer

            ' A new SqlConnection per call stays cheap because SqlClient pools connections by
            ' connection string. The Close in Finally hands the physical connection back to the
            ' pool rather than dropping it.
            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            ' The procedure name is matched against the database character for character. If
            ' either side is renamed, every call fails inside the Try and returns -1.
            Dim cmdDb As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_AddCampaign", conn)
            ' Without StoredProcedure, the name would run as a plain text batch and the named
            ' parameters below would never reach the procedure.
            cmdDb.CommandType = CommandType.StoredProcedure

            ' Output only: no value is sent, and the procedure fills it in.
            Dim paramEmailCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramEmailCampaignID.Direction = ParameterDirection.Output
            ' The procedure must assign @CampaignID. If it is left unassigned, Value comes back as
            ' DBNull, which cannot become the Integer this method returns.
            cmdDb.Parameters.Add(paramEmailCampaignID)

            ' With no size given, SqlClient sizes NVarChar parameters from the length of the
            ' value.
            Dim paramEmailCampaignName As New SqlClient.SqlParameter("@CampaignName", SqlDbType.NVarChar)
            paramEmailCampaignName.Value = strCampaignName
            cmdDb.Parameters.Add(paramEmailCampaignName)

            Dim paramEmailCampaignEmail As New SqlClient.SqlParameter("@CampaignEmail", SqlDbType.NVarChar)
            paramEmailCampaignEmail.Value = strCampaignEmail
            cmdDb.Parameters.Add(paramEmailCampaignEmail)

            Dim paramEmailCampaignFrom As New SqlClient.SqlParameter("@CampaignFrom", SqlDbType.NVarChar)
            paramEmailCampaignFrom.Value = strCampaignFrom
            cmdDb.Parameters.Add(paramEmailCampaignFrom)

            Dim paramEmailCampaignSubject As New SqlClient.SqlParameter("@CampaignSubject", SqlDbType.NVarChar)
            paramEmailCampaignSubject.Value = strCampaignSubject
            cmdDb.Parameters.Add(paramEmailCampaignSubject)

            ' The format code goes through unchecked. Zero, negative or unknown values all reach
            ' the procedure as they are, and only the procedure can reject them.
            Dim paramEmailTextFormat As New SqlClient.SqlParameter("@TextFormat", SqlDbType.Int)
            paramEmailTextFormat.Value = intTextFormat
            cmdDb.Parameters.Add(paramEmailTextFormat)

            ' Text coding is NVarChar here, while both intUpdateCampaignContent overloads send the
            ' same field as VarChar.
            Dim paramEmailCampaignTextCoding As New SqlClient.SqlParameter("@TextCoding", SqlDbType.NVarChar)
            paramEmailCampaignTextCoding.Value = strTextCoding
            cmdDb.Parameters.Add(paramEmailCampaignTextCoding)

            Dim paramEmailCampaignGreet As New SqlClient.SqlParameter("@CampaignGreet", SqlDbType.NVarChar)
            paramEmailCampaignGreet.Value = strCampaignGreet
            cmdDb.Parameters.Add(paramEmailCampaignGreet)

            ' Content and signature go as NText, which carries large Unicode text. The strings are
            ' sent whole, with no size set on this side.
            Dim paramEmailCampaignContent As New SqlClient.SqlParameter("@CampaignContent", SqlDbType.NText)
            paramEmailCampaignContent.Value = strCampaignContent
            cmdDb.Parameters.Add(paramEmailCampaignContent)

            Dim paramEmailCampaignSignature As New SqlClient.SqlParameter("@CampaignSignature", SqlDbType.NText)
            paramEmailCampaignSignature.Value = strCampaignSignature
            cmdDb.Parameters.Add(paramEmailCampaignSignature)

            ' A VB Date left at its default value lies below the range of SQL DateTime. Execution
            ' then fails inside the Try, and the method returns -1.
            Dim paramEmailCDateCreated As New SqlClient.SqlParameter("@CDateCreated", SqlDbType.DateTime)
            paramEmailCDateCreated.Value = dDateCreated
            cmdDb.Parameters.Add(paramEmailCDateCreated)

            ' dSchedule carries the time of day as well. SQL DateTime keeps it only to about a
            ' three-hundredth of a second.
            Dim paramEmailCampaignSchedule As New SqlClient.SqlParameter("@Schedule", SqlDbType.DateTime)
            paramEmailCampaignSchedule.Value = dSchedule
            cmdDb.Parameters.Add(paramEmailCampaignSchedule)

            Dim paramEmailCampaignUserID As New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
            paramEmailCampaignUserID.Value = intUserID
            cmdDb.Parameters.Add(paramEmailCampaignUserID)

            ' The CSS, template and user IDs go as plain integers. A zero or an ID with no
            ' matching row is refused or accepted by the procedure, not by this method.
            Dim paramCssID As New SqlClient.SqlParameter("@CssID", SqlDbType.Int)
            paramCssID.Value = intCssID
            cmdDb.Parameters.Add(paramCssID)

            Dim paramEmailCampaignTemplateID As New SqlClient.SqlParameter("@TemplateID", SqlDbType.Int)
            paramEmailCampaignTemplateID.Value = intTemplateID
            cmdDb.Parameters.Add(paramEmailCampaignTemplateID)

            Dim paramEmailCampaignRegularInterval As New SqlClient.SqlParameter("@RegularInterval", SqlDbType.Int)
            paramEmailCampaignRegularInterval.Value = intRegularInterval
            cmdDb.Parameters.Add(paramEmailCampaignRegularInterval)

            Dim paramEmailCampaignStatusID As New SqlClient.SqlParameter("@StatusID", SqlDbType.Int)
            paramEmailCampaignStatusID.Value = intStatusID
            cmdDb.Parameters.Add(paramEmailCampaignStatusID)

            Try
                ' Open sits inside the Try, so an unreachable server ends on the -1 path. A
                ' missing connection string entry throws earlier, at the New above.
                conn.Open()
                ' Success is judged only by the absence of an exception. The method's result comes
                ' from the output parameter.
                cmdDb.ExecuteNonQuery()

            Catch ex As Exception

                ' Finally still runs after this Return, so the connection is closed on failure
                ' too.
                Return -1
            Finally
                ' When Open itself threw, State is still Closed, so this branch is skipped and
                ' Close runs only on a connection that actually opened.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End Try
            ' Output parameters are filled once ExecuteNonQuery completes, so the value is still
            ' readable after the connection is closed. Returning the Object value as Integer
            ' relies on implicit conversion, which needs Option Strict off.
            Return paramEmailCampaignID.Value
        End Function

        ''' <summary>
        ''' Returns whatever result sets the procedure gives for one user. There is no Try here.
        ''' Fill opens and closes the connection itself, and any database error reaches the caller
        ''' rather than a -1.
        ''' </summary>
        Public Shared Function dsGetSingleUserCampaign(ByVal intUserID As Integer) As DataSet

            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            ' Giving the adapter the procedure name and the connection builds its SelectCommand,
            ' which the following lines set up and fill with parameters.
            Dim sqlDa As New SqlClient.SqlDataAdapter("NewsLetterSystem_EmailCampaignDB_GetSingleUserEmailCampaign", conn)
            sqlDa.SelectCommand.CommandType = CommandType.StoredProcedure

            ' The user ID is the only filter sent. Which campaigns belong to that user is decided
            ' entirely inside the procedure.
            Dim paramEmailCampaignUserID As New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
            paramEmailCampaignUserID.Value = intUserID
            sqlDa.SelectCommand.Parameters.Add(paramEmailCampaignUserID)

            Dim ds As New DataSet
            ' Each result set the procedure returns becomes its own table, named Table, Table1 and
            ' so on. A procedure with two SELECTs gives ds.Tables.Count = 2.
            sqlDa.Fill(ds)

            ' When the procedure returns its result set, a user without campaigns shows up as a
            ' table with zero rows, not as Nothing.
            Return ds

        End Function

        ''' <summary>
        ''' All campaigns. Error behaviour is the same as dsGetSingleUserCampaign: exceptions from
        ''' Fill propagate.
        ''' </summary>
        Public Shared Function dsGetCampaign() As DataSet

            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            ' No parameters are added, so the procedure's own query alone decides which campaigns
            ' come back.
            Dim sqlDa As New SqlClient.SqlDataAdapter("NewsLetterSystem_EmailCampaignDB_GetAllEmailCampaign", conn)
            sqlDa.SelectCommand.CommandType = CommandType.StoredProcedure

            Dim ds As New DataSet
            ' A call with no matching data still returns a DataSet. Callers should check
            ' Tables.Count and Rows.Count before indexing into it.
            sqlDa.Fill(ds)

            Return ds
        End Function

        ''' <summary>
        ''' Looks up campaigns by name together with a user ID. How the two values combine in the
        ''' match is up to the procedure. Like the other readers, it has no Try, so errors from Fill
        ''' reach the caller.
        ''' </summary>
        Public Shared Function dsGetCampaign(ByVal campaignName As String, ByVal userID As Integer) As DataSet
            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim sqlDa As New SqlClient.SqlDataAdapter("NewsLetterSystem_EmailCampaignDB_GetCampaignByName", conn)
            sqlDa.SelectCommand.CommandType = CommandType.StoredProcedure

            ' Size 250: a longer name is cut to 250 characters before it is sent, so the lookup
            ' uses the truncated name.
            Dim paramCampaignName As New SqlClient.SqlParameter("@CampaignName", SqlDbType.NVarChar, 250)
            paramCampaignName.Value = campaignName
            sqlDa.SelectCommand.Parameters.Add(paramCampaignName)
            ' This parameter is named @userID, while other methods here use @UserID. The name goes
            ' to the server as written here, and the procedure's declaration must accept it.
            Dim paramUserID As New SqlClient.SqlParameter("@userID", SqlDbType.Int)
            paramUserID.Value = userID
            sqlDa.SelectCommand.Parameters.Add(paramUserID)

            Dim ds As New DataSet
            ' A name that matches nothing still yields a DataSet, so emptiness shows only through
            ' its table and row counts.
            sqlDa.Fill(ds)

            Return ds
        End Function

        ''' <summary>
        ''' Fetches by campaign ID. Exceptions from Fill propagate to the caller.
        ''' </summary>
        Public Shared Function dsGetCampaign(ByVal intCampaignID As Integer) As DataSet

            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            ' This overload reads one campaign through its own procedure. Overload resolution
            ' picks it for a single Integer argument, and dsGetSingleUserCampaign serves the
            ' user-ID lookup.
            Dim sqlDa As New SqlClient.SqlDataAdapter("NewsLetterSystem_EmailCampaignDB_GetSingleCampaign", conn)
            sqlDa.SelectCommand.CommandType = CommandType.StoredProcedure

            Dim paramEmailCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            ' Any Integer is sent unchecked. An ID of 0 or a negative one simply finds no row,
            ' unless the procedure treats it otherwise.
            paramEmailCampaignID.Value = intCampaignID
            sqlDa.SelectCommand.Parameters.Add(paramEmailCampaignID)

            Dim ds As New DataSet
            ' An unknown ID does not throw here. It comes back as result tables without rows, so
            ' check Rows.Count before reading Rows(0).
            sqlDa.Fill(ds)

            Return ds
        End Function

        ''' <summary>
        ''' Sets the campaign's status and returns the affected row count, or -1 on exception.
        ''' ExecuteNonQuery also reports -1 when the procedure turns row counts off, so -1 alone
        ''' does not prove failure. A result of 0 means the procedure changed no rows.
        ''' </summary>
        Public Shared Function intUpdateCampaignStatus(ByVal intCampaignID As Integer, ByVal intCampaignStatusID As Integer) As Integer
            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            ' The procedure name must stay spelled exactly as the database has it, since the
            ' string is the only link between this method and the procedure.
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_UpdateCampaginStatusID", conn)
            command.CommandType = CommandType.StoredProcedure

            Dim paramCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramCampaignID.Value = intCampaignID
            command.Parameters.Add(paramCampaignID)

            Dim paramCampaignStatusID As New SqlClient.SqlParameter("@CampaignStatusID", SqlDbType.Int)
            paramCampaignStatusID.Value = intCampaignStatusID
            command.Parameters.Add(paramCampaignStatusID)

            ' Starting at 0 means a normal run returns exactly what ExecuteNonQuery reported. The
            ' Catch returns -1 directly and never reads this variable.
            Dim intAffectedRow As Integer = 0
            Try
                conn.Open()
                ' ExecuteNonQuery adds up the rows touched by every statement in the procedure,
                ' triggers included. One campaign row updated plus a trigger that inserts two more
                ' rows reports 3.
                intAffectedRow = command.ExecuteNonQuery()

            Catch ex As Exception
                Return -1
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                ' Setting the locals to Nothing only drops these references. The connection was
                ' already closed just above, and nothing is disposed here.
                command = Nothing
                conn = Nothing
            End Try
            ' One matched campaign normally gives 1 here, and a campaign ID with no row gives 0,
            ' which is not treated as an error.
            Return intAffectedRow
        End Function

        ''' <summary>
        ''' Overwrites the editable campaign fields in one call. Text format, text coding and status
        ''' are not passed. Status has intUpdateCampaignStatus, and format and coding go through
        ''' intUpdateCampaignContent.
        ''' </summary>
        Public Shared Function intUpdateCampaign(ByVal intCampaignID As Integer, ByVal strCampaignName As String, ByVal strCampaignEmail As String, ByVal strCampaignFrom As String, ByVal strCampaignSubject As String, ByVal strCampaignGreet As String, ByVal strCampaignContent As String, ByVal strCampaignSignature As String, ByVal dDateCreated As Date, ByVal dSchedule As Date, ByVal intUserID As Integer, ByVal intCssID As Integer, ByVal intTemplateID As Integer, ByVal intRegularInterval As Integer) As Integer

            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            ' Each call sends every editable field. A caller who means to keep a field unchanged
            ' has to pass its current value, since no parameter here is optional.
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_UpdateEmailCampaign", conn)
            command.CommandType = CommandType.StoredProcedure

            ' @CampaignID picks the row. All the other values are the new contents for that row.
            Dim paramEmailCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramEmailCampaignID.Value = intCampaignID
            command.Parameters.Add(paramEmailCampaignID)

            Dim paramEmailCampaignName As New SqlClient.SqlParameter("@CampaignName", SqlDbType.NVarChar)
            paramEmailCampaignName.Value = strCampaignName
            command.Parameters.Add(paramEmailCampaignName)

            Dim paramEmailCampaignEmail As New SqlClient.SqlParameter("@CampaignEmail", SqlDbType.NVarChar)
            paramEmailCampaignEmail.Value = strCampaignEmail
            command.Parameters.Add(paramEmailCampaignEmail)

            Dim paramEmailCampaignFrom As New SqlClient.SqlParameter("@CampaignFrom", SqlDbType.NVarChar)
            paramEmailCampaignFrom.Value = strCampaignFrom
            command.Parameters.Add(paramEmailCampaignFrom)

            Dim paramEmailCampaignSubject As New SqlClient.SqlParameter("@CampaignSubject", SqlDbType.NVarChar)
            paramEmailCampaignSubject.Value = strCampaignSubject
            command.Parameters.Add(paramEmailCampaignSubject)

            Dim paramEmailCampaignGreet As New SqlClient.SqlParameter("@CampaignGreet", SqlDbType.NVarChar)
            paramEmailCampaignGreet.Value = strCampaignGreet
            command.Parameters.Add(paramEmailCampaignGreet)

            Dim paramEmailCampaignContent As New SqlClient.SqlParameter("@CampaignContent", SqlDbType.NText)
            paramEmailCampaignContent.Value = strCampaignContent
            command.Parameters.Add(paramEmailCampaignContent)

            ' The signature goes as NVarChar with no size. As with the other unsized strings,
            ' SqlClient takes the length from the value itself.
            Dim paramEmailCampaignSignature As New SqlClient.SqlParameter("@CampaignSignature", SqlDbType.NVarChar)
            paramEmailCampaignSignature.Value = strCampaignSignature
            command.Parameters.Add(paramEmailCampaignSignature)

            ' Both dates are sent exactly as given, so a caller editing only the text still has to
            ' supply the stored creation and schedule dates.
            Dim paramEmailCDateCreated As New SqlClient.SqlParameter("@CDateCreated", SqlDbType.DateTime)
            paramEmailCDateCreated.Value = dDateCreated
            command.Parameters.Add(paramEmailCDateCreated)

            Dim paramEmailCampaignSchedule As New SqlClient.SqlParameter("@Schedule", SqlDbType.DateTime)
            paramEmailCampaignSchedule.Value = dSchedule
            command.Parameters.Add(paramEmailCampaignSchedule)

            Dim paramEmailCampaignUserID As New SqlClient.SqlParameter("@UserID", SqlDbType.Int)
            paramEmailCampaignUserID.Value = intUserID
            command.Parameters.Add(paramEmailCampaignUserID)

            Dim paramCssID As New SqlClient.SqlParameter("@CssID", SqlDbType.Int)
            paramCssID.Value = intCssID
            command.Parameters.Add(paramCssID)

            Dim paramEmailCampaignTemplateID As New SqlClient.SqlParameter("@TemplateID", SqlDbType.Int)
            paramEmailCampaignTemplateID.Value = intTemplateID
            command.Parameters.Add(paramEmailCampaignTemplateID)

            Dim paramEmailCampaignRegularInterval As New SqlClient.SqlParameter("@RegularInterval", SqlDbType.Int)
            paramEmailCampaignRegularInterval.Value = intRegularInterval
            command.Parameters.Add(paramEmailCampaignRegularInterval)

            ' The row count has the same meaning as in intUpdateCampaignStatus: -1 comes from a
            ' caught exception or from counts being turned off.
            Dim intAffectedRow As Integer = 0
            Try
                conn.Open()
                ' Any failure, from Open through execution, lands in the Catch and becomes -1. A
                ' run where the procedure changes no row returns 0.
                intAffectedRow = command.ExecuteNonQuery()

            Catch ex As Exception
                Return -1
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End Try
            ' A normal run returns the count reported for all statements in the procedure, for
            ' example 1 when one campaign row was updated.
            Return intAffectedRow
        End Function

        ''' <summary>
        ''' Updates only content, format, coding and language, stamped with dDate. It is declared
        ''' without As, so it returns an Object holding either the Integer row count or -1.
        ''' </summary>
        Public Shared Function intUpdateCampaignContent(ByVal intCampaignID As Integer, ByVal intTextFormat As Integer, ByVal strTextCoding As String, ByVal strContent As String, ByVal dDate As Date, ByVal strLanguage As String)

            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            ' This overload calls a procedure that receives only content, format, coding, date and
            ' language, so the campaign's other columns are not sent at all.
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_UpdateCampaignContentOnly", conn)
            command.CommandType = CommandType.StoredProcedure

            Dim paramCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramCampaignID.Value = intCampaignID
            command.Parameters.Add(paramCampaignID)

            Dim paramTextFormat As New SqlClient.SqlParameter("@TextFormat", SqlDbType.Int)
            paramTextFormat.Value = intTextFormat
            command.Parameters.Add(paramTextFormat)

            ' VarChar sends the coding text in a single-byte code page. Characters that code page
            ' cannot hold may not reach the server unchanged.
            Dim paramTextCoding As New SqlClient.SqlParameter("@TextCoding", SqlDbType.VarChar)
            paramTextCoding.Value = strTextCoding
            command.Parameters.Add(paramTextCoding)

            ' The content goes as NText with no size, so a large body is sent whole.
            Dim paramContent As New SqlClient.SqlParameter("@Content", SqlDbType.NText)
            paramContent.Value = strContent
            command.Parameters.Add(paramContent)

            ' dDate is stamped on the change as given. The default Date value falls outside SQL
            ' DateTime and ends on the -1 path.
            Dim paramDate As New SqlClient.SqlParameter("@Date", SqlDbType.DateTime)
            paramDate.Value = dDate
            command.Parameters.Add(paramDate)

            Dim paramLanguage As New SqlClient.SqlParameter("@Language", SqlDbType.VarChar)
            ' An empty or Nothing language is sent as SQL NULL. IIf evaluates both branches, which
            ' has no side effects here.
            paramLanguage.Value = IIf(String.IsNullOrEmpty(strLanguage), DBNull.Value, strLanguage)
            command.Parameters.Add(paramLanguage)

            Dim intAffectedRow As Integer = 0
            Try
                conn.Open()
                ' The count is reported for the whole procedure, so extra statements or triggers
                ' inside it raise the number beyond the one campaign row.
                intAffectedRow = command.ExecuteNonQuery()

            Catch ex As Exception
                Return -1
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End Try
            ' The Integer is boxed into the Object result. Callers get, for example, 1 for one
            ' updated row or -1 on failure, and must convert it before doing arithmetic on it.
            Return intAffectedRow
        End Function

        ''' <summary>
        ''' Overload that also covers sender, subject, greeting and signature, through a different
        ''' procedure than the shorter overload.
        ''' </summary>
        Public Shared Function intUpdateCampaignContent(ByVal intCampaignID As Integer, ByVal strCampaignEmail As String, ByVal strCampaignFrom As String, ByVal strCampaignSubject As String, ByVal intTextFormat As Integer, ByVal strTextCoding As String, ByVal strCampaignGreet As String, ByVal strCampaignContent As String, ByVal strCampaignSignature As String, ByVal dDateCreated As Date, ByVal strLanguage As String) As Integer


            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            ' This overload uses a procedure separate from the shorter one, and its name must
            ' match the database exactly.
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_UpdateCampaignContent", conn)
            command.CommandType = CommandType.StoredProcedure

            Dim paramEmailCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramEmailCampaignID.Value = intCampaignID
            command.Parameters.Add(paramEmailCampaignID)

            ' Sender address, sender name and subject go as unsized NVarChar, so each string is
            ' sent at its full length.
            Dim paramEmailCampaignEmail As New SqlClient.SqlParameter("@CampaignEmail", SqlDbType.NVarChar)
            paramEmailCampaignEmail.Value = strCampaignEmail
            command.Parameters.Add(paramEmailCampaignEmail)

            Dim paramEmailCampaignFrom As New SqlClient.SqlParameter("@CampaignFrom", SqlDbType.NVarChar)
            paramEmailCampaignFrom.Value = strCampaignFrom
            command.Parameters.Add(paramEmailCampaignFrom)

            Dim paramEmailCampaignSubject As New SqlClient.SqlParameter("@CampaignSubject", SqlDbType.NVarChar)
            paramEmailCampaignSubject.Value = strCampaignSubject
            command.Parameters.Add(paramEmailCampaignSubject)

            Dim paramEmailTextFormat As New SqlClient.SqlParameter("@TextFormat", SqlDbType.Int)
            paramEmailTextFormat.Value = intTextFormat
            command.Parameters.Add(paramEmailTextFormat)

            ' As in the shorter overload, text coding is VarChar here, unlike the NVarChar that
            ' intAddCampaign uses for the same field.
            Dim paramEmailCampaignTextCoding As New SqlClient.SqlParameter("@TextCoding", SqlDbType.VarChar)
            paramEmailCampaignTextCoding.Value = strTextCoding
            command.Parameters.Add(paramEmailCampaignTextCoding)

            Dim paramEmailCampaignGreet As New SqlClient.SqlParameter("@CampaignGreet", SqlDbType.NVarChar)
            paramEmailCampaignGreet.Value = strCampaignGreet
            command.Parameters.Add(paramEmailCampaignGreet)

            Dim paramEmailCampaignContent As New SqlClient.SqlParameter("@CampaignContent", SqlDbType.NText)
            paramEmailCampaignContent.Value = strCampaignContent
            command.Parameters.Add(paramEmailCampaignContent)

            ' The signature is NText in this overload, the same as in intAddCampaign, while
            ' intUpdateCampaign sends it as NVarChar.
            Dim paramEmailCampaignSignature As New SqlClient.SqlParameter("@CampaignSignature", SqlDbType.NText)
            paramEmailCampaignSignature.Value = strCampaignSignature
            command.Parameters.Add(paramEmailCampaignSignature)

            ' The date goes under the @CDateCreated name. Any use the procedure makes of it is
            ' fixed inside the procedure, not here.
            Dim paramEmailCDateCreated As New SqlClient.SqlParameter("@CDateCreated", SqlDbType.DateTime)
            paramEmailCDateCreated.Value = dDateCreated
            command.Parameters.Add(paramEmailCDateCreated)

            Dim paramLanguage As New SqlClient.SqlParameter("@Language", SqlDbType.VarChar)
            ' Unlike the shorter overload, the language is passed unchanged. An empty string stays
            ' an empty string. With Nothing, the parameter counts as not supplied, so the
            ' procedure's default applies or the call fails and returns -1.
            paramLanguage.Value = strLanguage
            command.Parameters.Add(paramLanguage)


            Dim intAffectedRow As Integer = 0
            Try
                conn.Open()
                ' Errors from Open or execution return -1. A campaign ID with no matching row
                ' returns 0.
                intAffectedRow = command.ExecuteNonQuery()

            Catch ex As Exception
                Return -1
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End Try
            ' Unlike the shorter overload, this result is typed As Integer, so callers get a
            ' number directly without converting from Object.
            Return intAffectedRow
        End Function

        Public Shared Function intUpdateCampaignName(ByVal intCampaignID As Integer, ByVal strCampaignName As String, ByVal dDate As Date) As Integer

            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_UpdateCampaignName", conn)
            command.CommandType = CommandType.StoredProcedure

            Dim paramEmailCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramEmailCampaignID.Value = intCampaignID
            command.Parameters.Add(paramEmailCampaignID)

            Dim paramEmailCampaignName As New SqlClient.SqlParameter("@CampaignName", SqlDbType.NVarChar)
            paramEmailCampaignName.Value = strCampaignName
            command.Parameters.Add(paramEmailCampaignName)

            Dim paramDate As New SqlClient.SqlParameter("@Date", SqlDbType.DateTime)
            paramDate.Value = dDate
            command.Parameters.Add(paramDate)

            Dim intAffectedRow As Integer = 0
            Try
                conn.Open()
                ' A name the procedure refuses, such as one it finds to be a duplicate, surfaces
                ' only as an exception caught here and returned as -1.
                intAffectedRow = command.ExecuteNonQuery()

            Catch ex As Exception
                Return -1
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End Try
            ' 1 normally means the one campaign was renamed, and 0 means no row matched the ID.
            Return intAffectedRow
        End Function

        ''' <summary>
        ''' Records the last subscriber ID sent for the campaign. This is the only method here that
        ''' logs a failure: it writes the message to the Application event log under the assembly
        ''' name, then returns -1.
        ''' </summary>
        Public Shared Function nUpdateCampaignLastSentSubscrbrs(ByVal nCampaignID As Integer, ByVal nLastSentSubscriber As Integer) As Integer
            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_UpdateCampaignLastSentSubscriber", conn)
            command.CommandType = CommandType.StoredProcedure

            ' Parameters.Add returns the parameter it added, so Value can be set on the same line.
            ' The result matches the three-line form used in the other methods.
            command.Parameters.Add(New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)).Value = nCampaignID
            command.Parameters.Add(New SqlClient.SqlParameter("@LastSentSubscriberID", SqlDbType.Int)).Value = nLastSentSubscriber

            Dim nAffectedRow As Integer = 0
            Try
                conn.Open()
                ' The count follows the same rules as elsewhere: 0 when no campaign row matched,
                ' and higher when statements or triggers in the procedure touch more rows.
                nAffectedRow = command.ExecuteNonQuery()

            Catch ex As Exception
                ' EventLog.WriteEntry with a source name needs that source to exist, or the rights
                ' to register it. If writing the entry fails, that exception leaves the method
                ' instead of -1, and Finally still closes the connection.
                EventLog.WriteEntry(My.Application.Info.AssemblyName, "nUpdateCampaignLastSentSubscrbrs: " & ex.Message)
                ' -1 is returned only after the event log write succeeds. Otherwise the logging
                ' exception takes its place.
                Return -1
            Finally
                ' The single-line If does the same as the block form elsewhere: it closes only a
                ' connection that actually opened.
                If conn.State = ConnectionState.Open Then conn.Close()
            End Try
            Return nAffectedRow
        End Function

        ''' <summary>
        ''' Switches the campaign's template, stamped with dDate. Returns the row count or -1.
        ''' </summary>
        Public Shared Function intUpdateCampaignTemplate(ByVal intCampaignID As Integer, ByVal intTemplateID As Integer, ByVal dDate As Date) As Integer

            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_UpdateCampaignTemplate", conn)
            command.CommandType = CommandType.StoredProcedure

            Dim paramCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramCampaignID.Value = intCampaignID
            command.Parameters.Add(paramCampaignID)

            ' The template ID is not checked here, so 0 or an unknown ID reaches the procedure
            ' unchanged.
            Dim paramTemplateID As New SqlClient.SqlParameter("@TemplateID", SqlDbType.Int)
            paramTemplateID.Value = intTemplateID
            command.Parameters.Add(paramTemplateID)

            Dim paramDate As New SqlClient.SqlParameter("@Date", SqlDbType.DateTime)
            paramDate.Value = dDate
            command.Parameters.Add(paramDate)

            Dim intAffectedRow As Integer = 0
            Try
                conn.Open()
                ' One updated campaign normally reports 1. A campaign ID with no row reports 0,
                ' and an exception reports -1.
                intAffectedRow = command.ExecuteNonQuery()

            Catch ex As Exception
                Return -1
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                ' Clearing the references happens after Close, so the order within Finally does
                ' not affect the connection's state.
                command = Nothing
                conn = Nothing
            End Try
            Return intAffectedRow
        End Function

        ''' <summary>
        ''' Sets the send time and the repeat interval together; both values are always written, so
        ''' callers changing one must pass the current value of the other.
        ''' </summary>
        Public Shared Function intUpdateCampaignSchedule(ByVal intCampaignID As Integer, ByVal dSchedule As Date, ByVal intRegularInterval As Integer) As Integer

            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_UpdateCampaignSchedule", conn)
            command.CommandType = CommandType.StoredProcedure

            Dim paramCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramCampaignID.Value = intCampaignID
            command.Parameters.Add(paramCampaignID)

            ' The schedule date and the interval are always sent together. A default Date falls
            ' outside SQL DateTime and makes the call return -1.
            Dim paramSchedule As New SqlClient.SqlParameter("@Schedule", SqlDbType.DateTime)
            paramSchedule.Value = dSchedule
            command.Parameters.Add(paramSchedule)

            ' The interval is passed as a plain Integer with no range check. Zero or negative
            ' values reach the procedure unchanged.
            Dim paramRegularInterval As New SqlClient.SqlParameter("@RegularInterval", SqlDbType.Int)
            paramRegularInterval.Value = intRegularInterval
            command.Parameters.Add(paramRegularInterval)

            Dim intAffectedRow As Integer = 0
            Try
                conn.Open()
                ' An exception anywhere from Open through execution is caught and turned into -1,
                ' with no logging.
                intAffectedRow = command.ExecuteNonQuery()

            Catch ex As Exception
                Return -1
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End Try
            Return intAffectedRow
        End Function

        ''' <summary>
        ''' Links a category to a campaign with an initial status and the date added. Returns rows
        ''' affected or -1. Whether a repeated link fails or is ignored is decided by the procedure.
        ''' </summary>
        Public Shared Function intAddCategory(ByVal intCampaignID As Integer, ByVal intCategoryID As Integer, ByVal intStatusID As Integer, ByVal dDate As Date) As Integer

            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_AddCampaignCategory", conn)
            command.CommandType = CommandType.StoredProcedure

            Dim paramCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramCampaignID.Value = intCampaignID
            command.Parameters.Add(paramCampaignID)

            Dim paramCategoryID As New SqlClient.SqlParameter("@CategoryID", SqlDbType.Int)
            paramCategoryID.Value = intCategoryID
            command.Parameters.Add(paramCategoryID)

            Dim paramStatusID As New SqlClient.SqlParameter("@StatusID", SqlDbType.Int)
            paramStatusID.Value = intStatusID
            command.Parameters.Add(paramStatusID)

            ' The date goes to the procedure as @DateAdded, and it is the only date sent when the
            ' link is created.
            Dim paramDate As New SqlClient.SqlParameter("@DateAdded", SqlDbType.DateTime)
            paramDate.Value = dDate
            command.Parameters.Add(paramDate)

            Dim intAffectedRow As Integer = 0
            Try
                conn.Open()
                ' A duplicate link that the procedure rejects with an error comes back as -1. One
                ' that it skips quietly comes back as 0.
                intAffectedRow = command.ExecuteNonQuery()

            Catch ex As Exception
                Return -1
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                ' As in the other methods, these assignments only drop local references after the
                ' connection is closed.
                command = Nothing
                conn = Nothing
            End Try
            Return intAffectedRow
        End Function

        ''' <summary>
        ''' Categories still to be sent for a campaign. Exceptions from Fill propagate, including a
        ''' timeout once the extended limit is reached.
        ''' </summary>
        Public Shared Function GetCategoryToBeSent(ByVal intCampaignID As Integer) As DataSet
            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            ' This procedure name has no EmailCampaignDB_ segment, and it is used exactly as
            ' written.
            Dim sqlDa As New SqlClient.SqlDataAdapter("NewsLetterSystem_GetCategoryToBeSent", conn)
            sqlDa.SelectCommand.CommandType = CommandType.StoredProcedure
            ' 240 seconds is eight times the 30-second SqlCommand default. It limits the execution
            ' inside Fill, not the opening of the connection, which has its own timeout in the
            ' connection string.
            sqlDa.SelectCommand.CommandTimeout = 240 ' Extend timeout to 4 mins
            sqlDa.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)).Value = intCampaignID
            Dim ds As New DataSet
            ' If the limit is reached, Fill throws a timeout exception straight to the caller,
            ' since nothing here catches it.
            sqlDa.Fill(ds)
            Return ds
        End Function

        ''' <summary>
        ''' Categories linked to a campaign, with the same extended timeout. There is no error
        ''' handling, so failures reach the caller.
        ''' </summary>
        Public Shared Function dsGetCategory(ByVal intCampaignID As Integer) As DataSet

            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim sqlDa As New SqlClient.SqlDataAdapter("NewsLetterSystem_EmailCampaignDB_GetCategory", conn)
            sqlDa.SelectCommand.CommandType = CommandType.StoredProcedure
            ' The same 240-second execution limit applies here as in GetCategoryToBeSent.
            sqlDa.SelectCommand.CommandTimeout = 240 ' Extend timeout to 4 mins
            Dim paramCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramCampaignID.Value = intCampaignID
            sqlDa.SelectCommand.Parameters.Add(paramCampaignID)

            Dim ds As New DataSet
            ' Each result set the procedure returns becomes a table, so callers read Tables(0) for
            ' the first one.
            sqlDa.Fill(ds)

            Return ds
        End Function

        Public Shared Function intUpdateCampaignCategoryStatus(ByVal intCampaignID As Integer, ByVal intStatusID As Integer, ByVal dDate As Date) As Integer
            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailDB_UpdateCategoryStatus", conn)
            command.CommandType = CommandType.StoredProcedure

            Dim paramEmailCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramEmailCampaignID.Value = intCampaignID
            command.Parameters.Add(paramEmailCampaignID)

            Dim paramStatusID As New SqlClient.SqlParameter("@StatusID", SqlDbType.Int)
            paramStatusID.Value = intStatusID
            command.Parameters.Add(paramStatusID)

            Dim paramSendingStatusTime As New SqlClient.SqlParameter("@SendingStatusTime", SqlDbType.DateTime)
            paramSendingStatusTime.Value = dDate
            command.Parameters.Add(paramSendingStatusTime)

            Dim intAffectedRow As Integer = 0
            Try
                conn.Open()
                ' The count covers every row the procedure changed, so one call over three
                ' category rows would return 3.
                intAffectedRow = command.ExecuteNonQuery()
            Catch ex As Exception
                Return -1
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End Try
            Return intAffectedRow
        End Function

        Public Shared Function intUpdateCampaignCategoryStatus(ByVal intCampaignID As Integer, ByVal intCategoryID As Integer, ByVal intStatusID As Integer, ByVal dDate As Date) As Integer
            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_UpdateCampaignCategoryStatus", conn)
            command.CommandType = CommandType.StoredProcedure

            Dim paramEmailCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramEmailCampaignID.Value = intCampaignID
            command.Parameters.Add(paramEmailCampaignID)

            Dim paramCategoryID As New SqlClient.SqlParameter("@CategoryID", SqlDbType.Int)
            paramCategoryID.Value = intCategoryID
            command.Parameters.Add(paramCategoryID)

            Dim paramStatusID As New SqlClient.SqlParameter("@StatusID", SqlDbType.Int)
            paramStatusID.Value = intStatusID
            command.Parameters.Add(paramStatusID)

            Dim paramEdit As New SqlClient.SqlParameter("@DateEdit", SqlDbType.DateTime)
            paramEdit.Value = dDate
            command.Parameters.Add(paramEdit)

            Dim intAffectedRow As Integer = 0
            Try
                conn.Open()
                ' 0 here means no row matched the campaign and category pair. It is returned as a
                ' normal result, not as -1.
                intAffectedRow = command.ExecuteNonQuery()
            Catch ex As Exception
                Return -1
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                command = Nothing
                conn = Nothing
            End Try
            Return intAffectedRow
        End Function

        ''' <summary>
        ''' Adds one subscriber row for a campaign and category, with its sending status and time.
        ''' Each call opens and closes its own connection, so adding many subscribers costs one
        ''' round trip each.
        ''' </summary>
        Public Shared Function intAddCampaignCategorySubscriber(ByVal intCampaignID As Integer, ByVal intCategoryID As Integer, ByVal intSubscriberID As Integer, ByVal intStatusID As Integer, ByVal dSendingStatusTime As Date) As Integer

            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_AddSubscriber", conn)
            command.CommandType = CommandType.StoredProcedure

            Dim paramCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramCampaignID.Value = intCampaignID
            command.Parameters.Add(paramCampaignID)

            Dim paramCategoryID As New SqlClient.SqlParameter("@CategoryID", SqlDbType.Int)
            paramCategoryID.Value = intCategoryID
            command.Parameters.Add(paramCategoryID)

            ' The subscriber ID is passed unchecked, and any link to real subscriber rows is
            ' enforced in the database, if at all.
            Dim paramSubscriberID As New SqlClient.SqlParameter("@SubscriberID", SqlDbType.Int)
            paramSubscriberID.Value = intSubscriberID
            command.Parameters.Add(paramSubscriberID)

            Dim paramStatusID As New SqlClient.SqlParameter("@StatusID", SqlDbType.Int)
            paramStatusID.Value = intStatusID
            command.Parameters.Add(paramStatusID)

            Dim paramSendingStatusTime As New SqlClient.SqlParameter("@SendingStatusTime", SqlDbType.DateTime)
            paramSendingStatusTime.Value = dSendingStatusTime
            command.Parameters.Add(paramSendingStatusTime)

            Dim intAffectedRow As Integer = 0
            Try
                conn.Open()
                ' 1 normally confirms one inserted row. 0 means the procedure inserted nothing,
                ' and this method passes that on without treating it as an error.
                intAffectedRow = command.ExecuteNonQuery()

            Catch ex As Exception
                Return -1
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                ' The references are cleared only after Close, so a long loop of these calls
                ' returns each connection to the pool one at a time.
                command = Nothing
                conn = Nothing
            End Try
            Return intAffectedRow
        End Function

        ''' <summary>
        ''' Removes subscriber rows by campaign ID only. No category or subscriber filter is passed
        ''' from here.
        ''' </summary>
        Public Shared Function intDeleteCampaignCategorySubscriber(ByVal intCampaignID As Integer) As Integer

            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim command As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_RemoveCampaignCategorySubscriber", conn)
            command.CommandType = CommandType.StoredProcedure

            Dim paramCampaignID As New SqlClient.SqlParameter("@CampaignID", SqlDbType.Int)
            paramCampaignID.Value = intCampaignID
            command.Parameters.Add(paramCampaignID)

            Dim intAffectedRow As Integer = 0
            Try
                conn.Open()
                ' The result is the count ExecuteNonQuery reports. A campaign with nothing to
                ' remove gives 0, not -1.
                intAffectedRow = command.ExecuteNonQuery()

            Catch ex As Exception
                Return -1
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                command = Nothing
                conn = Nothing
            End Try
            Return intAffectedRow
        End Function

        Public Shared Function intCopyCampaign(ByVal newCampaignName As String, ByVal oldCampaignID As Integer) As Integer


            Dim conn As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim cmdDb As New SqlClient.SqlCommand("NewsLetterSystem_EmailCampaignDB_CopyCampaign", conn)
            cmdDb.CommandType = CommandType.StoredProcedure

            ' Size 250: a longer name is cut to 250 characters before it is sent.
            Dim paramCampaignName As New SqlClient.SqlParameter("@newCampaignName", SqlDbType.NVarChar, 250)
            paramCampaignName.Value = newCampaignName
            cmdDb.Parameters.Add(paramCampaignName)

            Dim paramOldCampaignID As New SqlClient.SqlParameter("@oldCampaignID", SqlDbType.Int)
            paramOldCampaignID.Value = oldCampaignID
            cmdDb.Parameters.Add(paramOldCampaignID)

            Dim paramNewCampaignID As New SqlClient.SqlParameter("@newCampaignID", SqlDbType.Int)
            ' The procedure must assign @newCampaignID. Left unassigned, Value comes back as
            ' DBNull, which cannot become the Integer this method returns.
            paramNewCampaignID.Direction = ParameterDirection.Output
            cmdDb.Parameters.Add(paramNewCampaignID)
            Try

                conn.Open()

                ' The row count is ignored here. Success is shown only by the output ID read after
                ' the Try.
                cmdDb.ExecuteNonQuery()

            Catch Ex As Exception

                ' On any exception the method returns -1 before the output parameter is read, and
                ' Finally still closes the connection.
                Return -1

            Finally

                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If

            End Try

            ' As in intAddCampaign, the output value is read after the connection is closed and
            ' converted implicitly from Object to Integer.
            Return paramNewCampaignID.Value
        End Function

    End Class
End Namespace
