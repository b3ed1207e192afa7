Imports System.Xml

' The web service's methods, by SOAP 1.1 calls over HTTP to web/service/Service.asmx.
Public Class WebServiceTests
    ''' <summary>
    ''' Ns is both the body element's namespace and the prefix of the SOAPAction header.
    ''' </summary>
    Private Const Ns As String = "http://spread.example/"
    Private Const Password As String = "pw"

    ' One spreader for the class: signed up on the admin site, login e-mail verified (a campaign's
    ' from address must be verified).
    Private Shared ReadOnly Spreader As New Lazy(Of String)(AddressOf SignUp)

    ''' <summary>
    ''' The account is verified by opening the link in the latest mail sent to the new address.
    ''' </summary>
    Private Shared Function SignUp() As String
        Dim email As String = Db.NewEmail("ws")
        Dim b As New Browser()
        b.SignUp("Service User", email, Password)
        Call New Browser().GetPage(Mailbox.Link(Mailbox.Latest(email), "VerifyAccount.aspx"))
        Return email
    End Function

    ' Posts a SOAP 1.1 envelope; returns the response document (a result or a soap:Fault).
    Private Shared Function Soap(ByVal method As String, ByVal args As String, Optional ByVal login As String = Nothing, Optional ByVal pw As String = Password) As XmlDocument
        If login Is Nothing Then login = Spreader.Value
        ' The args are spliced in as raw XML, so callers pass ready-made, escaped elements.
        Dim body As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
            "<" & method & " xmlns=""" & Ns & """><loginEmail>" & login & "</loginEmail><password>" & pw & "</password>" & args & "</" & method & "></soap:Body></soap:Envelope>"
        Dim b As New Browser()
        ' The SOAPAction header is quoted and ends with the method name, as SOAP 1.1 over HTTP
        ' expects.
        b.Send(Browser.Service & "Service.asmx", body, False, "text/xml; charset=utf-8",
               New Dictionary(Of String, String) From {{"SOAPAction", """" & Ns & method & """"}})
        Dim doc As New XmlDocument()
        ' LoadXml throws if the answer is not XML, so a non-SOAP error fails the test here.
        doc.LoadXml(b.Html)
        Return doc
    End Function

    Private Shared Function Result(ByVal doc As XmlDocument) As String
        ' The XPath takes the last six characters of each local name. For example,
        ' "createSubscriptionResult" has 24 characters, and substring from 19 gives "Result". The
        ' first such element in document order is used.
        Dim node As XmlNode = doc.SelectSingleNode("//*[substring(local-name(), string-length(local-name()) - 5) = 'Result']")
        Assert.True(node IsNot Nothing, "no result: " & doc.OuterXml)
        Return node.InnerText
    End Function

    Private Shared Function Fault(ByVal doc As XmlDocument) As String
        ' In SOAP 1.1, faultstring has no namespace, so a plain name path finds it.
        Dim node As XmlNode = doc.SelectSingleNode("//faultstring")
        Assert.True(node IsNot Nothing, "no fault: " & doc.OuterXml)
        Return node.InnerText
    End Function

    ' The rows of a returned DataSet: one dictionary (column -> value) per row.
    Private Shared Function Rows(ByVal doc As XmlDocument) As List(Of Dictionary(Of String, String))
        Dim list As New List(Of Dictionary(Of String, String))
        ' Each child of the DataSet's NewDataSet element is one row.
        For Each row As XmlNode In doc.SelectNodes("//*[local-name()='NewDataSet']/*")
            Dim d As New Dictionary(Of String, String)
            For Each c As XmlNode In row.ChildNodes
                ' DecodeName turns escaped XML names back into column names: "_x0020_" becomes a
                ' space. This is how keys such as "Subscription Name" arise.
                d(XmlConvert.DecodeName(c.LocalName)) = c.InnerText
            Next
            list.Add(d)
        Next
        Return list
    End Function

    Private Shared Function NewList() As String
        Dim name As String = "list" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' A new list must answer "true"; any other answer fails here.
        Assert.Equal("true", Result(Soap("createSubscription", "<subscriptionName>" & name & "</subscriptionName><description>about " & name & "</description>")))
        Return name
    End Function

    Private Shared Function Subscriber(ByVal email As String, ByVal extra As String) As String
        Return "<email>" & email & "</email>" & extra
    End Function

    <Fact>
    Public Sub WrongPassword_IsASoapFault()
        Dim doc As XmlDocument = Soap("getAllSubscription", "", Spreader.Value, "wrong")
        Assert.Contains("Spreader Email and Password not match!", Fault(doc))
    End Sub

    <Fact>
    Public Sub CreateSubscription_AddsAListOnce()
        Dim name As String = NewList()
        Assert.Equal(1, CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_Category c JOIN Users u ON u.UserID = c.user_id WHERE u.Email = @p0 AND c.category_name = @p1 AND c.status_id = 1", Spreader.Value, name)))
        Assert.Contains("already exist", Fault(Soap("createSubscription", "<subscriptionName>" & name & "</subscriptionName>")))
        ' A name the database refuses (over 255 characters) adds nothing and answers false.
        Assert.Equal("false", Result(Soap("createSubscription", "<subscriptionName>" & New String("n"c, 300) & "</subscriptionName>")))
    End Sub

    <Fact>
    Public Sub GetAllSubscription_ListsNameDescriptionStatusAndCount()
        Dim name As String = NewList()
        Soap("addSubscriberByEmail", "<subscriberEmail>" & Db.NewEmail("all") & "</subscriberEmail><subscription>" & name & "</subscription><optInType>Off</optInType>")
        ' Single fails unless exactly one row has the new list's name.
        Dim row As Dictionary(Of String, String) = Rows(Soap("getAllSubscription", "")).Single(Function(r) r("Subscription Name") = name)
        Assert.Equal("about " & name, row("description"))
        Assert.Equal("Active", row("status"))
        Assert.Equal("1", row("No. of Subscribers"))
    End Sub

    <Fact>
    Public Sub GetSubscription_FiltersByStatus()
        Dim name As String = NewList()
        Assert.Contains(Rows(Soap("getSubscription", "<status>Active</status>")), Function(r) r("Subscription Name") = name)
        Assert.Contains(Rows(Soap("getSubscription", "<status>Any</status>")), Function(r) r("Subscription Name") = name)
        Assert.DoesNotContain(Rows(Soap("getSubscription", "<status>Invisible</status>")), Function(r) r("Subscription Name") = name)
    End Sub

    <Fact>
    Public Sub CreateCampaign_AddsAWaitingCampaignForTheLists()
        Dim list As String = NewList()
        Dim name As String = "camp" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The campaign name is sent padded with spaces, but the stored name at the check below has
        ' none.
        Dim campaign As String = "<campaignArgs><campaignName> " & name & " </campaignName><fromEmail>" & Spreader.Value & "</fromEmail><from>Service User</from>" &
            "<subject>Hello</subject><content>&lt;p&gt;Hi [FIRSTNAME]&lt;/p&gt;</content><schedule>" & Date.Now.AddMinutes(10).ToString("s") & "</schedule></campaignArgs>"
        ' The lists go as a string array under category. The answer is the new campaign's id.
        Dim id As Integer = CInt(Result(Soap("createCampaign", campaign & "<category><string>" & list & "</string></category><interval>-1</interval>")))
        Assert.True(id > 0)
        Assert.Equal(name, CStr(Db.Scalar("SELECT campaign_name FROM NewsLetterSystem_EmailCampaign WHERE campaign_id = @p0", id)))
        ' The stored campaign's status_id is expected to be 5.
        Assert.Equal(5, CInt(Db.Scalar("SELECT status_id FROM NewsLetterSystem_EmailCampaign WHERE campaign_id = @p0", id)))
        Assert.Equal(list, CStr(Db.Scalar("SELECT c.category_name FROM NewsLetterSystem_CampaignCategory cc JOIN NewsLetterSystem_Category c ON c.category_id = cc.category_id WHERE cc.campaign_id = @p0", id)))

        Assert.Contains("already exist", Fault(Soap("createCampaign", campaign & "<category><string>" & list & "</string></category><interval>-1</interval>")))
        ' The name gets an "x" so the duplicate check passes, and the unverified from address is
        ' what is refused.
        Assert.Contains("has not been verified", Fault(Soap("createCampaign", campaign.Replace(Spreader.Value, "other@test.example.com").Replace(name, name & "x") & "<category><string>" & list & "</string></category><interval>-1</interval>")))
        ' The "y" suffix again avoids the duplicate name, so the unknown list is what is refused.
        Assert.Contains("do(es) not exist", Fault(Soap("createCampaign", campaign.Replace(name, name & "y") & "<category><string>nolist</string></category><interval>-1</interval>")))
    End Sub

    <Fact>
    Public Sub GetCampaignStatus_OfOwnCampaignOnly()
        Dim list As String = NewList()
        Dim campaign As String = "<campaignArgs><campaignName>st" & list & "</campaignName><fromEmail>" & Spreader.Value & "</fromEmail><from>S</from>" &
            "<subject>S</subject><content>C</content><schedule>" & Date.Now.AddDays(1).ToString("s") & "</schedule></campaignArgs>"
        Dim id As String = Result(Soap("createCampaign", campaign & "<category><string>" & list & "</string></category><interval>-1</interval>"))
        Assert.Equal("Waiting", Result(Soap("getCampaignStatus", "<campaignID>" & id & "</campaignID>")))
        ' An id 100000 past one just made is not expected to exist.
        Assert.Equal("Inexistent", Result(Soap("getCampaignStatus", "<campaignID>" & (CInt(id) + 100000) & "</campaignID>")))
        ' Another account asking about this spreader's campaign gets the same answer as for a
        ' missing id.
        Assert.Equal("Inexistent", Result(Soap("getCampaignStatus", "<campaignID>" & id & "</campaignID>", "admin@spread.local", "admin")))
    End Sub

    <Fact>
    Public Sub AddSubscriberByEmail_AddsActiveOrMailsAConfirmation()
        Dim list As String = NewList()
        Dim plain As String = Db.NewEmail("plain"), confirm As String = Db.NewEmail("confirm")
        Dim args As String = "<subscription>" & list & "</subscription><optInType>{0}</optInType>"
        ' With opt-in Off, the call answers "false" and the subscriber is stored with status_id 1.
        Assert.Equal("false", Result(Soap("addSubscriberByEmail", "<subscriberEmail>" & plain & "</subscriberEmail>" & String.Format(args, "Off"))))
        Assert.Equal(1, CInt(Db.Scalar("SELECT status_id FROM NewsLetterSystem_Subscriber WHERE subscriber_email = @p0", plain)))

        ' With opt-in On, the call answers "true", the status_id is 8, and a confirmation mail
        ' carrying a ConfirmOptIn link is sent.
        Assert.Equal("true", Result(Soap("addSubscriberByEmail", "<subscriberEmail>" & confirm & "</subscriberEmail>" & String.Format(args, "On"))))
        Assert.Equal(8, CInt(Db.Scalar("SELECT status_id FROM NewsLetterSystem_Subscriber WHERE subscriber_email = @p0", confirm)))
        Assert.StartsWith("http://127.0.0.1:8081/ConfirmOptIn.aspx?a=", Mailbox.Link(Mailbox.Latest(confirm), "ConfirmOptIn.aspx"))
        ' Both addresses are linked to the list, whichever opt-in they used.
        Assert.Equal(2, CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_CategorySubscriber cs JOIN NewsLetterSystem_Subscriber s ON s.subscriber_id = cs.subscriber_id WHERE s.subscriber_email IN (@p0, @p1)", plain, confirm)))
    End Sub

    <Fact>
    Public Sub AddSubscriberByEmail_RejectsAnInvalidAddress()
        Dim list As String = NewList()
        Assert.Contains("is not valid", Fault(Soap("addSubscriberByEmail", "<subscriberEmail>no-at-sign.example.com</subscriberEmail><subscription>" & list & "</subscription><optInType>Off</optInType>")))
        Assert.Contains("is not valid", Fault(Soap("addSubscriberByInfo", "<subscriberArgs><email>a@@b</email></subscriberArgs><subscription>" & list & "</subscription><optInType>Off</optInType>")))
        ' An address too long for the database is a fault, not an answer that looks like success.
        Dim tooLong As String = New String("x"c, 300) & "@test.example.com"
        ' Fault itself asserts that a faultstring is present, so no further check is needed.
        Fault(Soap("addSubscriberByEmail", "<subscriberEmail>" & tooLong & "</subscriberEmail><subscription>" & list & "</subscription><optInType>Off</optInType>"))
    End Sub

    <Fact>
    Public Sub AddSubscriberByInfo_StoresTheDetails()
        Dim list As String = NewList()
        Dim email As String = Db.NewEmail("info")
        ' Opt-in Off answers "false" here as with addSubscriberByEmail. The optional fields are
        ' checked in the database afterward.
        Assert.Equal("false", Result(Soap("addSubscriberByInfo", "<subscriberArgs>" & Subscriber(email, "<firstName>Ann</firstName><city>Oslo</city><country>Norway</country><customField1>blue</customField1>") &
                                         "</subscriberArgs><subscription>" & list & "</subscription><optInType>Off</optInType>")))
        Assert.Equal("Ann", CStr(Db.Scalar("SELECT first_name FROM NewsLetterSystem_Subscriber WHERE subscriber_email = @p0", email)))
        Assert.Equal("Oslo", CStr(Db.Scalar("SELECT city FROM NewsLetterSystem_Subscriber WHERE subscriber_email = @p0", email)))
        Assert.Equal("blue", CStr(Db.Scalar("SELECT custom_field1 FROM NewsLetterSystem_Subscriber WHERE subscriber_email = @p0", email)))
        ' The country is stored as a reference, so its name is read through the country table.
        Assert.Equal("Norway", CStr(Db.Scalar("SELECT co.country FROM NewsLetterSystem_Subscriber s JOIN NewsLetterSystem_Country co ON co.country_id = s.country_id WHERE s.subscriber_email = @p0", email)))
    End Sub

    <Fact>
    Public Sub AddSubscribersByInfo_AddsEachAndListsTheErrors()
        Dim list As String = NewList()
        Dim a As String = Db.NewEmail("many"), b As String = Db.NewEmail("many")
        Dim doc As XmlDocument = Soap("addSubscribersByInfo", "<subscriberArgs><Subscriber>" & Subscriber(a, "<lastName>A</lastName>") & "</Subscriber><Subscriber>" &
                                      Subscriber("bad address", "") & "</Subscriber><Subscriber>" & Subscriber(b, "<lastName>B</lastName>") & "</Subscriber></subscriberArgs>" &
                                      "<subscription>" & list & "</subscription><optInType>Off</optInType>")
        ' The answer's rows are the errors only, one per rejected subscriber.
        Dim errors As List(Of Dictionary(Of String, String)) = Rows(doc)
        Assert.Equal(1, errors.Count)
        Assert.Equal("bad address", errors(0)("Email"))
        Assert.Contains("is not valid", errors(0)("Error"))
        ' The invalid entry between the two valid ones does not stop the second from being added.
        Assert.Equal("A", CStr(Db.Scalar("SELECT last_name FROM NewsLetterSystem_Subscriber WHERE subscriber_email = @p0", a)))
        Assert.Equal("B", CStr(Db.Scalar("SELECT last_name FROM NewsLetterSystem_Subscriber WHERE subscriber_email = @p0", b)))
    End Sub
End Class
