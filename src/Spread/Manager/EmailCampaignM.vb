Imports System.configuration
Imports Spread.Data
Imports Spread.Util
Imports System.Web.Mail

Namespace Manager
''' <summary>
'''The Manager Class containing function to the Business Layer used by presentation layer (aspx) to:
''' <br>
''' <ul>
''' <li>Add Email campaign</li>
''' <li>Get Email campaign</li>
''' <li>Update Email campaign</li>
''' </ul>
''' </br>
''' </summary>
Public Class EmailCampaignM

#Region "add campaigns"

    ''' <summary>
    ''' Add a Email campaign to database
    ''' </summary>
    ''' <param name="strCampaignName"></param>
    ''' <param name="strCampaignEmail"></param>
    ''' <param name="strCampaignFrom"></param>
    ''' <param name="strCampaignSubject"></param>
    ''' <param name="intTextFormat"></param>
    ''' <param name="strTextCoding"></param>
    ''' <param name="strCampaignGreet"></param>
    ''' <param name="strCampaignContent"></param>
    ''' <param name="strCampaignSignature"></param>
    ''' <param name="dDateCreated"></param>
    ''' <param name="dSchedule"></param>
    ''' <param name="intUserID"></param>
    ''' <param name="intCssID"></param>
    ''' <param name="intTemplateID"></param>
    Public Shared Function intAddCampaign(ByVal strCampaignName As String, ByVal strCampaignEmail As String, ByVal strCampaignFrom As String, ByVal strCampaignSubject As String, ByVal intTextFormat As Integer, ByVal strTextCoding As String, ByVal strCampaignGreet As String, ByVal strCampaignContent As String, ByVal strCampaignSignature As String, ByVal dDateCreated As Date, ByVal dSchedule As Date, ByVal intUserID As Integer, ByVal intCssID As Integer, ByVal intTemplateID As Integer, ByVal intRegularInterval As Integer, ByVal intStatusID As Integer) As Integer

        Return EmailCampaignDB.intAddCampaign(strCampaignName, strCampaignEmail, strCampaignFrom, strCampaignSubject, intTextFormat, strTextCoding, strCampaignGreet, strCampaignContent, strCampaignSignature, dDateCreated, dSchedule, intUserID, intCssID, intTemplateID, intRegularInterval, intStatusID)

    End Function
#End Region

#Region "get campaigns"


    ''' <summary>
    ''' goes to get  the  campaigns and stores in a dataset
    ''' </summary>
    ''' <param name="intUserID"></param>
    ''' <returns></returns>
    Public Shared Function dsGetSingleUserCampaign(ByVal intUserID As Integer) As DataSet

        Return EmailCampaignDB.dsGetSingleUserCampaign(intUserID)
    End Function
    ''' <summary>
    ''' Returns DataSet object with all campaign
    ''' </summary>
    ''' <returns></returns>
    Public Overloads Shared Function dsGetCampaign() As DataSet
        Return EmailCampaignDB.dsGetCampaign()
    End Function
    ''' <summary>
    ''' Returns DataSet object with a specific campagin
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <returns></returns>
    Public Overloads Shared Function dsGetCampaign(ByVal intCampaignID As Integer) As DataSet
        Return EmailCampaignDB.dsGetCampaign(intCampaignID)
    End Function

    ''' <summary>
    '''     get a campaign by its name and ID
    ''' 
    ''' </summary>
    ''' <param name="campaignName"></param>
    ''' <param name="userID"></param>
    ''' <returns></returns>
    Public Overloads Shared Function dsGetCampaign(ByVal campaignName As String, ByVal userID As Integer) As DataSet
        Return EmailCampaignDB.dsGetCampaign(campaignName, userID)
    End Function

#End Region

#Region "update campaigns"


    ''' <summary>
    ''' update a campaign by the below parameters as users fill them
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <param name="intCampaignStatusID"></param>
    ''' <returns></returns>
    Public Shared Function intUpdateCampaignStatus(ByVal intCampaignID As Integer, ByVal intCampaignStatusID As Integer) As Integer
        Return EmailCampaignDB.intUpdateCampaignStatus(intCampaignID, intCampaignStatusID)
    End Function

    ''' <summary>
    ''' Used in Step1
    ''' Update campaign with the given details
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <param name="strCampaignName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function intUpdateCampaign(ByVal intCampaignID As Integer, ByVal strCampaignName As String, ByVal strCampaignEmail As String, ByVal strCampaignFrom As String, ByVal strCampaignSubject As String, ByVal strCampaignGreet As String, ByVal strCampaignContent As String, ByVal strCampaignSignature As String, ByVal dDateCreated As Date, ByVal dSchedule As Date, ByVal intUserID As Integer, ByVal intCssID As Integer, ByVal intTemplateID As Integer, ByVal intRegularInterval As Integer) As Integer
        Return EmailCampaignDB.intUpdateCampaign(intCampaignID, strCampaignName, strCampaignEmail, strCampaignFrom, strCampaignSubject, strCampaignGreet, strCampaignContent, strCampaignSignature, dDateCreated, dSchedule, intUserID, intCssID, intTemplateID, intRegularInterval)
    End Function

    ''' <summary>
    ''' Used in Step3
    ''' update campaign with html text format
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <param name="intTextFormat"></param>
    ''' <param name="strTextCoding"></param>
    ''' <param name="strContent"></param>
    ''' <param name="dDate"></param>
    ''' <param name="strLanguage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function intUpdateCampaignContent(ByVal intCampaignID As Integer, ByVal intTextFormat As Integer, ByVal strTextCoding As String, ByVal strContent As String, ByVal dDate As Date, ByVal strLanguage As String) As Object
        Return EmailCampaignDB.intUpdateCampaignContent(intCampaignID, intTextFormat, strTextCoding, strContent, dDate, strLanguage)
    End Function

    ''' <summary>
    ''' Used in Step4 
    ''' Update campaign with content
    ''' </summary>
    ''' <param name="intCampaignID"></param>    
    ''' <param name="strCampaignGreet"></param>
    ''' <param name="strCampaignContent"></param>
    ''' <param name="strCampaignSignature"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function intUpdateCampaignContent(ByVal intCampaignID As Integer, ByVal strCampaignEmail As String, ByVal strCampaignFrom As String, ByVal strCampaignSubject As String, ByVal intTextFormat As Integer, ByVal strTextCoding As String, ByVal strCampaignGreet As String, ByVal strCampaignContent As String, ByVal strCampaignSignature As String, ByVal dDateCreated As Date, ByVal strLanguage As String) As Integer
        Return EmailCampaignDB.intUpdateCampaignContent(intCampaignID, strCampaignEmail, strCampaignFrom, strCampaignSubject, intTextFormat, strTextCoding, strCampaignGreet, strCampaignContent, strCampaignSignature, dDateCreated, strLanguage)
    End Function

    ''' <summary>
    ''' Update the campaign with name
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <param name="strCampaignName"></param>
    ''' <param name="dDate"></param>
    ''' <returns></returns>
    Public Shared Function intUpdateCampaignName(ByVal intCampaignID As Integer, ByVal strCampaignName As String, ByVal dDate As Date) As Integer
        Return EmailCampaignDB.intUpdateCampaignName(intCampaignID, strCampaignName, dDate)
    End Function
    ''' <summary>
    ''' Update campaign with templated
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <param name="intTemplateID"></param>
    ''' <param name="dDate"></param>
    ''' <returns></returns>
    Public Shared Function intUpdateCampaignTemplate(ByVal intCampaignID As Integer, ByVal intTemplateID As Integer, ByVal dDate As Date) As Integer
        Return EmailCampaignDB.intUpdateCampaignTemplate(intCampaignID, intTemplateID, dDate)
    End Function
    ''' <summary>
    ''' Update campaign with date schedule
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <param name="dSchedule"></param>
    ''' <param name="intRegularInterval"></param>
    ''' <returns></returns>
    Public Shared Function intUpdateCampaignSchedule(ByVal intCampaignID As Integer, ByVal dSchedule As Date, ByVal intRegularInterval As Integer) As Integer
        Return EmailCampaignDB.intUpdateCampaignSchedule(intCampaignID, dSchedule, intRegularInterval)
    End Function

    ''' <summary>
    ''' Add to the Campaign Category relationship table.
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <param name="intCategoryID"></param>
    ''' <param name="intStatusID"></param>
    ''' <param name="dDate"></param>
    ''' <returns></returns>
    Public Shared Function intAddCategory(ByVal intCampaignID As Integer, ByVal intCategoryID As Integer, ByVal intStatusID As Integer, ByVal dDate As Date) As Integer
        Return EmailCampaignDB.intAddCategory(intCampaignID, intCategoryID, intStatusID, dDate)
    End Function

    ''' <summary>
    ''' Get the Categories of a campaign
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <returns></returns>
    Public Shared Function dsGetCategory(ByVal intCampaignID As Integer) As DataSet
        Return EmailCampaignDB.dsGetCategory(intCampaignID)
    End Function

    ''' <summary>
    ''' Update the status of CampaignCategory relationship
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <param name="intStatusID"></param>
    ''' <param name="dDate"></param>
    ''' <returns></returns>
    Public Overloads Shared Function intUpdateCampaignCategoryStatus(ByVal intCampaignID As Integer, ByVal intStatusID As Integer, ByVal dDate As Date) As Integer
        Return EmailCampaignDB.intUpdateCampaignCategoryStatus(intCampaignID, intStatusID, dDate)
    End Function

    ''' <summary>
    ''' Update the status of CampaignCaetgory relationship
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <param name="intCategoryID"></param>
    ''' <param name="intStatusID"></param>
    ''' <param name="dDate"></param>
    ''' <returns></returns>
    Public Overloads Shared Function intUpdateCampaignCategoryStatus(ByVal intCampaignID As Integer, ByVal intCategoryID As Integer, ByVal intStatusID As Integer, ByVal dDate As Date) As Integer
        Return EmailCampaignDB.intUpdateCampaignCategoryStatus(intCampaignID, intCategoryID, intStatusID, dDate)
    End Function

    ''' <summary>
    ''' Add record to CamapaignCategorySubscriber relationship table
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <param name="intCategoryID"></param>
    ''' <param name="intSubscriberID"></param>
    ''' <param name="intStatusID"></param>
    ''' <param name="dSendingStatusTime"></param>
    ''' <returns></returns>
    Public Shared Function intAddCampaignCategorySubscriber(ByVal intCampaignID As Integer, ByVal intCategoryID As Integer, ByVal intSubscriberID As Integer, ByVal intStatusID As Integer, ByVal dSendingStatusTime As Date) As Integer
        Return EmailCampaignDB.intAddCampaignCategorySubscriber(intCampaignID, intCategoryID, intSubscriberID, intStatusID, dSendingStatusTime)
    End Function

    ''' <summary>
    ''' Delete all of its subscribers (reset to 0 subscriber in queue)
    ''' </summary>
    ''' <param name="intCampaignID"></param>
    ''' <returns></returns>
    Public Shared Function intDeleteCampaignCategorySubscriber(ByVal intCampaignID As Integer) As Integer
        Return EmailCampaignDB.intDeleteCampaignCategorySubscriber(intCampaignID)
    End Function


    ''' <summary>
    ''' Copy campaign
    ''' </summary>
    ''' <param name="newCampaignName"></param>
    ''' <param name="oldCampaignID"></param>
    ''' <remark>intCopyCampaign</remark>
    Public Shared Function intCopyCampaign(ByVal newCampaignName As String, ByVal oldCampaignID As Integer) As Integer
        Return EmailCampaignDB.intCopyCampaign(newCampaignName, oldCampaignID)
    End Function

#End Region

End Class
End Namespace
