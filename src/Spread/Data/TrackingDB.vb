' Reads and writes campaign tracking data on the DefConnStr database: the campaigns tied to a
' user, plus the sent, opened and clicked-link activity of each campaign. The select functions
' step down in levels. dsGetCampaign takes a user id, the URL, open and sent queries take a
' campaign id, and dsGetURLSubTracking takes a link id. boolOpened and boolClicked each record one
' open or click and report the outcome as a Boolean. Both swallow database errors, so a failed
' write yields False rather than an exception.
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Data
Public Class TrackingDB

#Region "Select"

    Public Shared Function dsGetCampaign(ByVal intUserID As Integer) As DataSet

        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim adpCampaign As New SqlClient.SqlDataAdapter("NewsLetterSystem_TrackingDB_GetCampaign", conConnStr)
        adpCampaign.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim paramUserID As New SqlParameter("@UserID", SqlDbType.Int)
        paramUserID.Value = intUserID
        adpCampaign.SelectCommand.Parameters.Add(paramUserID)


        Dim dsCampaign As New DataSet
        adpCampaign.Fill(dsCampaign)

        Return dsCampaign


    End Function
    Public Shared Function dsGetURLTracking(ByVal intCampaignID As Integer) As DataSet

        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim adpTracking As New SqlClient.SqlDataAdapter("NewsLetterSystem_TrackingDB_GetURLTracking", conConnStr)
        adpTracking.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim paramCampaignID As New SqlParameter("@CampaignID", SqlDbType.Int)
        paramCampaignID.Value = intCampaignID
        adpTracking.SelectCommand.Parameters.Add(paramCampaignID)


        Dim dsTracking As New DataSet
        adpTracking.Fill(dsTracking)

        Return dsTracking


    End Function

    ''' <summary>
    ''' Keyed by a link id rather than a campaign id, so it reads the tracking of a single link
    ''' instead of the whole campaign.
    ''' </summary>
    Public Shared Function dsGetURLSubTracking(ByVal intLinkID As Integer) As DataSet

        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim adpTracking As New SqlClient.SqlDataAdapter("NewsLetterSystem_TrackingDB_GetURLSubTracking", conConnStr)
        adpTracking.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim paramLinkID As New SqlParameter("@LinkID", SqlDbType.Int)
        paramLinkID.Value = intLinkID
        adpTracking.SelectCommand.Parameters.Add(paramLinkID)


        Dim dsTracking As New DataSet
        adpTracking.Fill(dsTracking)

        Return dsTracking


    End Function

    Public Shared Function dsGetOpenTracking(ByVal intCampaignID As Integer) As DataSet

        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim adpTracking As New SqlClient.SqlDataAdapter("NewsLetterSystem_TrackingDB_GetOpenTracking", conConnStr)
        adpTracking.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim paramCampaignID As New SqlParameter("@CampaignID", SqlDbType.Int)
        paramCampaignID.Value = intCampaignID
        adpTracking.SelectCommand.Parameters.Add(paramCampaignID)


        Dim dsTracking As New DataSet
        adpTracking.Fill(dsTracking)

        Return dsTracking


    End Function
    ''' <summary>
    ''' Follows the same pattern as dsGetOpenTracking, with a different procedure behind it.
    ''' </summary>
    Public Shared Function dsGetSentTracking(ByVal intCampaignID As Integer) As DataSet
        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim adpTracking As New SqlClient.SqlDataAdapter("NewsLetterSystem_TrackingDB_GetSentTracking", conConnStr)
        adpTracking.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim paramCampaignID As New SqlParameter("@CampaignID", SqlDbType.Int)
        paramCampaignID.Value = intCampaignID
        adpTracking.SelectCommand.Parameters.Add(paramCampaignID)


        Dim dsTracking As New DataSet
        adpTracking.Fill(dsTracking)

        Return dsTracking


    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Writes the open with parameterized SQL text rather than a procedure. The opening time comes
    ''' from Now on the machine running this code, in its local time, not from the database clock.
    ''' </summary>
    Public Shared Function boolOpened(ByVal campaignId As Integer, ByVal subscriberId As Integer) As Boolean
        Dim sbSQL As New System.Text.StringBuilder
        With sbSQL
            .AppendLine("insert into NewsLetterSystem_OpenTracking(campaign_id,subscriber_id,email_opening_time)")
            .AppendLine("VALUES (@campaign_id, @subscriber_id, @email_opening_time)")
        End With
        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)

        Dim cmdOpened As New SqlClient.SqlCommand
        With cmdOpened
            .Connection = conConnStr
            .CommandType = CommandType.Text
            .CommandText = sbSQL.ToString
            .Parameters.Add("@campaign_id", SqlDbType.Int).Value = campaignId
            .Parameters.Add("@subscriber_id", SqlDbType.Int).Value = subscriberId
            .Parameters.Add("@email_opening_time", SqlDbType.DateTime).Value = Now
        End With


        Dim recordEffected As Integer = 0
        Try
            conConnStr.Open()
            ' A successful insert reports one row, so the function returns True. If Open or the
            ' insert throws, the empty Catch leaves recordEffected at 0 and the function returns
            ' False.
            recordEffected = cmdOpened.ExecuteNonQuery
        Catch ex As Exception

        Finally
            ' Close is called unconditionally because closing a connection that never opened does
            ' nothing, so the Finally itself does not throw.
            conConnStr.Close()
            cmdOpened = Nothing
            conConnStr = Nothing

        End Try

        Return recordEffected > 0
    End Function

    ''' <summary>
    ''' Records one click of a subscriber on a link of a campaign; the link is added to the
    ''' campaign's tracked links on its first click. True when the click row was written.
    ''' </summary>
    Public Shared Function boolClicked(ByVal campaignId As Integer, ByVal subscriberId As Integer, ByVal url As String) As Boolean
        ' The @url parameter is sized to 2000 characters, so a longer url is cut to that length
        ' when sent.
        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmdClicked As New SqlClient.SqlCommand("NewsLetterSystem_TrackingDB_AddURLClick", conConnStr)
        With cmdClicked
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@campaign_id", SqlDbType.Int).Value = campaignId
            .Parameters.Add("@subscriber_id", SqlDbType.Int).Value = subscriberId
            .Parameters.Add("@url", SqlDbType.NVarChar, 2000).Value = url
        End With

        Dim recordEffected As Integer = 0
        Try
            conConnStr.Open()
            ' The result is True only when the row count reported by the procedure is above zero,
            ' and that count is -1 if the procedure sets NOCOUNT ON. Errors are swallowed by the
            ' empty Catch and give False.
            recordEffected = cmdClicked.ExecuteNonQuery
        Catch ex As Exception

        Finally
            conConnStr.Close()
        End Try

        Return recordEffected > 0
    End Function


#End Region


End Class
End Namespace
