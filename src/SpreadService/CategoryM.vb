Imports Spread.Data

Public Class categoryM

    ''' <summary>
    ''' Scans every category of the user and returns the id of the first one whose name matches
    ''' subscriptionName ignoring case, or 0 when none matches.
    ''' </summary>
    Friend Shared Function intGetSubscriptionID(ByVal userID As Integer, ByVal subscriptionName As String) As Integer
        For Each myrow As DataRow In CategoryDB.dsGetCategory(userID).Tables(0).Rows
            If subscriptionName.ToLower = myrow("category_name").ToString.ToLower Then
                Return myrow("category_id")
            End If
        Next
        Return 0
    End Function

    Friend Shared Function intAddCategory(ByVal subscriptionName As String, ByVal userID As Integer, ByVal description As String) As Integer
        ' New categories are created with parent id 0 and the Active subscription status.
        Return CategoryDB.intAddCategory(subscriptionName, 0, userID, description, Service.SubscriptionStatus.Active)
    End Function

    Friend Shared Function dsGetCategory(ByVal userID As Integer) As DataSet
        Dim myDataset As DataSet = CategoryDB.dsGetCategory(userID)
        ' Drops the id and status columns and renames the remaining two for display; if any of
        ' these columns is absent from the table, Remove or the rename throws.
        With myDataset.Tables(0)
            .Columns.Remove("category_id")
            .Columns.Remove("user_id")
            .Columns.Remove("category_parent_id")
            .Columns.Remove("status_id")
            .Columns("category_name").ColumnName = "Subscription Name"
            .Columns("subscriber_no").ColumnName = "No. of Subscribers"
        End With
        Return myDataset
    End Function

    'Simple Retrieval
    Friend Shared Function dsGetCategory(ByVal userID As Integer, ByVal categoryName As String) As DataSet
        Return CategoryDB.dsGetSingleCategory(userID, categoryName)
    End Function

End Class
