' Exposes tracking queries as shared functions. Each one passes its integer key unchanged to the
' same-named TrackingDB function and returns that DataSet as is, keeping no state and adding no
' checks.
Imports Microsoft.VisualBasic
Imports System.Data
Imports Spread.Data

Namespace Manager

    Public Class TrackingM


        Public Shared Function dsGetCampaign(ByVal intUserID As Integer) As DataSet
            Return TrackingDB.dsGetCampaign(intUserID)
        End Function

        Public Shared Function dsGetURLTracking(ByVal intCampaignID As Integer) As DataSet
            Return TrackingDB.dsGetURLTracking(intCampaignID)
        End Function

        ''' <summary>
        ''' Unlike its neighbours, this is keyed by a link ID rather than a campaign ID, so
        ''' sub-tracking rows are fetched per link.
        ''' </summary>
        Public Shared Function dsGetURLSubTracking(ByVal intLinkID As Integer) As DataSet
            Return TrackingDB.dsGetURLSubTracking(intLinkID)
        End Function

        Public Shared Function dsGetOpenTracking(ByVal intCampaignID As Integer) As DataSet
            Return TrackingDB.dsGetOpenTracking(intCampaignID)
        End Function

        Public Shared Function dsGetSentTracking(ByVal intCampaignID As Integer) As DataSet
            Return TrackingDB.dsGetSentTracking(intCampaignID)
        End Function

    End Class

End Namespace
