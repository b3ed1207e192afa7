Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports Spread.Data
Imports System.Text.RegularExpressions

''' <summary>
''' Web service that exposes campaign and subscription operations; every web method first turns the
''' login email and password into a user ID through userM.identifyUser and throws
''' SpreadWebserviceException when that ID is not positive, so no data call runs for a failed login.
''' </summary>
<WebService(Namespace:="http://spread.example/", Description:="Send email through Spread.", Name:="Spread Web Service")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Numeric values are fixed so a status can be cast to and from the integers the data layer
    ''' passes; Inexistent (-1) stands for a campaign that has no status.
    ''' </summary>
    Public Enum CampaignStatus
        Inexistent = -1
        Deleted = 0
        Sent = 1
        Draft = 2
        Pause = 3
        Sending = 4
        Waiting = 5
    End Enum
    ''' <summary>
    ''' Any (-1) is not a stored status: getSubscription uses it to skip filtering. The other names
    ''' are matched as text against the dataset's status column.
    ''' </summary>
    Public Enum SubscriptionStatus
        Any = -1
        Deleted = 0
        Active = 1
        Invisible = 5
    End Enum
    ''' <summary>
    ''' Read by subscriberM.Subscribe: On and Off force double opt-in on or off for this call, and
    ''' ReferToUserOption reads the account's own setting through userM.intGetOption.
    ''' </summary>
    Public Enum DoubleOptIn
        ReferToUserOption = -1
        [On] = 0
        Off = 1
    End Enum
    ''' <summary>
    ''' Only email is checked by the web methods; the other fields go to
    ''' subscriberM.intUpdateSubscriberInfo as given, with country resolved from its name to an ID
    ''' there.
    ''' </summary>
    Public Structure Subscriber
        Dim email, firstName, middleName, lastName, jobTitle, company, homePhone, address1 As String
        Dim address2, address3, city, state, country, postalCode, subPostalCode As String
        Dim customField1, customField2, customField3 As String
    End Structure
    ''' <summary>
    ''' signature is optional and defaulted to an empty string by createCampaign; every other field
    ''' must be set, as isCampaignArgsValid checks.
    ''' </summary>
    Public Structure Campaign
        Dim campaignName, fromEmail, from As String
        Dim subject, content, signature As String
        Dim schedule As Date
    End Structure


    ''' <summary>
    ''' Collects the name of every missing field into one message instead of stopping at the first,
    ''' and returns an empty string when all are present. The argument is ByRef so the trimmed
    ''' campaignName reaches the caller's copy of the structure, which createCampaign then uses for
    ''' its duplicate check and insert.
    ''' </summary>
    Public Function isCampaignArgsValid(ByRef campaignArgs As Campaign) As String
        Dim errorMsg As String = ""
        Dim is_err As Boolean = False
        ' Comparing Nothing with "" is True in Visual Basic, so the first test already catches a
        ' null string.
        If campaignArgs.campaignName = "" Or campaignArgs.campaignName Is Nothing Then
            errorMsg += "campaignName, "
            is_err = True
        Else
            campaignArgs.campaignName = campaignArgs.campaignName.Trim()
        End If
        If campaignArgs.fromEmail = "" Or campaignArgs.fromEmail Is Nothing Then
            errorMsg += "fromEmail, "
            is_err = True
        End If
        If campaignArgs.from = "" Or campaignArgs.from Is Nothing Then
            errorMsg += "from, "
            is_err = True
        End If
        If campaignArgs.subject = "" Or campaignArgs.subject Is Nothing Then
            errorMsg += "subject, "
            is_err = True
        End If
        If campaignArgs.content = "" Or campaignArgs.content Is Nothing Then
            errorMsg += "content, "
            is_err = True
        End If
        ' An unset schedule keeps the Date default of 1/1/0001 midnight, and the string is
        ' converted to a Date for this comparison, so only an unset schedule is reported here.
        If campaignArgs.schedule = "1/1/0001 12:00:00 AM" Then
            errorMsg += "schedule, "
            is_err = True
        End If
        ' Remove drops the trailing ", " of the last name. For example, missing subject and
        ' content give "Campaign Argument Error: subject, content is/are missing!".
        If is_err Then errorMsg = "Campaign Argument Error: " & errorMsg.Remove(errorMsg.Length - 2, 2) & " is/are missing!"
        Return errorMsg
    End Function
    <WebMethod(Description:="Create a new email campaign and send it out." & _
    "<br>Arguments:<br><br>" & _
    "loginEmail: Login Email of Spread.<br>" & _
    "password: Login Password of Spread.<br>" & _
    "campaignArgs: Campaign Class, includes campaignName, fromEmail, from, subject, content, signature and schedule<br>" & _
    "category: An array of string contains the names of categories added to this email campaign.<br>" & _
    "interval: Type of email Campaign. -1, send for once only. Non-negetive number, n days after subscribers subscribe." & _
    "<br><br>return campaignID.")> _
    Public Function createCampaign(ByVal loginEmail As String, ByVal password As String, _
                    ByVal campaignArgs As Campaign, _
                    ByVal category() As String, ByVal interval As Integer) As Integer
        ' Validation runs before authentication, but its message is only thrown after login and
        ' interval pass. Because campaignArgs is a structure passed ByVal, the trim done here
        ' affects only this method's copy.
        Dim errorMsg As String = isCampaignArgsValid(campaignArgs)
        Dim userID As Object = userM.identifyUser(loginEmail, password)
        ' userID is an Object, so this comparison and later uses are resolved at run time;
        ' identifyUser returns -1 when no login matches.
        If userID > 0 Then
            ' -1 means a one-off send and 0 or more means that many days after a subscriber
            ' subscribes; anything below -1 is refused.
            If interval >= -1 Then
                If errorMsg = "" Then
                    ' One minute of slack allows for clock drift and transit time: with now at
                    ' 10:00:00, a schedule of 9:59:30 is accepted and 9:58:00 is refused.
                    If campaignArgs.schedule >= (Date.Now.AddMinutes(-1)) Then
                        'Add campaign
                        If campaignArgs.signature Is Nothing Then campaignArgs.signature = ""
                        ' Checks run in a fixed order: duplicate name, verified sender address,
                        ' then categories, and the first failure is thrown.
                        If Not EmailCampaignM.isCampaignExist(userID, campaignArgs.campaignName) Then
                            If userM.isVerifiedEmail(userID, campaignArgs.fromEmail) Then
                                ' category must not be Nothing, since its Length sizes this array;
                                ' an empty array gives a zero-length ID array. The same array is
                                ' handed to isCategoryValid and then to addCampaignCategory.
                                Dim intCategoryIDs(category.Length - 1) As Integer
                                Dim checkCategory As String = EmailCampaignM.isCategoryValid(category, userID, intCategoryIDs)
                                If checkCategory = "" Then
                                    ' The campaign is stored with creation time now and status
                                    ' Waiting, so it is queued for the given schedule rather than
                                    ' sent here.
                                    Dim campaignID As Integer = EmailCampaignM.intAddCampaign(campaignArgs.campaignName, campaignArgs.fromEmail, _
                            campaignArgs.from, campaignArgs.subject, 1, "", "", campaignArgs.content, campaignArgs.signature, Date.Now, _
                            campaignArgs.schedule, userID, 0, 0, interval, CampaignStatus.Waiting)
                                    ' Category links are written only for a positive ID, yet the
                                    ' ID is returned either way, so a caller can receive zero or a
                                    ' negative value without an exception.
                                    If campaignID > 0 Then EmailCampaignM.addCampaignCategory(campaignID, intCategoryIDs)
                                    Return campaignID
                                Else
                                    Throw New SpreadWebserviceException(checkCategory)
                                End If
                            Else
                                Throw New SpreadWebserviceException("Email """ & campaignArgs.fromEmail & """ has not been verified yet!")
                            End If
                        Else
                            Throw New SpreadWebserviceException("Email Campaign """ & campaignArgs.campaignName & """ already exist!")
                        End If

                    Else
                        Throw New SpreadWebserviceException("Invalid schedule date! It should not be earlier than now.")
                    End If
                Else
                    Throw New SpreadWebserviceException(errorMsg)
                End If
            Else
                Throw New SpreadWebserviceException("Invalid Interval! Note: -1, send for once only. Non-negetive number, n days after subscribers subscribe.")
            End If
        Else
            Throw New SpreadWebserviceException("Spreader Email and Password not match!")
        End If
    End Function

    <WebMethod(Description:="Get the Status of an Email Campaign." & _
    "<br>Arguments:<br><br>" & _
    "loginEmail: Login Email of Spread.<br>" & _
    "password: Login Password of Spread.<br>" & _
    "CampaignID<br><br>return Status.")> _
    Public Function getCampaignStatus(ByVal loginEmail As String, ByVal password As String, ByVal campaignID As Integer) As CampaignStatus
        ' Both the campaign ID and the user ID are passed down, and the result is returned as a
        ' CampaignStatus value.
        Dim userID As Object = userM.identifyUser(loginEmail, password)
        If userID > 0 Then
            Return EmailCampaignM.getCampaignStatus(campaignID, userID)
        Else
            Throw New SpreadWebserviceException("Spreader Email and Password not match!")
        End If
    End Function

    <WebMethod(Description:="Get all subscriptions." & _
    "<br>Arguments:<br><br>" & _
    "loginEmail: Login Email of Spread.<br>" & _
    "password: Login Password of Spread." & _
    "<br><br>return dataset." & _
    "<br><br>Dataset Columns:" & _
    "<br>Subscription Name, description, status, no. of subscribers")> _
    Public Function getAllSubscription(ByVal loginEmail As String, ByVal password As String) As DataSet
        ' Returns the category dataset for the user unchanged; its columns are whatever
        ' categoryM.dsGetCategory produces.
        Dim userID As Object = userM.identifyUser(loginEmail, password)
        If userID > 0 Then
            Return categoryM.dsGetCategory(userID)
        Else
            Throw New SpreadWebserviceException("Spreader Email and Password not match!")
        End If
    End Function

    <WebMethod(Description:="Get subscriptions in particular Status." & _
    "<br>Arguments:<br><br>" & _
    "loginEmail: Login Email of Spread.<br>" & _
    "password: Login Password of Spread.<br>" & _
    "status<br><br>return dataset." & _
    "<br><br>Dataset Columns:" & _
    "<br>Subscription Name, description, status, no. of subscribers")> _
    Public Function getSubscription(ByVal loginEmail As String, ByVal password As String, ByVal status As SubscriptionStatus) As DataSet
        Dim userID As Object = userM.identifyUser(loginEmail, password)
        If userID > 0 Then
            ' Any returns the same unfiltered dataset that getAllSubscription gives.
            If status = SubscriptionStatus.Any Then
                Return categoryM.dsGetCategory(userID)
            Else
                ' Filtering goes through a DataView and copies the matching rows into a fresh
                ' table inside a new DataSet, leaving only the first table of the source.
                Dim dv As New DataView
                dv.Table = categoryM.dsGetCategory(userID).Tables(0)
                ' The enum name is used, not its number: Active becomes "status = 'Active'", so
                ' the status column must hold names for rows to match.
                dv.RowFilter = String.Format("status = '{0}'", status.ToString())
                Dim ds As New DataSet
                ds.Tables.Add(dv.ToTable())
                Return ds
            End If
        Else
            Throw New SpreadWebserviceException("Spreader Email and Password not match!")
        End If
    End Function

    <WebMethod(Description:="Create a new subscription." & _
    "<br>Arguments:<br><br>" & _
    "loginEmail: Login Email of Spread.<br>" & _
    "password: Login Password of Spread.<br>" & _
    "subscriptionName: Subscription Name<br>" & _
    "description: Description of the new subscription." & _
    "<br><br>return true if succeed.")> _
    Public Function createSubscription(ByVal loginEmail As String, ByVal password As String, _
                ByVal subscriptionName As String, ByVal description As String) As Boolean
        ' Returns True only when intAddCategory gives a positive ID; an empty name or an existing
        ' subscription with the same name raises an exception instead.
        Dim userID As Object = userM.identifyUser(loginEmail, password)
        If userID > 0 Then
            If subscriptionName = "" Or subscriptionName Is Nothing Then
                Throw New SpreadWebserviceException("Please provide a subscription Name.")
            Else

                ' A subscription ID of 0 means no subscription of this name exists for the user.
                If categoryM.intGetSubscriptionID(userID, subscriptionName) = 0 Then
                    Return categoryM.intAddCategory(subscriptionName, userID, description) > 0
                Else
                    Throw New SpreadWebserviceException("Subscription """ & subscriptionName & """ already exist!")
                End If

            End If
        Else
            Throw New SpreadWebserviceException("Spreader Email and Password not match!")
        End If
        Return userID
    End Function


    <WebMethod(Description:="Add new/existing subscriber into a subscription." & _
    "<br>Arguments:<br><br>" & _
    "loginEmail: Login Email of Spread.<br>" & _
    "password: Login Password of Spread.<br>" & _
    "subscriptionEmail: Subscriber's email to be added.<br>" & _
    "subscription: The subscription where the subscriber being added.<br>" & _
    "optInType: Double Opt-In Option." & _
    "<br><br>return true if the subscriber need to be confirmed." & _
    "<br><br>Remarks: Subscriber would receive confirmation email if user's Double Opt-in option is ON.")> _
    Public Function addSubscriberByEmail(ByVal loginEmail As String, ByVal password As String, _
                        ByVal subscriberEmail As String, _
                        ByVal subscription As String, ByVal optInType As DoubleOptIn) As Boolean
        ' Returns True when Subscribe sent a confirmation email, which happens for a new
        ' subscriber under double opt-in or for a known subscriber who was neither active nor
        ' permanently deleted.
        Dim userID As Object = userM.identifyUser(loginEmail, password)
        If userID > 0 Then
            If subscriberEmail = "" Or subscriberEmail Is Nothing Then
                Throw New SpreadWebserviceException("Please provide a subscriber email.")
            Else
                'Validate Email
                Dim re As Regex = New Regex("^([0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$")
                If re.IsMatch(subscriberEmail) Then
                    ' The subscription is looked up by name within the user's account; 0 or less
                    ' means it does not exist.
                    Dim categoryID As Object = categoryM.intGetSubscriptionID(userID, subscription)
                    If categoryID > 0 Then
                        Dim ints() As Integer = subscriberM.Subscribe(userID, categoryID, subscriberEmail, optInType)
                        ' Subscribe returns {subscriberID, confirmation flag}, the flag holding
                        ' CInt(True) = -1 or 0, which CBool maps back to True or False.
                        Return CBool(ints(1))
                    Else
                        Throw New SpreadWebserviceException("Subscription """ & subscription & """ does not exist!")
                    End If
                Else
                    Throw New SpreadWebserviceException("Email address """ & subscriberEmail & """ is not valid!")
                End If
            End If

        Else
            Throw New SpreadWebserviceException("Spreader Email and Password not match!")
        End If
    End Function

    <WebMethod(Description:="Add new/existing subscriber into a subscription." & _
    "<br>Arguments:<br><br>" & _
    "loginEmail: Login Email of Spread.<br>" & _
    "password: Login Password of Spread.<br>" & _
    "SubscriberArgs: email, firstName, middleName, lastName, jobTitle, company, homePhone, address1, address2, address3, city, state, country," & _
    "postalCode, subPostalCode, customField1, customField2, customField3.<br>" & _
    "subscription: The subscription where the subscriber being added.<br>" & _
    "optInType: Double Opt-In Option." & _
    "<br><br>return true if the subscriber need to be confirmed." & _
    "<br><br>Remarks: Subscriber would receive confirmation email if user's Double Opt-in option is ON.")> _
    Public Function addSubscriberByInfo(ByVal loginEmail As String, ByVal password As String, _
                        ByVal subscriberArgs As Subscriber, _
                        ByVal subscription As String, ByVal optInType As DoubleOptIn) As Boolean
        ' Same flow as addSubscriberByEmail, followed by writing the profile fields onto the
        ' subscriber record.
        Dim userID As Object = userM.identifyUser(loginEmail, password)
        If userID > 0 Then
            If subscriberArgs.email = "" Or subscriberArgs.email Is Nothing Then
                Throw New SpreadWebserviceException("Please provide a subscriber email.")
            Else
                'Validate Email
                Dim re As Regex = New Regex("^([0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$")
                If re.IsMatch(subscriberArgs.email) Then
                    Dim categoryID As Object = categoryM.intGetSubscriptionID(userID, subscription)
                    If categoryID > 0 Then
                        Dim ints() As Integer = subscriberM.Subscribe(userID, categoryID, subscriberArgs.email, optInType)
                        ' Subscribe throws when it ends without a positive subscriber ID, so the
                        ' guard below only skips the update if that changes.
                        Dim subscriberID As Integer = ints(0)
                        Dim addSuccess As Boolean = CBool(ints(1))
                        ' Profile fields overwrite the stored ones with the values sent, including
                        ' Nothing for fields left unset; the update's return value is not checked.
                        If subscriberID > 0 Then subscriberM.intUpdateSubscriberInfo(subscriberID, subscriberArgs.firstName, subscriberArgs.middleName, subscriberArgs.lastName, subscriberArgs.jobTitle, subscriberArgs.company, subscriberArgs.homePhone, subscriberArgs.address1, subscriberArgs.address2, subscriberArgs.address3, subscriberArgs.city, subscriberArgs.state, subscriberArgs.country, subscriberArgs.postalCode, subscriberArgs.subPostalCode, subscriberArgs.customField1, subscriberArgs.customField2, subscriberArgs.customField3)
                        Return addSuccess
                    Else
                        Throw New SpreadWebserviceException("Subscription """ & subscription & """ does not exist!")
                    End If
                Else
                    Throw New SpreadWebserviceException("Email address """ & subscriberArgs.email & """ is not valid!")
                End If
            End If

        Else
            Throw New SpreadWebserviceException("Spreader Email and Password not match!")
        End If
    End Function

    <WebMethod(Description:="Add new/existing subscribers into a subscription." & _
    "<br>Arguments:<br><br>" & _
    "loginEmail: Login Email of Spread.<br>" & _
    "password: Login Password of Spread.<br>" & _
    "SubscriberArgs(): email, firstName, middleName, lastName, jobTitle, company, homePhone, address1, address2, address3, city, state, country," & _
    "postalCode, subPostalCode, customField1, customField2, customField3.<br>" & _
    "subscription: The subscription where the subscriber being added.<br>" & _
    "optInType: Double Opt-In Option." & _
    "<br><br>return dataset containing error messages if any." & _
    "<br><br>Remarks: Subscriber would receive confirmation email if user's Double Opt-in option is ON.")> _
    Public Function addSubscribersByInfo(ByVal loginEmail As String, ByVal password As String, _
                    ByVal subscriberArgs() As Subscriber, _
                    ByVal subscription As String, ByVal optInType As DoubleOptIn) As DataSet
        ' One row per failed subscriber holding its email and exception message; an empty table
        ' means every subscriber was added.
        Dim dt As New DataTable
        dt.Columns.Add("Email", GetType(String), "")
        dt.Columns.Add("Error", GetType(String), "")
        Dim ds As New DataSet
        ' subscriberArgs must not be Nothing. Each entry goes through addSubscriberByInfo
        ' separately, so the login is checked again for every entry and one failure does not stop
        ' the rest.
        For x As Integer = 0 To subscriberArgs.GetUpperBound(0)
            Try
                ' The confirmation flag returned for each entry is discarded; only failures are
                ' reported.
                addSubscriberByInfo(loginEmail, password, subscriberArgs(x), subscription, optInType)
            Catch ex As Exception
                Dim row As DataRow = dt.NewRow()
                row(0) = subscriberArgs(x).email
                row(1) = ex.Message
                dt.Rows.Add(row)
            End Try
        Next
        ds.Tables.Add(dt)
        Return ds
    End Function
End Class

''' <summary>
''' Carries a message meant for the caller; ASP.NET web services return an exception thrown from a
''' web method to the client as a SOAP fault with that message.
''' </summary>
Public Class SpreadWebserviceException
    Inherits System.ApplicationException
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class

''' <summary>
''' Business logic between the web methods and SubscriberDB, CategoryDB and PeakSubscriberDB: it
''' decides how a subscriber is added or reactivated, links them to a subscription and records the
''' account's peak subscriber count.
''' </summary>
Public Class subscriberM

    ''' <summary>
    ''' The value 1 serves as the active status for users, for subscription links and for counting
    ''' active subscribers.
    ''' </summary>
    Private Const intActive As Integer = 1
    ''' <summary>
    ''' User status that, like intActive, allows peak records to be written.
    ''' </summary>
    Private Const intTrial As Integer = 4
    ''' <summary>
    ''' Option selector passed to userM.intGetOption to read the double opt-in setting.
    ''' </summary>
    Private Const intDoubleOpt As Integer = 1

    ''' <summary>
    ''' Numeric values are cast directly from the status_id column by intGetSubscriberStatusID.
    ''' </summary>
    Friend Enum SubscriberStatus
        Inexistent = -1
        Deleted = 0
        Active = 1
        Unsubscribe = 3
        Trial = 4
        PermanentlyDeleted = 7
        Unconfirmed = 8
        Undeliverable = 9
        SpamReporter = 10
    End Enum

    ''' <summary>
    ''' Passes every argument straight to SubscriberDB with no checks of its own.
    ''' </summary>
    Friend Shared Function intAddSubscriber(ByVal strSubscriberEmail As String, ByVal intStatusID As Integer, ByVal dDate As Date, _
    ByVal intUserID As Integer, ByVal strFirstName As String, ByVal strMiddleName As String, _
    ByVal strLastName As String, ByVal strJobTitle As String, ByVal strCompanyName As String, _
    ByVal strHomePhone As String, ByVal strAddress1 As String, ByVal strAddress2 As String, _
    ByVal strAddress3 As String, ByVal strCity As String, ByVal strState As String, ByVal intCountryID As Integer, _
    ByVal strPostalCode As String, ByVal strSubPostCode As String, ByVal strCustomField1 As String, _
    ByVal strCustomField2 As String, ByVal strCustomField3 As String) As Integer
        Return SubscriberDB.intAddSubscriber(strSubscriberEmail, intStatusID, dDate, intUserID, strFirstName, strMiddleName, strLastName, strJobTitle, strCompanyName, strHomePhone, strAddress1, strAddress2, strAddress3, strCity, strState, intCountryID, strPostalCode, strSubPostCode, strCustomField1, strCustomField2, strCustomField3)
    End Function
    ''' <summary>
    ''' Reads status_id from the last row returned, or Inexistent (-1) when the subscriber has no
    ''' row, which is also the result for subscriber ID 0.
    ''' </summary>
    Private Shared Function intGetSubscriberStatusID(ByVal intSubscriberID As Integer) As SubscriberStatus
        Dim ds As DataSet = SubscriberDB.dsGetSingleSubscriber(intSubscriberID)
        Dim dt As DataTable = ds.Tables(0)
        Dim drRow As DataRow
        Dim returnInt As Integer = -1
        For Each drRow In dt.Rows
            returnInt = CInt(drRow.Item("status_id"))
        Next
        Return CType(returnInt, SubscriberStatus)
    End Function
    ''' <summary>
    ''' Returns {subscriberID, CInt(sentConfirmEmail)}. A known subscriber that is active keeps its
    ''' record; one in any other status except permanently deleted is set to Unconfirmed and sent a
    ''' confirmation whatever the opt-in choice; an unknown or permanently deleted email gets a new
    ''' record, Active without double opt-in or Unconfirmed with a confirmation email under it. The
    ''' link to the subscription is then created or reactivated.
    ''' </summary>
    Friend Shared Function Subscribe(ByVal intUserID As Integer, ByVal intSubscriptionID As Integer, _
                ByVal strEmail As String, ByVal type As Service.DoubleOptIn) As Integer()
        Try
            Dim subscriberID As Integer = SubscriberDB.intCheckSubscriberExist(intUserID, strEmail)
            Dim currentStatus As SubscriberStatus = intGetSubscriberStatusID(subscriberID)
            Dim sentConfirmEmail As Boolean = False
            Dim doubleOpt As Boolean
            Select Case type
                Case Service.DoubleOptIn.On
                    doubleOpt = True
                Case Service.DoubleOptIn.Off
                    doubleOpt = False
                Case Service.DoubleOptIn.ReferToUserOption
                    ' The stored option is converted with CBool, so any non-zero value turns
                    ' double opt-in on; intGetOption returns 0 when the user has no option row.
                    doubleOpt = CBool(userM.intGetOption(intUserID, intDoubleOpt))
            End Select

            If subscriberID > 0 AndAlso Not (currentStatus = SubscriberStatus.PermanentlyDeleted _
                   Or currentStatus = SubscriberStatus.Active) Then
                'is subscribers
                SubscriberDB.intUpdateSubscriberStatus(subscriberID, SubscriberStatus.Unconfirmed)
                emailM.sendConfirmEmail(intUserID, subscriberID, strEmail)
                sentConfirmEmail = True
            ElseIf subscriberID = 0 Or currentStatus = SubscriberStatus.PermanentlyDeleted Then
                'add subscriber
                If Not doubleOpt Then
                    subscriberID = SubscriberDB.intAddSubscriber(strEmail, SubscriberStatus.Active, intUserID)
                Else
                    subscriberID = SubscriberDB.intAddSubscriber(strEmail, SubscriberStatus.Unconfirmed, intUserID)
                    If subscriberID > 0 Then
                        emailM.sendConfirmEmail(intUserID, subscriberID, strEmail)
                        sentConfirmEmail = True
                    End If

                End If
            End If

            ' Covers a failed insert and an existing-subscriber lookup that returned a negative
            ' ID, which neither branch above handles.
            If subscriberID <= 0 Then Throw New SpreadWebserviceException("Fail to add subscriber.")

            ' A negative result is taken to mean the link already exists, so its status is set
            ' back to active with today's date instead.
            Dim categorySubscriberID As Integer = CategoryDB.intAddSubscriber(intSubscriptionID, subscriberID, Date.Now, intActive)
            If categorySubscriberID < 0 Then
                CategoryDB.intUpdateCategorySubscriberStatus(intSubscriptionID, subscriberID, Date.Now, intActive)
            End If

            ' Runs on every successful subscribe; its returned count is not used here.
            intAddPeakRecord(intUserID)

            Return New Integer() {subscriberID, CInt(sentConfirmEmail)}
        Catch ex As Exception
            ' The caller reports the failure (a SOAP fault, or an error row of a batch).
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Keeps one peak row per month for active or trial users. With no history, the current
    ''' active-subscriber count is stored dated at registration. Otherwise, if the latest month plus
    ''' one month is already past, a new row dated that next month is added; else the latest row is
    ''' raised when the count exceeds it. Example: latest row 1 March, now 15 April gives next month
    ''' 1 April, so a new row for 1 April is added. Each call advances at most one month.
    ''' </summary>
    Private Shared Function intAddPeakRecord(ByVal intUserID As Integer) As Integer
        Dim countSubscriber As Integer = 0
        Dim userDS As DataSet = UserDB.dsGetUser(intUserID)
        Dim userDT As DataTable = userDS.Tables(0)
        Dim registered_date As Date = Date.Now
        Dim user_status As Integer = 0
        ' If the user has no row, status stays 0 and no peak work is done.
        For Each dr As DataRow In userDT.Rows
            registered_date = CDate(dr.Item("date_registered"))
            user_status = dr.Item("status_id")
        Next

        If user_status = intActive Or user_status = intTrial Then
            Dim intPeakCount As Integer = intGetLatestPeak(intUserID)
            If intPeakCount < 0 Then
                'no history record
                countSubscriber = PeakSubscriberDB.intGetSubscriberCount(intUserID, subscriberM.intActive)
                PeakSubscriberDB.intAddPeakSubscriber(intUserID, countSubscriber, registered_date)
            Else
                'have history record
                Dim ds As DataSet = PeakSubscriberDB.dsGetLatestPeak(intUserID)
                Dim dt As DataTable = ds.Tables(0)
                Dim last_month As Date = Date.Now
                Dim next_month As Date = Date.Now
                Dim peakSubscriber As Integer = 0
                For Each dr As DataRow In dt.Rows
                    last_month = CDate(dr.Item("month"))
                    peakSubscriber = CInt(dr.Item("peak_subscriber"))
                Next

                next_month = last_month.AddMonths(1)
                countSubscriber = PeakSubscriberDB.intGetSubscriberCount(intUserID, subscriberM.intActive)

                If next_month < Date.Now Then
                    'add new record
                    PeakSubscriberDB.intAddPeakSubscriber(intUserID, countSubscriber, next_month)
                Else
                    'update latest record
                    If peakSubscriber < countSubscriber Then
                        PeakSubscriberDB.intUpdateLatestPeak(intUserID, countSubscriber, last_month)
                    Else
                        ' The returned value is the higher of the stored peak and the current
                        ' count.
                        countSubscriber = peakSubscriber
                    End If
                End If

            End If
        End If

        Return countSubscriber
    End Function
    ''' <summary>
    ''' Returns -1 when the user has no peak row, which intAddPeakRecord treats as no history;
    ''' otherwise the peak of the last row read.
    ''' </summary>
    Private Shared Function intGetLatestPeak(ByVal intUserID As Integer) As Integer
        Dim ds As DataSet = PeakSubscriberDB.dsGetLatestPeak(intUserID)
        Dim dt As DataTable = ds.Tables(0)
        Dim dr As DataRow
        Dim peakSubscriber As Integer
        For Each dr In dt.Rows
            peakSubscriber = CInt(dr.Item("peak_subscriber"))
        Next
        If dr Is Nothing Then Return -1

        Return peakSubscriber
    End Function
    ''' <summary>
    ''' Returns the ID of the first country whose name contains the given text, ignoring case, or 0
    ''' for an empty input or no match; a short fragment can therefore match an unintended country
    ''' listed earlier.
    ''' </summary>
    Private Shared Function intGetCountryID(ByVal country As String) As Integer
        Dim countryDS As DataSet
        Dim countryDT As DataTable
        Dim dr As DataRow
        Dim intCountryID As Integer = 0

        If Not String.IsNullOrEmpty(country) Then
            countryDS = GeneralDB.dsGetCountry()
            countryDT = countryDS.Tables(0)
            For Each dr In countryDT.Rows
                If dr.Item("country").ToString.ToLower.Contains(country.ToLower) Then
                    intCountryID = CInt(dr.Item("country_id").ToString)
                    Exit For
                End If
            Next
        End If

        Return intCountryID
    End Function
    Friend Shared Function intUpdateSubscriberInfo(ByVal intSubscriberID As Integer, ByVal strFirstName As String, _
    ByVal strMiddleName As String, ByVal strLastName As String, ByVal strJobTitle As String, _
    ByVal strCompanyName As String, ByVal strHomePhone As String, ByVal strAddress1 As String, _
    ByVal strAddress2 As String, ByVal strAddress3 As String, ByVal strCity As String, ByVal strState As String, _
    ByVal country As String, ByVal strPostalCode As String, ByVal strSubPostCode As String, _
    ByVal strCustomField1 As String, ByVal strCustomField2 As String, ByVal strCustomField3 As String) As Integer
        ' The country name is turned into an ID here, so an unknown name is stored as 0.
        Dim intCountryID As Integer = intGetCountryID(country)
        Return SubscriberDB.intUpdateSubscriberInfo(intSubscriberID, strFirstName, strMiddleName, strLastName, strJobTitle, _
        strCompanyName, strHomePhone, strAddress1, strAddress2, strAddress3, strCity, strState, _
        intCountryID, strPostalCode, strSubPostCode, strCustomField1, strCustomField2, strCustomField3)
    End Function

End Class
''' <summary>
''' Account lookups used by the web methods: login by email and password hash, account options and
''' checks against the account's registered email addresses.
''' </summary>
Public Class userM

    Private Const intDoubleOpt As Integer = 1

    Friend Shared Function dsGetUser(ByVal intUserID As Integer) As DataSet
        Return UserDB.dsGetUser(intUserID)
    End Function
    ''' <summary>
    ''' Hashes the password with Encrypt and compares it with the stored Password of each row for
    ''' the email; the ID of the last matching row wins, and -1 means no match.
    ''' </summary>
    Friend Shared Function identifyUser(ByVal strEmail As String, ByVal strPassword As String) As Integer
        Dim intUserID As Integer = -1
        strPassword = Encrypt(strPassword)
        Dim dt As DataTable = UserDB.dsGetUser(strEmail).Tables(0)
        For Each dr As DataRow In dt.Rows
            If strPassword = dr.Item("Password").ToString Then
                intUserID = CInt(dr.Item("UserID"))
            End If
        Next
        Return intUserID

    End Function
    ''' <summary>
    ''' Returns double_opt_in from the last option row. When no row is read, which also happens if
    ''' intoption is not the double opt-in selector, a default option record is created and 0
    ''' returned.
    ''' </summary>
    Friend Shared Function intGetOption(ByVal intUserID As Integer, ByVal intoption As Integer) As Integer
        Dim dt As DataTable = UserDB.dtGetOption(intUserID)
        Dim dr As DataRow
        Dim intReturnOption As Integer
        If intoption = intDoubleOpt Then
            For Each dr In dt.Rows
                intReturnOption = dr.Item("double_opt_in")
            Next
        End If
        If dr Is Nothing Then
            UserDB.addOptionRecord(intUserID)
            Return 0
        End If
        Return intReturnOption
    End Function
    ''' <summary>
    ''' Hashes the UTF-16 bytes of the string with MD5 and returns the 16 bytes as upper-case hex
    ''' pairs separated by hyphens, the form identifyUser compares against the stored password.
    ''' </summary>
    Friend Shared Function Encrypt(ByVal cleanString As String) As String
        ' Step 1. Create the new UnicodeEncoding class.
        Dim u As New System.Text.UnicodeEncoding
        ' Step 2. Get a byte array from the string.
        Dim bytes As Byte() = u.GetBytes(cleanString)

        ' Step 3. The MD5 algorithm converts the byte array to a 128 bit whole number -
        ' this is the MD5 hash code - stored in a byte array
        Dim hashValue As Byte() = CType(System.Security.Cryptography.CryptoConfig.CreateFromName("MD5"), System.Security.Cryptography.HashAlgorithm).ComputeHash(bytes)
        Return System.BitConverter.ToString(hashValue)
    End Function
    ''' <summary>
    ''' Makes every column of the email table the primary key so Rows.Find can look up strEmail;
    ''' Find is given one key value, so the table is expected to hold a single email column. Returns
    ''' True when that address is registered for the user.
    ''' </summary>
    Friend Shared Function isVerifiedEmail(ByVal userID As Integer, ByVal strEmail As String) As Boolean
        Dim dt As DataTable = UserDB.dsGetUserEmail(userID).Tables(0)
        Dim keys(dt.Columns.Count - 1) As DataColumn
        dt.Columns.CopyTo(keys, 0)
        With dt
            .PrimaryKey = keys
        End With
        If dt.Rows.Find(strEmail) Is Nothing Then
            Return False
        End If
        Return True
    End Function

End Class
