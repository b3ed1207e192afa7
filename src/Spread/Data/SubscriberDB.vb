' Static data-access routines for newsletter subscriber records. Every method builds a new
' SqlConnection from the "DefConnStr" configuration entry and runs one stored procedure by name
' with named parameters. Most write methods open the connection inside Try and return the
' ExecuteNonQuery row count or a procedure-assigned ID. When opening or executing throws, they
' return -1 (False in the Boolean method), and Finally closes the connection first. Read methods
' come in two shapes. DataSet versions let SqlDataAdapter.Fill open and close the connection
' itself, while SqlDataReader versions open it and return a reader created with
' CommandBehavior.CloseConnection, which the caller must close to release the connection. The
' class keeps no fields, so nothing is carried between calls and no call order is required.
Imports System.Data.SqlClient
Imports System.Configuration
Namespace Data
Public Class SubscriberDB

    Public Shared Function intAddSubscriber(ByVal strSubscriberEmail As String, ByVal intStatusID As Integer, ByVal dDate As Date, ByVal intUserID As Integer, ByVal strFirstName As String, ByVal strMiddleName As String, ByVal strLastName As String, ByVal strJobTitle As String, ByVal strCompanyName As String, ByVal strHomePhone As String, ByVal strAddress1 As String, ByVal strAddress2 As String, ByVal strAddress3 As String, ByVal strCity As String, ByVal strState As String, ByVal intCountryID As Integer, ByVal strPostalCode As String, ByVal strSubPostCode As String, ByVal strCustomField1 As String, ByVal strCustomField2 As String, ByVal strCustomField3 As String) As Integer
        ' The connection string is looked up on every call. If there is no "DefConnStr" entry,
        ' ConnectionStrings returns Nothing and the .ConnectionString access throws here, before
        ' the Try. That case therefore reaches the caller as an exception instead of becoming -1.
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_AddSubscriberFullDetail", objConn)

        ' StoredProcedure makes SqlClient treat the command text as a procedure name and send it
        ' as a remote procedure call with named parameters, not parse it as a SQL batch.
        objCmd.CommandType = CommandType.StoredProcedure

        ' Output-only parameter: nothing is sent for it, and after ExecuteNonQuery completes,
        ' prmSubscriberID.Value holds whatever the procedure assigned. That value is read on the
        ' function's last line.
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int)
        prmSubscriberID.Direction = ParameterDirection.Output
        objCmd.Parameters.Add(prmSubscriberID)

        ' An NVarChar parameter with no Size takes its length from the string assigned. A Nothing
        ' value leaves the parameter unsent, so the procedure's declared default for @Email
        ' applies, or the call fails if it declares none, and the function returns -1. The same
        ' holds for every string argument in this method.
        Dim prmSubscriberEmail As New SqlParameter("@Email", SqlDbType.NVarChar)
        prmSubscriberEmail.Value = strSubscriberEmail
        objCmd.Parameters.Add(prmSubscriberEmail)

        Dim prmStatusID As New SqlParameter("@StatusID", SqlDbType.Int)
        prmStatusID.Value = intStatusID
        objCmd.Parameters.Add(prmStatusID)

        ' SQL datetime cannot hold Date.MinValue, the value of an uninitialised Date variable.
        ' Passing one fails at execute time inside the Try and comes back as -1, not as an
        ' argument error.
        Dim prmSubscriberDateAdded As New SqlParameter("@Date", SqlDbType.DateTime)
        prmSubscriberDateAdded.Value = dDate
        objCmd.Parameters.Add(prmSubscriberDateAdded)

        Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int)
        prmUserID.Value = intUserID
        objCmd.Parameters.Add(prmUserID)

        Dim prmFirstName As New SqlParameter("@FirstName", SqlDbType.NVarChar)
        prmFirstName.Value = strFirstName
        objCmd.Parameters.Add(prmFirstName)

        Dim prmMiddleName As New SqlParameter("@MiddleName", SqlDbType.NVarChar)
        prmMiddleName.Value = strMiddleName
        objCmd.Parameters.Add(prmMiddleName)

        Dim prmLastName As New SqlParameter("@LastName", SqlDbType.NVarChar)
        prmLastName.Value = strLastName
        objCmd.Parameters.Add(prmLastName)

        Dim prmJobTitle As New SqlParameter("@JobTitle", SqlDbType.NVarChar)
        prmJobTitle.Value = strJobTitle
        objCmd.Parameters.Add(prmJobTitle)

        Dim prmCompanyName As New SqlParameter("@CompanyName", SqlDbType.NVarChar)
        prmCompanyName.Value = strCompanyName
        objCmd.Parameters.Add(prmCompanyName)

        Dim prmHomePhone As New SqlParameter("@HomePhone", SqlDbType.NVarChar)
        prmHomePhone.Value = strHomePhone
        objCmd.Parameters.Add(prmHomePhone)

        Dim prmAddress1 As New SqlParameter("@Address1", SqlDbType.NVarChar)
        prmAddress1.Value = strAddress1
        objCmd.Parameters.Add(prmAddress1)

        Dim prmAddress2 As New SqlParameter("@Address2", SqlDbType.NVarChar)
        prmAddress2.Value = strAddress2
        objCmd.Parameters.Add(prmAddress2)

        Dim prmAddress3 As New SqlParameter("@Address3", SqlDbType.NVarChar)
        prmAddress3.Value = strAddress3
        objCmd.Parameters.Add(prmAddress3)

        Dim prmCity As New SqlParameter("@City", SqlDbType.NVarChar)
        prmCity.Value = strCity
        objCmd.Parameters.Add(prmCity)

        Dim prmState As New SqlParameter("@State", SqlDbType.NVarChar)
        prmState.Value = strState
        objCmd.Parameters.Add(prmState)

        ' CountryID is a plain Integer, so it is always sent as a value: 0 goes through as 0,
        ' never as NULL.
        Dim prmCountryID As New SqlParameter("@CountryID", SqlDbType.Int)
        prmCountryID.Value = intCountryID
        objCmd.Parameters.Add(prmCountryID)

        Dim prmPostalCode As New SqlParameter("@PostalCode", SqlDbType.NVarChar)
        prmPostalCode.Value = strPostalCode
        objCmd.Parameters.Add(prmPostalCode)

        Dim prmSubPostCode As New SqlParameter("@SubPostCode", SqlDbType.NVarChar)
        prmSubPostCode.Value = strSubPostCode
        objCmd.Parameters.Add(prmSubPostCode)

        Dim prmCustomField1 As New SqlParameter("@CustomField1", SqlDbType.NVarChar)
        prmCustomField1.Value = strCustomField1
        objCmd.Parameters.Add(prmCustomField1)

        Dim prmCustomField2 As New SqlParameter("@CustomField2", SqlDbType.NVarChar)
        prmCustomField2.Value = strCustomField2
        objCmd.Parameters.Add(prmCustomField2)

        Dim prmCustomField3 As New SqlParameter("@CustomField3", SqlDbType.NVarChar)
        prmCustomField3.Value = strCustomField3
        objCmd.Parameters.Add(prmCustomField3)

        ' Only Open and ExecuteNonQuery are guarded. Any exception there, including an error
        ' raised by the procedure itself, is caught and turned into -1, and the exception object
        ' is not passed on.
        Try
            objConn.Open()
            objCmd.ExecuteNonQuery()

        Catch ex As Exception
            ' A Return inside Catch still runs Finally before the function exits, so the
            ' connection is closed on the failure path as well.
            Return -1
        Finally
            ' State is tested because Open itself may be what failed; in that case the connection
            ' never reached Open and Close is skipped. Close hands the physical connection back to
            ' the ADO.NET pool. Setting the locals to Nothing only clears the references.
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        ' Output parameter values stay on the parameter object after the connection closes, so
        ' reading them here, after Finally, works. Example: if the procedure sets @SubscriberID to
        ' 42, this returns 42.
        Return CInt(prmSubscriberID.Value)
    End Function


    Public Shared Function intAddSubscriber(ByVal strSubscriberEmail As String, ByVal intStatusID As Integer, ByVal intUserID As Integer) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_AddSubscriber", objConn)

        ' Mark the Command as a SPROC
        objCmd.CommandType = CommandType.StoredProcedure

        ' Add Parameters to SPROC
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int)
        ' Same output mechanism as the full overload: the procedure's value for @SubscriberID is
        ' readable after execution.
        prmSubscriberID.Direction = ParameterDirection.Output
        objCmd.Parameters.Add(prmSubscriberID)

        Dim prmSubscriberEmail As New SqlParameter("@SubscriberEmail", SqlDbType.NVarChar)
        prmSubscriberEmail.Value = strSubscriberEmail
        objCmd.Parameters.Add(prmSubscriberEmail)

        Dim prmSubscriberDateAdded As New SqlParameter("@SubscriberDateAdded", SqlDbType.DateTime)
        ' Date.Now is the local clock of the machine running this code, not the database server's.
        ' SQL datetime stores it in steps of about 3 ms, so the stored value may differ slightly
        ' from the one sent.
        prmSubscriberDateAdded.Value = Date.Now
        objCmd.Parameters.Add(prmSubscriberDateAdded)

        Dim prmStatusID As New SqlParameter("@StatusID", SqlDbType.Int)
        prmStatusID.Value = intStatusID
        objCmd.Parameters.Add(prmStatusID)

        Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int)
        prmUserID.Value = intUserID
        objCmd.Parameters.Add(prmUserID)

        Try
            objConn.Open()
            objCmd.ExecuteNonQuery()

        Catch ex As Exception
            ' As in the full overload, Finally runs before this -1 leaves the function.
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        ' Converts the returned output value to Integer. The same caveat about unsent string
        ' parameters applies to @SubscriberEmail here.
        Return CInt(prmSubscriberID.Value)
    End Function

    ''' <summary>
    ''' Returns every result set GetSubscriber selects for the user id as tables of a DataSet, named
    ''' Table, Table1 and so on by Fill. Fill opens the closed connection and closes it again when
    ''' done, which is why no Open or Close appears. There is no Try, so any exception from Fill
    ''' reaches the caller.
    ''' </summary>
    Public Shared Function dsGetSubscriber(ByVal intUserID As Integer) As DataSet
        Dim strSQL As String = "NewsLetterSystem_SubscriberDB_GetSubscriber"
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objAdapter As New SqlDataAdapter(strSQL, objConn)
        objAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

        ' The object initializer sets Value in the same statement that creates the parameter; the
        ' effect is identical to the separate assignment style used elsewhere in this class.
        Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int) With {.Value = intUserID}
        objAdapter.SelectCommand.Parameters.Add(prmUserID)


        Dim ds As New DataSet
        ' When the procedure returns a result set that matches nothing, Tables(0) still exists
        ' with Rows.Count = 0. Callers should test the row count, not just the table count.
        objAdapter.Fill(ds)
        Return ds
    End Function


    Public Shared Function dsGetSubscriber(ByVal strSubscriberEmail As String) As DataSet
        Dim strSQL As String = "NewsLetterSystem_SubscriberDB_GetSubscriberByEmail"
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objAdapter As New SqlDataAdapter(strSQL, objConn)
        objAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
        ' The -1 goes out as an ordinary Int value, not as DBNull, so the procedure sees a number,
        ' not NULL.
        Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int) With {.Value = -1}
        objAdapter.SelectCommand.Parameters.Add(prmUserID)
        Dim prmSubscriberEmail As New SqlParameter("@SubscriberEmail", SqlDbType.NVarChar) With {.Value = strSubscriberEmail}
        objAdapter.SelectCommand.Parameters.Add(prmSubscriberEmail)
        Dim ds As New DataSet
        objAdapter.Fill(ds)
        Return ds
    End Function
    ''' <summary>
    ''' Fetches the rows GetSingleSubscriber returns for one subscriber id, with the same Fill
    ''' connection handling and uncaught exceptions as dsGetSubscriber.
    ''' </summary>
    Public Shared Function dsGetSingleSubscriber(ByVal intSubscriberID As Integer) As DataSet
        Dim strSQL As String = "NewsLetterSystem_SubscriberDB_GetSingleSubscriber"
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objAdapter As New SqlDataAdapter(strSQL, objConn)
        objAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objAdapter.SelectCommand.Parameters.Add(prmSubscriberID)

        Dim ds As New DataSet
        objAdapter.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Reader counterpart of dsGetSubscriber(user id). The connection is opened here and stays open
    ''' after the function returns. The caller must Close or Dispose the reader, for example with a
    ''' Using block, or the connection is not returned to the pool. If Open or ExecuteReader throws,
    ''' the exception reaches the caller.
    ''' </summary>
    Public Shared Function drGetSubscriber(ByVal intUserID As Integer) As SqlDataReader
        Dim strSQL As String = "NewsLetterSystem_SubscriberDB_GetSubscriber"
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand(strSQL, objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int)
        prmUserID.Value = intUserID
        objCmd.Parameters.Add(prmUserID)
        ' Open must come before ExecuteReader, because a SqlCommand cannot run on a closed
        ' connection. Fill does this step for itself, but a reader does not.
        objConn.Open()
        Dim dr As SqlDataReader
        ' CloseConnection ties the connection to the reader: closing the reader closes the
        ' connection too. This is the only way the connection is released, since the method keeps
        ' no other reference to it.
        dr = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function

    ''' <summary>
    ''' Filters by user id and status id through GetSubscriberByStatus. The same ownership rule
    ''' applies: the returned reader holds the open connection until the caller closes it.
    ''' </summary>
    Public Shared Function drGetSubscriber(ByVal intUserID As Integer, ByVal intStatusID As Integer) As SqlDataReader
        Dim strSQL As String = "NewsLetterSystem_SubscriberDB_GetSubscriberByStatus"
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand(strSQL, objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int)
        prmUserID.Value = intUserID
        objCmd.Parameters.Add(prmUserID)

        ' StatusID is sent as a plain Int, so 0 or any other number is passed through as a filter
        ' value, not as NULL.
        Dim prmStatusID As New SqlParameter("@StatusID", SqlDbType.Int) With {.Value = intStatusID}
        objCmd.Parameters.Add(prmStatusID)

        objConn.Open()
        Dim dr As SqlDataReader
        dr = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function

    Public Shared Function dsGetSubscriber(ByVal intUserID As Integer, ByVal strSubscriberEmail As String) As DataSet
        Dim strSQL As String = "NewsLetterSystem_SubscriberDB_GetSubscriberByEmail"
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objAdapter As New SqlDataAdapter(strSQL, objConn)
        objAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int) With {.Value = intUserID}
        objAdapter.SelectCommand.Parameters.Add(prmUserID)
        Dim prmSubscriberEmail As New SqlParameter("@SubscriberEmail", SqlDbType.NVarChar) With {.Value = strSubscriberEmail}
        objAdapter.SelectCommand.Parameters.Add(prmSubscriberEmail)
        Dim ds As New DataSet
        objAdapter.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Runs GetTotalSubscriber for a user and returns its output as a DataSet, not as a scalar, so
    ''' callers take the figure from the returned table themselves. Fill manages the connection, and
    ''' exceptions propagate.
    ''' </summary>
    Public Shared Function dsGetTotalSubscriber(ByVal intUserID As Integer) As DataSet
        Dim strSQL As String = "NewsLetterSystem_SubscriberDB_GetTotalSubscriber"
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objAdapter As New SqlDataAdapter(strSQL, objConn)
        objAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int)
        prmUserID.Value = intUserID
        objAdapter.SelectCommand.Parameters.Add(prmUserID)
        Dim ds As New DataSet
        objAdapter.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Reader counterpart of dsGetSubscriber(user id, email). Overload resolution chooses between
    ''' this and drGetSubscriber(user id, status id) by the second argument's type: a String selects
    ''' this email lookup, an Integer the status lookup.
    ''' </summary>
    Public Shared Function drGetSubscriber(ByVal intUserID As Integer, ByVal strSubscriberEmail As String) As SqlDataReader
        Dim strSQL As String = "NewsLetterSystem_SubscriberDB_GetSubscriberByEmail"
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand(strSQL, objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int)
        prmUserID.Value = intUserID
        objCmd.Parameters.Add(prmUserID)
        Dim prmSubscriberEmail As New SqlParameter("@SubscriberEmail", SqlDbType.NVarChar)
        prmSubscriberEmail.Value = strSubscriberEmail
        objCmd.Parameters.Add(prmSubscriberEmail)

        ' Opened here and released only when the caller closes the returned reader, as in the
        ' other reader methods.
        objConn.Open()
        Dim dr As SqlDataReader
        dr = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function

    ''' <summary>
    ''' Single-subscriber reader by subscriber id. The caller owns the returned reader and must
    ''' close it to free the connection.
    ''' </summary>
    Public Shared Function drGetSingleSubscriber(ByVal intSubscriberID As Integer) As SqlDataReader
        Dim strSQL As String = "NewsLetterSystem_SubscriberDB_GetSingleSubscriber"
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand(strSQL, objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int)
        prmSubscriberID.Value = intSubscriberID
        objCmd.Parameters.Add(prmSubscriberID)
        objConn.Open()
        Dim dr As SqlDataReader
        dr = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function

    ''' <summary>
    ''' Sets a subscriber's status id and returns the rows-affected count ExecuteNonQuery reports,
    ''' so 0 means no row matched. It returns -1 when open or execute throws. ExecuteNonQuery itself
    ''' also returns -1 when the procedure runs with SET NOCOUNT ON, and callers cannot tell that
    ''' apart from a failure.
    ''' </summary>
    Public Shared Function intUpdateSubscriberStatus(ByVal intSubscriberID As Integer, ByVal intStatusID As Integer) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberStatus", objConn)

        ' Mark the Command as a SPROC
        objCmd.CommandType = CommandType.StoredProcedure

        ' Add Parameters to SPROC
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int)
        prmSubscriberID.Value = intSubscriberID
        objCmd.Parameters.Add(prmSubscriberID)

        Dim prmStatusID As New SqlParameter("@StatusID", SqlDbType.Int)
        prmStatusID.Value = intStatusID
        objCmd.Parameters.Add(prmStatusID)
        ' Starts at 0 and is returned after Finally. The Catch returns -1 directly, so this
        ' variable's value is used only on the success path.
        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            ' ExecuteNonQuery is called without parentheses, which Visual Basic allows for a
            ' method with no arguments; it still runs the procedure.
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function

    ''' <summary>
    ''' Full profile update with 17 fields plus the id, via UpdateSubscriberInfo. Strings are passed
    ''' as given: "" is stored as empty text, while Nothing leaves the parameter unsent, so the
    ''' procedure default applies. Compare this with the next overload, which maps both to NULL. It
    ''' returns rows affected, or -1 on an exception.
    ''' </summary>
    Public Shared Function intUpdateSubscriberInfo(ByVal intSubscriberID As Integer, ByVal strFirstName As String, ByVal strMiddleName As String, ByVal strLastName As String, ByVal strJobTitle As String, ByVal strCompanyName As String, ByVal strHomePhone As String, ByVal strAddress1 As String, ByVal strAddress2 As String, ByVal strAddress3 As String, ByVal strCity As String, ByVal strState As String, ByVal intCountryID As Integer, ByVal strPostalCode As String, ByVal strSubPostCode As String, ByVal strCustomField1 As String, ByVal strCustomField2 As String, ByVal strCustomField3 As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberInfo", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)

        Dim prmFirstName As New SqlParameter("@FirstName", SqlDbType.NVarChar) With {.Value = strFirstName}
        objCmd.Parameters.Add(prmFirstName)
        Dim prmMiddleName As New SqlParameter("@MiddleName", SqlDbType.NVarChar) With {.Value = strMiddleName}
        objCmd.Parameters.Add(prmMiddleName)
        Dim prmLastName As New SqlParameter("@LastName", SqlDbType.NVarChar) With {.Value = strLastName}
        objCmd.Parameters.Add(prmLastName)
        Dim prmJobTitle As New SqlParameter("@JobTitle", SqlDbType.NVarChar) With {.Value = strJobTitle}
        objCmd.Parameters.Add(prmJobTitle)
        Dim prmCompanyName As New SqlParameter("@CompanyName", SqlDbType.NVarChar) With {.Value = strCompanyName}
        objCmd.Parameters.Add(prmCompanyName)
        Dim prmHomePhone As New SqlParameter("@HomePhone", SqlDbType.NVarChar) With {.Value = strHomePhone}
        objCmd.Parameters.Add(prmHomePhone)
        Dim prmAddress1 As New SqlParameter("@Address1", SqlDbType.NVarChar) With {.Value = strAddress1}
        objCmd.Parameters.Add(prmAddress1)
        Dim prmAddress2 As New SqlParameter("@Address2", SqlDbType.NVarChar) With {.Value = strAddress2}
        objCmd.Parameters.Add(prmAddress2)
        Dim prmAddress3 As New SqlParameter("@Address3", SqlDbType.NVarChar) With {.Value = strAddress3}
        objCmd.Parameters.Add(prmAddress3)
        Dim prmCity As New SqlParameter("@City", SqlDbType.NVarChar) With {.Value = strCity}
        objCmd.Parameters.Add(prmCity)
        Dim prmState As New SqlParameter("@State", SqlDbType.NVarChar) With {.Value = strState}
        objCmd.Parameters.Add(prmState)
        Dim prmCountryID As New SqlParameter("@CountryID", SqlDbType.Int) With {.Value = intCountryID}
        objCmd.Parameters.Add(prmCountryID)
        Dim prmPostalCode As New SqlParameter("@PostalCode", SqlDbType.NVarChar) With {.Value = strPostalCode}
        objCmd.Parameters.Add(prmPostalCode)
        Dim prmSubPostCode As New SqlParameter("@SubPostCode", SqlDbType.NVarChar) With {.Value = strSubPostCode}
        objCmd.Parameters.Add(prmSubPostCode)

        Dim prmCustomField1 As New SqlParameter("@CustomField1", SqlDbType.NVarChar) With {.Value = strCustomField1}
        objCmd.Parameters.Add(prmCustomField1)
        Dim prmCustomField2 As New SqlParameter("@CustomField2", SqlDbType.NVarChar) With {.Value = strCustomField2}
        objCmd.Parameters.Add(prmCustomField2)
        Dim prmCustomField3 As New SqlParameter("@CustomField3", SqlDbType.NVarChar) With {.Value = strCustomField3}
        objCmd.Parameters.Add(prmCustomField3)

        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            ' The count is whatever the procedure reports, so one UPDATE touching one row gives 1.
            ' A procedure that runs several statements reports a total across them.
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function


    ''' <summary>
    ''' Variant calling UpdateSubscriberInfoByClient, without the three custom fields. Every string
    ''' that is Nothing or "" is sent as SQL NULL through DBNull.Value, while CountryID is passed
    ''' unchanged. Example: strMiddleName = "" sends NULL, but strMiddleName = " " sends a single
    ''' space, because IsNullOrEmpty does not trim.
    ''' </summary>
    Public Shared Function intUpdateSubscriberInfo(ByVal intSubscriberID As Integer, ByVal strFirstName As String, ByVal strMiddleName As String, ByVal strLastName As String, ByVal strJobTitle As String, ByVal strCompanyName As String, ByVal strHomePhone As String, ByVal strAddress1 As String, ByVal strAddress2 As String, ByVal strAddress3 As String, ByVal strCity As String, ByVal strState As String, ByVal intCountryID As Integer, ByVal strPostalCode As String, ByVal strSubPostCode As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberInfoByClient", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)
        ' IIf is a function that evaluates both branches and returns Object. That is harmless here
        ' because neither branch has side effects, and Value accepts either DBNull or the String.
        Dim prmFirstName As New SqlParameter("@FirstName", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strFirstName), DBNull.Value, strFirstName)}
        objCmd.Parameters.Add(prmFirstName)
        Dim prmMiddleName As New SqlParameter("@MiddleName", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strMiddleName), DBNull.Value, strMiddleName)}
        objCmd.Parameters.Add(prmMiddleName)
        Dim prmLastName As New SqlParameter("@LastName", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strLastName), DBNull.Value, strLastName)}
        objCmd.Parameters.Add(prmLastName)
        Dim prmJobTitle As New SqlParameter("@JobTitle", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strJobTitle), DBNull.Value, strJobTitle)}
        objCmd.Parameters.Add(prmJobTitle)
        Dim prmCompanyName As New SqlParameter("@CompanyName", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strCompanyName), DBNull.Value, strCompanyName)}
        objCmd.Parameters.Add(prmCompanyName)
        Dim prmHomePhone As New SqlParameter("@HomePhone", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strHomePhone), DBNull.Value, strHomePhone)}
        objCmd.Parameters.Add(prmHomePhone)
        Dim prmAddress1 As New SqlParameter("@Address1", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strAddress1), DBNull.Value, strAddress1)}
        objCmd.Parameters.Add(prmAddress1)
        Dim prmAddress2 As New SqlParameter("@Address2", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strAddress2), DBNull.Value, strAddress2)}
        objCmd.Parameters.Add(prmAddress2)
        Dim prmAddress3 As New SqlParameter("@Address3", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strAddress3), DBNull.Value, strAddress3)}
        objCmd.Parameters.Add(prmAddress3)
        Dim prmCity As New SqlParameter("@City", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strCity), DBNull.Value, strCity)}
        objCmd.Parameters.Add(prmCity)

        Dim prmState As New SqlParameter("@State", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strState), DBNull.Value, strState)}
        objCmd.Parameters.Add(prmState)

        ' Not null-mapped like the strings around it, because an Integer cannot be Nothing: a
        ' default 0 goes to the procedure as 0.
        Dim prmCountryID As New SqlParameter("@CountryID", SqlDbType.Int) With {.Value = intCountryID}
        objCmd.Parameters.Add(prmCountryID)
        Dim prmPostalCode As New SqlParameter("@PostalCode", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strPostalCode), DBNull.Value, strPostalCode)}
        objCmd.Parameters.Add(prmPostalCode)
        Dim prmSubPostCode As New SqlParameter("@SubPostCode", SqlDbType.NVarChar) With {.Value = IIf(String.IsNullOrEmpty(strSubPostCode), DBNull.Value, strSubPostCode)}
        objCmd.Parameters.Add(prmSubPostCode)

        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            ' Same rows-affected and -1 contract as the other overload. Reusing the name with
            ' fewer parameters means a call that omits the custom fields silently reaches the
            ' ByClient procedure instead.
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function

    ''' <summary>
    ''' Replaces a subscriber's email and returns rows affected or -1. This method does no duplicate
    ''' check itself. dsEmailExist takes the same subscriber id and email (plus a user id) and can
    ''' be queried first when a check is wanted.
    ''' </summary>
    Public Shared Function intUpdateSubscriberEmail(ByVal intSubscriberID As Integer, ByVal strEmail As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberEmail", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)
        Dim prmEmail As New SqlParameter("@Email", SqlDbType.NVarChar)
        prmEmail.Value = strEmail
        objCmd.Parameters.Add(prmEmail)
        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function

    ''' <summary>
    ''' Head of a group of single-column updaters (first, last and middle name, job title, company,
    ''' home phone, three address lines, city). Each takes an id plus one NVarChar value and returns
    ''' rows affected, or -1 on an exception. Unlike the ByClient overload, an empty string is
    ''' stored as empty text, not as NULL.
    ''' </summary>
    Public Shared Function intUpdateSubscriberFirstName(ByVal intSubscriberID As Integer, ByVal strFirstName As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberFirstName", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)
        Dim prmFirstName As New SqlParameter("@FirstName", SqlDbType.NVarChar)
        prmFirstName.Value = strFirstName
        objCmd.Parameters.Add(prmFirstName)
        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function


    Public Shared Function intUpdateSubscriberLastName(ByVal intSubscriberID As Integer, ByVal strLastName As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberLastName", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)
        Dim prmLastName As New SqlParameter("@LastName", SqlDbType.NVarChar)
        prmLastName.Value = strLastName
        objCmd.Parameters.Add(prmLastName)
        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function


    ''' <summary>
    ''' Middle-name updater with the same contract: rows affected on success, -1 when open or
    ''' execute throws.
    ''' </summary>
    Public Shared Function intUpdateSubscriberMiddleName(ByVal intSubscriberID As Integer, ByVal strMiddleName As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSytem_SubscriberDb_UpdateSubscriberMiddleName", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)
        Dim prmMiddleName As New SqlParameter("@MiddleName", SqlDbType.NVarChar)
        prmMiddleName.Value = strMiddleName
        objCmd.Parameters.Add(prmMiddleName)
        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function


    ''' <summary>
    ''' Job-title updater. The value goes through as given, with no trimming or empty-to-NULL
    ''' mapping.
    ''' </summary>
    Public Shared Function intUpdateSubscriberJobTitle(ByVal intSubscriberID As Integer, ByVal strJobTitle As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberJobTitle", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)
        Dim prmJobTitle As New SqlParameter("@JobTitle", SqlDbType.NVarChar)
        prmJobTitle.Value = strJobTitle
        objCmd.Parameters.Add(prmJobTitle)
        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery
        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function


    ''' <summary>
    ''' Company-name updater. A result of 0 means the procedure changed no row for that id, which is
    ''' distinct from the -1 exception case.
    ''' </summary>
    Public Shared Function intUpdateSubscriberCompanyName(ByVal intSubscriberID As Integer, ByVal strCompanyName As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberCompanyName", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)
        Dim prmCompanyName As New SqlParameter("@CompanyName", SqlDbType.NVarChar)
        prmCompanyName.Value = strCompanyName
        objCmd.Parameters.Add(prmCompanyName)
        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function


    ''' <summary>
    ''' Home-phone updater. The value is sent as NVarChar text, so any spaces, dashes or prefixes
    ''' are stored exactly as passed.
    ''' </summary>
    Public Shared Function intUpdateSubscriberHomePhone(ByVal intSubscriberID As Integer, ByVal strHomePhone As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberHomePhone", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)
        Dim prmHomePhone As New SqlParameter("@HomePhone", SqlDbType.NVarChar)
        prmHomePhone.Value = strHomePhone
        objCmd.Parameters.Add(prmHomePhone)
        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function

    ''' <summary>
    ''' Address-line-1 updater. Each address line has its own method and procedure, so changing all
    ''' three lines takes three calls on three separate connections, with no transaction around
    ''' them. A failure on the second or third leaves the earlier lines already changed.
    ''' </summary>
    Public Shared Function intUpdateSubscriberAddress1(ByVal intSubscriberID As Integer, ByVal strAddress1 As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberAddress1", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)
        Dim prmAddress1 As New SqlParameter("@Address1", SqlDbType.NVarChar)
        prmAddress1.Value = strAddress1
        objCmd.Parameters.Add(prmAddress1)
        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function

    Public Shared Function intUpdateSubscriberAddress2(ByVal intSubscriberID As Integer, ByVal strAddress2 As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberAddress2", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)
        Dim prmAddress2 As New SqlParameter("@Address2", SqlDbType.NVarChar)
        prmAddress2.Value = strAddress2
        objCmd.Parameters.Add(prmAddress2)
        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function

    ''' <summary>
    ''' Address-line-3 updater, returning rows affected or -1 like its siblings.
    ''' </summary>
    Public Shared Function intUpdateSubscriberAddress3(ByVal intSubscriberID As Integer, ByVal strAddress3 As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberAddress3", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)
        Dim prmAddress3 As New SqlParameter("@Address3", SqlDbType.NVarChar)
        prmAddress3.Value = strAddress3
        objCmd.Parameters.Add(prmAddress3)
        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function

    ''' <summary>
    ''' City updater. The state and postal code have no single-field method in this class, so those
    ''' change only through intUpdateSubscriberInfo.
    ''' </summary>
    Public Shared Function intUpdateSubscriberCity(ByVal intSubscriberID As Integer, ByVal strCity As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdateSubscriberCity", objConn)
        objCmd.CommandType = CommandType.StoredProcedure
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)
        Dim prmCity As New SqlParameter("@City", SqlDbType.NVarChar)
        prmCity.Value = strCity
        objCmd.Parameters.Add(prmCity)
        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function


    ''' <summary>
    ''' Returns the subscriber_id found for a user id and email, or 0 when the reader yields no
    ''' rows. There is no Catch, so a failure in Open or ExecuteReader, or a subscriber_id that CInt
    ''' cannot convert (such as NULL), reaches the caller instead of producing -1.
    ''' </summary>
    Public Shared Function intCheckSubscriberExist(ByVal intUserID As Integer, ByVal strSubscriberEmail As String) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_CategoryDB_CheckSubscriberExist", objConn)
        ' 0 is the not-found result: it is returned unchanged when Read never succeeds.
        Dim intSubscriberID As Integer = 0

        Try
            ' Setting the command type and adding the parameters sit inside Try only so that
            ' Finally covers them; none of them touches the connection.
            objCmd.CommandType = CommandType.StoredProcedure

            Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int) : prmUserID.Value = intUserID
            objCmd.Parameters.Add(prmUserID)

            Dim prmSubscriberEmail As New SqlParameter("@SubscriberEmail", SqlDbType.NVarChar) : prmSubscriberEmail.Value = strSubscriberEmail
            objCmd.Parameters.Add(prmSubscriberEmail)

            objConn.Open()

            ' The reader is not closed explicitly. Closing objConn in Finally ends the reader
            ' along with the connection.
            Dim dr As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.CloseConnection)

            Do While dr.Read
                ' Each Read overwrites the variable, so with several rows the last one wins.
                ' Example: rows with ids 5 and then 9 return 9.
                intSubscriberID = CInt(dr.Item("subscriber_id"))

            Loop
        Finally
            ' Reached on success and on failure alike. The connection is still open here after
            ' reading, because the reader was never closed, so this Close is what releases it.
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intSubscriberID
    End Function

    ''' <summary>
    ''' Returns the rows GetCategory selects for a subscriber id as a DataSet. Fill opens and closes
    ''' the connection, and exceptions propagate.
    ''' </summary>
    Public Shared Function dsGetCategory(ByVal intSubscriberID As Integer) As DataSet
        Dim strSQL As String = "NewsLetterSystem_SubscriberDB_GetCategory"
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objAdapter As New SqlDataAdapter(strSQL, objConn)
        objAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objAdapter.SelectCommand.Parameters.Add(prmSubscriberID)

        Dim ds As New DataSet
        objAdapter.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Looks up country rows by name text through GetCountryByName. Matching rules such as case
    ''' sensitivity are those of the procedure and the column's collation, not of this code.
    ''' </summary>
    Public Shared Function dsGetCountry(ByVal strCountry As String) As DataSet
        Dim strSQL As String = "NewsLetterSystem_SubscriberDB_GetCountryByName"
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objAdapter As New SqlDataAdapter(strSQL, objConn)
        objAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim prmCountry As New SqlParameter("@Country", SqlDbType.NVarChar)
        prmCountry.Value = strCountry
        objAdapter.SelectCommand.Parameters.Add(prmCountry)

        Dim ds As New DataSet
        objAdapter.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Returns what EmailNameExist selects for a subscriber id, email and user id. The caller
    ''' judges existence from the returned rows, for example Tables(0).Rows.Count &gt; 0. Fill
    ''' manages the connection, and exceptions propagate.
    ''' </summary>
    Public Shared Function dsEmailExist(ByVal intSubscriberID As Integer, ByVal strEmail As String, ByVal intUserID As Integer) As DataSet
        Dim strSQL As String = "NewsLetterSystem_SubscriberDB_EmailNameExist"
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objAdapter As New SqlDataAdapter(strSQL, objConn)
        objAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objAdapter.SelectCommand.Parameters.Add(prmSubscriberID)

        Dim prmEmail As New SqlParameter("@Email", SqlDbType.NVarChar) With {.Value = strEmail}
        objAdapter.SelectCommand.Parameters.Add(prmEmail)

        Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int) With {.Value = intUserID}
        objAdapter.SelectCommand.Parameters.Add(prmUserID)

        Dim ds As New DataSet
        objAdapter.Fill(ds)
        Return ds
    End Function
    Public Shared Function intUpdatePendingSubscriber(ByVal intUserID As Integer, ByVal intSubscriberID As Integer) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("NewsLetterSystem_SubscriberDB_UpdatePendingSubscriber", objConn)
        objCmd.CommandType = CommandType.StoredProcedure

        Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int) With {.Value = intUserID}
        objCmd.Parameters.Add(prmUserID)
        Dim prmSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int) With {.Value = intSubscriberID}
        objCmd.Parameters.Add(prmSubscriberID)

        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function

    ''' <summary>
    ''' Runs UpdateSubscriberCountSentByCampId with a campaign id, a threshold and a day number, all
    ''' as plain Int values, and returns rows affected or -1. The square brackets are a T-SQL quoted
    ''' identifier and are accepted in a StoredProcedure command text.
    ''' </summary>
    Public Shared Function intUpdateSubscribersCountSent(ByVal campaign_id As Integer, ByVal count_threshold As Integer, ByVal day As Integer) As Integer
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("[NewsLetterSystem_SubscriberDB_UpdateSubscriberCountSentByCampId]", objConn)
        objCmd.CommandType = CommandType.StoredProcedure

        ' These parameter names use underscores (@campaign_Id, @count_threshold, @day), unlike the
        ' rest of the class, and each must match the procedure's declaration exactly.
        Dim prmCamId As New SqlParameter("@campaign_Id", SqlDbType.Int) : prmCamId.Value = campaign_id
        objCmd.Parameters.Add(prmCamId)
        Dim prmCT As New SqlParameter("@count_threshold", SqlDbType.Int) : prmCT.Value = count_threshold
        objCmd.Parameters.Add(prmCT)
        Dim prmDay As New SqlParameter("@day", SqlDbType.Int) : prmDay.Value = day
        objCmd.Parameters.Add(prmDay)

        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            ' A bulk update can touch many rows, so the returned count may be well above 1; 0
            ' means nothing qualified.
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            Return -1
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        Return intRowsAffected
    End Function
    ''' <summary>
    ''' Runs UpdateSubscriberCountSent for one subscriber and reduces the result to a Boolean. It
    ''' returns True when at least one row is reported affected. It returns False for zero rows, for
    ''' a -1 count, or when an exception occurs. Example: a count of 1 gives True and 0 gives False.
    ''' </summary>
    Public Shared Function boolSubscriberConfirmHeader(ByVal subscriber_id As Integer) As Boolean
        Dim objConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCmd As New SqlCommand("[NewsLetterSystem_SubscriberDB_UpdateSubscriberCountSent]", objConn)
        objCmd.CommandType = CommandType.StoredProcedure

        Dim prmSubscriberID As New SqlParameter("@subscriber_id", SqlDbType.Int) : prmSubscriberID.Value = subscriber_id
        objCmd.Parameters.Add(prmSubscriberID)

        Dim intRowsAffected As Integer = 0
        Try
            objConn.Open()
            intRowsAffected = objCmd.ExecuteNonQuery

        Catch ex As Exception
            ' An exception yields False, the same as "no row changed", so callers cannot tell the
            ' two cases apart.
            Return False
        Finally
            If objConn.State = ConnectionState.Open Then objConn.Close()
            objCmd = Nothing
            objConn = Nothing
        End Try
        ' With >= 1, the -1 that ExecuteNonQuery returns when the procedure sets NOCOUNT ON reads
        ' as False, even if rows were changed.
        Return intRowsAffected >= 1
    End Function

End Class
End Namespace
