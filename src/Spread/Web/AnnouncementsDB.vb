Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Web
  ''' <summary>
  ''' The AnnouncementsDB class provides data access to retrieve and
  ''' update announcements stored in the Database.
  ''' </summary>
  Public Class AnnouncementsDB


    ''' <summary>
    ''' The GetAnnouncements method returns a DataSet of Announcement
    ''' information from the Announcements data store.
    ''' </summary>
    Public Function GetAnnouncements(ByVal moduleId As Integer, ByVal maxRecords As Integer) As DataSet

      ' Create Instance of Connection and Command Object
      Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
      ' SqlDataAdapter.Fill opens the connection itself when it is closed and closes it again
      ' afterwards, so this method never calls Open or Close.
      Dim myCommand As New SqlDataAdapter("Spread_GetAnnouncements", myConnection)

      ' Mark the Command as a stored procedure
      myCommand.SelectCommand.CommandType = CommandType.StoredProcedure

      ' Add Parameters to SPROC

      Dim parameterModuleID As New SqlParameter("@ModuleID", SqlDbType.Int, 4)
      parameterModuleID.Value = moduleId
      myCommand.SelectCommand.Parameters.Add(parameterModuleID)

      ' The stored procedure receives maxRecords under the name @max, so the name must match its
      ' declaration exactly.
      Dim parameterMaxRecords As New SqlParameter("@max", SqlDbType.Int, 4)
      parameterMaxRecords.Value = maxRecords
      myCommand.SelectCommand.Parameters.Add(parameterMaxRecords)

      Dim myDataSet As New DataSet()
      myCommand.Fill(myDataSet)

      Return myDataSet

    End Function

    ''' <summary>
    ''' The GetSingleAnnouncement method returns a SqlDataReader containing
    ''' information about a single Announcement from the Announcements table
    ''' </summary>
    Public Function GetSingleAnnouncement(ByVal itemId As Integer) As SqlDataReader

      ' Create Instance of Connection and Command Object
      Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
      Dim myCommand As New SqlCommand("Spread_GetSingleAnnouncement", myConnection)

      ' Mark the Command as a SPROC
      myCommand.CommandType = CommandType.StoredProcedure

      ' Add Parameters to SPROC
      Dim parameterItemID As New SqlParameter("@ItemID", SqlDbType.Int, 4)
      parameterItemID.Value = itemId
      myCommand.Parameters.Add(parameterItemID)


      ' Execute the command
      myConnection.Open()
      ' CommandBehavior.CloseConnection ties the connection to the reader. The caller must close
      ' or dispose the returned reader, or the connection stays open.
      Dim result As SqlDataReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection)

      ' Return the datareader 
      Return result

    End Function

    ''' <summary>
    ''' The DeleteAnnouncement method deletes an announcement from the announcements table
    ''' </summary>
    Public Sub DeleteAnnouncement(ByVal itemID As Integer)

      ' Create Instance of Connection and Command Object
      Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
      Dim myCommand As New SqlCommand("Spread_DeleteAnnouncement", myConnection)

      ' Mark the Command as a SPROC
      myCommand.CommandType = CommandType.StoredProcedure

      ' Add Parameters to SPROC
      Dim parameterItemID As New SqlParameter("@ItemID", SqlDbType.Int, 4)
      parameterItemID.Value = itemID
      myCommand.Parameters.Add(parameterItemID)

      ' Execute the command
      myConnection.Open()
      myCommand.ExecuteNonQuery()
      myConnection.Close()

    End Sub

    ''' <summary>
    ''' The AddAnnouncement method adds a new Announcement to the
    ''' announcements table, and returns the newly created ItemID
    ''' value.
    ''' </summary>
    Public Function AddAnnouncement(ByVal moduleId As Integer, ByVal itemId As Integer, ByVal userName As String, ByVal title As String, ByVal expireDate As DateTime, ByVal description As String, ByVal moreLink As String, ByVal mobileMoreLink As String) As Integer

      ' An empty user name is stored as "unknown". userName must not be Nothing, because Length on
      ' Nothing raises NullReferenceException.
      If userName.Length < 1 Then userName = "unknown"

      ' Create Instance of Connection and Command Object
      Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
      Dim myCommand As New SqlCommand("Spread_AddAnnouncement", myConnection)

      ' Mark the Command as a SPROC
      myCommand.CommandType = CommandType.StoredProcedure

      ' Add Parameters to SPROC
      Dim parameterItemID As New SqlParameter("@ItemID", SqlDbType.Int, 4)
      ' This is an output parameter, so its Value is filled only after ExecuteNonQuery returns.
      parameterItemID.Direction = ParameterDirection.Output
      myCommand.Parameters.Add(parameterItemID)

      Dim parameterModuleID As New SqlParameter("@ModuleID", SqlDbType.Int, 4)
      parameterModuleID.Value = moduleId
      myCommand.Parameters.Add(parameterModuleID)

      ' The declared sizes (100, 150, 2000) limit what is sent. A longer string is cut to that
      ' size.
      Dim parameterUserName As New SqlParameter("@UserName", SqlDbType.NVarChar, 100)
      parameterUserName.Value = userName
      myCommand.Parameters.Add(parameterUserName)

      Dim parameterTitle As New SqlParameter("@Title", SqlDbType.NVarChar, 150)
      parameterTitle.Value = title
      myCommand.Parameters.Add(parameterTitle)

      Dim parameterMoreLink As New SqlParameter("@MoreLink", SqlDbType.NVarChar, 150)
      parameterMoreLink.Value = moreLink
      myCommand.Parameters.Add(parameterMoreLink)

      Dim parameterMobileMoreLink As New SqlParameter("@MobileMoreLink", SqlDbType.NVarChar, 150)
      parameterMobileMoreLink.Value = mobileMoreLink
      myCommand.Parameters.Add(parameterMobileMoreLink)

      ' SQL datetime starts at the year 1753, so an unset DateTime.MinValue is rejected with a
      ' SqlTypeException.
      Dim parameterExpireDate As New SqlParameter("@ExpireDate", SqlDbType.DateTime, 8)
      parameterExpireDate.Value = expireDate
      myCommand.Parameters.Add(parameterExpireDate)

      Dim parameterDescription As New SqlParameter("@Description", SqlDbType.NVarChar, 2000)
      parameterDescription.Value = description
      myCommand.Parameters.Add(parameterDescription)


      ' Execute the command
      myConnection.Open()
      myCommand.ExecuteNonQuery()
      myConnection.Close()


      ' If the procedure leaves @ItemID as NULL, CInt on DBNull throws InvalidCastException.
      Return CInt(parameterItemID.Value)

    End Function

    ''' <summary>
    ''' The UpdateAnnouncement method updates an existing announcement in 
    ''' the announcements table.
    ''' </summary>
    Public Sub UpdateAnnouncement(ByVal moduleId As Integer, ByVal itemId As Integer, ByVal userName As String, ByVal title As String, ByVal expireDate As DateTime, ByVal description As String, ByVal moreLink As String, ByVal mobileMoreLink As String)

      ' This follows the same rule as AddAnnouncement: an empty name becomes "unknown", and
      ' Nothing throws.
      If userName.Length < 1 Then userName = "unknown"

      ' Create Instance of Connection and Command Object
      Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
      Dim myCommand As New SqlCommand("Spread_UpdateAnnouncement", myConnection)

      ' Mark the Command as a SPROC
      myCommand.CommandType = CommandType.StoredProcedure

      ' Add Parameters to SPROC
      Dim parameterItemID As New SqlParameter("@ItemID", SqlDbType.Int, 4)
      ' @ItemID selects the announcement row that Spread_UpdateAnnouncement changes.
      parameterItemID.Value = itemId
      myCommand.Parameters.Add(parameterItemID)

      Dim parameterUserName As New SqlParameter("@UserName", SqlDbType.NVarChar, 100)
      parameterUserName.Value = userName
      myCommand.Parameters.Add(parameterUserName)

      Dim parameterTitle As New SqlParameter("@Title", SqlDbType.NVarChar, 150)
      parameterTitle.Value = title
      myCommand.Parameters.Add(parameterTitle)

      Dim parameterMoreLink As New SqlParameter("@MoreLink", SqlDbType.NVarChar, 150)
      parameterMoreLink.Value = moreLink
      myCommand.Parameters.Add(parameterMoreLink)

      Dim parameterMobileMoreLink As New SqlParameter("@MobileMoreLink", SqlDbType.NVarChar, 150)
      parameterMobileMoreLink.Value = mobileMoreLink
      myCommand.Parameters.Add(parameterMobileMoreLink)


      Dim parameterExpireDate As New SqlParameter("@ExpireDate", SqlDbType.DateTime, 8)
      parameterExpireDate.Value = expireDate
      myCommand.Parameters.Add(parameterExpireDate)

      Dim parameterDescription As New SqlParameter("@Description", SqlDbType.NVarChar, 2000)
      parameterDescription.Value = description
      myCommand.Parameters.Add(parameterDescription)


      ' Execute the command
      myConnection.Open()
      myCommand.ExecuteNonQuery()
      myConnection.Close()

    End Sub

  End Class


End Namespace
