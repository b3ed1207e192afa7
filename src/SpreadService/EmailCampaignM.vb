Imports Spread.Data

Public Class EmailCampaignM

    Friend Shared Function dsGetCampaign(ByVal userID As Integer, ByVal campaignName As String) As DataSet
        Return EmailCampaignDB.dsGetCampaign(campaignName, userID)
    End Function

    ''' <summary>
    ''' A campaign exists when the name lookup for this user returns at least one row.
    ''' </summary>
    Friend Shared Function isCampaignExist(ByVal userID As Integer, ByVal campaignName As String) As Boolean
        Dim myDataset As DataSet = dsGetCampaign(userID, campaignName)
        Dim dt As DataTable = myDataset.Tables(0)

        If dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns an empty string when every non-empty name exists, and an error message otherwise.
    ''' categoryID is filled in parallel with category, so it must be at least as long. Slots for
    ''' blank or unknown names keep their prior value.
    ''' </summary>
    Friend Shared Function isCategoryValid(ByVal category() As String, ByVal userID As Integer, ByVal categoryID() As Integer) As String
        Dim strInvalid As String = ""
        Dim isEmpty As Boolean = True
        Dim i As Integer

        For i = 0 To category.Length - 1
            Dim isExist As Boolean = False
            ' Nothing and empty entries are skipped. A whitespace-only entry is not skipped; it is
            ' looked up after trimming.
            If Not (category(i) Is Nothing Or category(i) = "") Then
                isEmpty = False
                Dim myDataset As DataSet = categoryM.dsGetCategory(userID, category(i).Trim)
                Dim dt As DataTable = myDataset.Tables(0)
                If dt.Rows.Count > 0 Then
                    isExist = True
                    categoryID(i) = dt.Rows(0)("category_id").ToString
                End If

                If Not isExist Then
                    ' The untrimmed name is quoted in the message, and each quoted name is
                    ' followed by a comma and a space.
                    strInvalid = strInvalid & """" & category(i) & """" & ", "
                End If
            End If
        Next i

        ' This holds only when every entry was Nothing or empty, so no lookup ran.
        If isEmpty Then
            strInvalid = "Category Argument Error: Category is empty! At least one category is required."
            Return strInvalid
        End If

        If strInvalid <> "" Then
            ' Cuts the trailing comma and space, so "X", "Y", becomes "X", "Y" inside the message.
            strInvalid = "Category Argument Error: Category " & strInvalid.Remove(strInvalid.Length - 2, 2) & " do(es) not exist!"
            Return strInvalid
        End If

        Return strInvalid
    End Function

    'dont return anything
    Friend Shared Sub addCampaignCategory(ByVal campaignID As Integer, ByVal category() As Integer)
        Dim i As Integer
        For i = 0 To category.Length - 1
            ' Zero ids, as left in a new Integer array by isCategoryValid for blank or unknown
            ' names, are skipped. Each other id is linked with the value 1 and the current time.
            If category(i) <> 0 Then
                EmailCampaignDB.intAddCategory(campaignID, category(i), 1, Date.Now)
            End If
        Next i
    End Sub

    Friend Shared Function intAddCampaign(ByVal strCampaignName As String, ByVal strCampaignEmail As String, _
                                                  ByVal strCampaignFrom As String, ByVal strCampaignSubject As String, _
                                                  ByVal intTextFormat As Integer, ByVal strTextCoding As String, _
                                                  ByVal strCampaignGreet As String, _
                                                  ByVal strCampaignContent As String, _
                                                  ByVal strCampaignSignature As String, _
                                                  ByVal dDateCreated As Date, _
                                                  ByVal dSchedule As Date, _
                                                  ByVal intUserID As Integer, _
                                                  ByVal intCssID As Integer, _
                                                  ByVal intTemplateID As Integer, _
                                                  ByVal intRegularInterval As Integer, _
                                                  ByVal intStatusID As Integer) As Integer
        Return EmailCampaignDB.intAddCampaign(strCampaignName, strCampaignEmail, strCampaignFrom, strCampaignSubject, intTextFormat, strTextCoding, strCampaignGreet, strCampaignContent, strCampaignSignature, dDateCreated, dSchedule, intUserID, intCssID, intTemplateID, intRegularInterval, intStatusID)
    End Function

    Friend Shared Function getCampaignStatus(ByVal campaignID As Integer, ByVal userID As Integer) As Service.CampaignStatus
        ' Stays Inexistent when no row is found or none belongs to userID. Otherwise the first
        ' owned row's status_id is cast to the enum.
        getCampaignStatus = Service.CampaignStatus.Inexistent

        For Each row As DataRow In EmailCampaignDB.dsGetCampaign(campaignID).Tables(0).Rows
            ' This ownership check makes a campaign id that belongs to another user read as
            ' Inexistent.
            If userID = CInt(row.Item("user_id")) Then
                getCampaignStatus = CType(row.Item("status_id"), Service.CampaignStatus)
                Exit For
            End If
        Next

    End Function
End Class
