Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports netDumbster.smtp
Imports Xunit

' Runs against the site that `./run test` serves at http://localhost:8080/.
Public Class SiteTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own cookie jar and session.
    ''' The cookie keeps the session that holds the captcha code between a GET and the following
    ''' POST. Redirects are not followed, so tests can read the Location header themselves.
    ''' </summary>
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri("http://localhost:8080/")}

    ' A browser's name, so that the pages render their validators' scripts, as a browser gets them.
    Public Sub New()
        Client.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/120.0 Safari/537.36")
    End Sub

    Private Function Fetch(ByVal Path As String) As String
        ' GetStringAsync throws on a non-success status, and .Result wraps that in an
        ' AggregateException, so a page that fails to load fails the test.
        Return Client.GetStringAsync(Path).Result
    End Function

    Private Shared Function Pair(ByVal Name As String, ByVal Value As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(Name, Value)
    End Function

    ''' <summary>
    ''' Reads the code that the captcha control wrote into the ccValidate span; it returns an empty
    ''' string when the span is absent, because a failed match's group value is empty.
    ''' </summary>
    Private Shared Function Code(ByVal Page As String) As String
        Return Regex.Match(Page, "<span id=""ccValidate"">(\w+)</span>").Groups(1).Value
    End Function

    ' Posts Default.aspx as a browser does: the page's first hidden field (__VIEWSTATE), the fields in form order,
    ' the image's click point when ImageButton1 posts, then the page's other hidden fields, in the order the page
    ' has them, with __EVENTTARGET naming the control that posts, as the page's script sets it.
    Private Function Post(ByVal Page As String, ByVal Fields As IEnumerable(Of KeyValuePair(Of String, String)), Optional ByVal EventTarget As String = "ImageButton1", Optional ByVal Host As String = Nothing) As HttpResponseMessage
        ' Collects each hidden field whose name starts with two underscores, in page order, and
        ' replaces only __EVENTTARGET's value. The pattern depends on the attributes being
        ' rendered in the order type, name, id, value.
        Dim Hidden = Regex.Matches(Page, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").Cast(Of Match)().
            Select(Function(M) Pair(M.Groups(1).Value, If(M.Groups(1).Value = "__EVENTTARGET", EventTarget, M.Groups(2).Value))).ToList()
        ' With hidden fields H1, H2 and H3, the body is H1, then the given fields, then the click
        ' point if any, then H2 and H3.
        Dim All = Hidden.Take(1).Concat(Fields).ToList()
        ' WebForms recognises an image-button click from the name.x and name.y pair; other event
        ' targets post without it.
        If EventTarget = "ImageButton1" Then All.AddRange({Pair("ImageButton1.x", "12"), Pair("ImageButton1.y", "7")})
        All.AddRange(Hidden.Skip(1))
        ' FormUrlEncodedContent keeps list order and repeated names, so both Charge_Method pairs
        ' arrive as two checked boxes.
        Dim Request As New HttpRequestMessage(HttpMethod.Post, "Default.aspx") With {.Content = New FormUrlEncodedContent(All)}
        ' Setting Host makes the site see another site name while the connection still goes to
        ' localhost.
        If Host IsNot Nothing Then Request.Headers.Host = Host
        ' Unlike GetStringAsync, SendAsync returns error statuses without throwing, so callers can
        ' read redirects and error pages.
        Return Client.SendAsync(Request).Result
    End Function

    ' Opens the form and submits it filled in, with the captcha code it showed unless another is given.
    Private Function SubmitInquiry(ByVal ConfirmEmail As String, Optional ByVal Host As String = Nothing, Optional ByVal Captcha As String = Nothing,
                                   Optional ByVal Subject As String = "Merchant Services Inquiry") As HttpResponseMessage
        ' The GET starts the session and renders a fresh captcha code, which Code then reads from
        ' this same page.
        Dim Page = Fetch("Default.aspx")
        ' If(Captcha, Code(Page)) uses the rendered code only when no other code is passed.
        Return Post(Page, {Pair("Contact_Name", "Ann Lee"), Pair("Business_Name", "Lee Books"), Pair("Phone_Number", "555-0100"),
                           Pair("Email_Address", "ann@lee-books.test"), Pair("Do_you_accept_credit_cards", "Do_you_accept_credit_cards_Yes"),
                           Pair("Charge_Method", "In person"), Pair("Charge_Method", "Online"), Pair("Business_State", "Texas"),
                           Pair("Product_or_services", "Books"), Pair("Comments", "Call after noon"), Pair("ConfirmEmail", ConfirmEmail),
                           Pair("CaptchaText", If(Captcha, Code(Page))), Pair("Email_Subject", Subject)}, Host:=Host)
    End Function

    <Fact>
    Public Sub FormPageOpensWithEachFieldAndACaptchaCode_AboutOpens()
        ' Both options of each radio choice are among the ids checked, so renaming any listed
        ' control fails this test.
        Dim Page = Fetch("Default.aspx")
        For Each Field In {"Contact_Name", "Business_Name", "Phone_Number", "Email_Address", "Do_you_accept_credit_cards_Yes",
                           "Do_you_accept_credit_cards_No", "Needs_processing_equipment_Yes", "Needs_processing_equipment_No",
                           "Needs_processing_equipment_NotSure", "Charge_Method", "Business_State", "Product_or_services", "Comments",
                           "Confirm_Email", "Confirm_Email_No", "CaptchaText", "Email_Subject", "ImageButton1"}
            Assert.Contains("id=""" & Field & """", Page)
        Next
        ' Five characters match what RenderContents draws from its uppercase-and-digit alphabet.
        Assert.Matches("<span id=""ccValidate"">[A-Z0-9]{5}</span>", Page)
        Assert.Contains("merchant services", Fetch("About.aspx"))
    End Sub

    ''' <summary>
    ''' Confirm_Email asks for a copy, so the visitor and the owner each get a mail;
    ''' Confirm_Email_No mails only the owner.
    ''' </summary>
    <Theory>
    <InlineData("Confirm_Email", 2)>
    <InlineData("Confirm_Email_No", 1)>
    Public Sub SubmissionMailsTheOwnerAndACopyOnRequest(ByVal ConfirmEmail As String, ByVal Mails As Integer)
        ' Each test that expects mail starts its own server on port 2525 and disposes it at the
        ' end, so counts start at zero.
        Using Smtp = SimpleSmtpServer.Start(2525)
            Dim Response = SubmitInquiry(ConfirmEmail)
            Assert.EndsWith("/Thankyou.aspx", Response.Headers.Location.OriginalString)
            Assert.Equal(Mails, Smtp.ReceivedEmailCount)
            ' Sorting the first recipient of each mail makes the check independent of the order
            ' the mails were sent in.
            Assert.Equal(If(Mails = 2, {"ann@lee-books.test", "owner@localhost"}, {"owner@localhost"}), Smtp.ReceivedEmail.Select(Function(M) M.ToAddresses(0).Address).OrderBy(Function(A) A))
            For Each Message In Smtp.ReceivedEmail
                Assert.Equal("Merchant Services Inquiry", Message.Subject)
                Dim Body = Message.MessageParts(0).BodyData
                Assert.StartsWith("A visitor sent this merchant services inquiry:", Body)
                Assert.EndsWith("End of the inquiry.", Body)
                For Each Line In {"Contact_Name = Ann Lee", "Phone_Number = 555-0100", "Charge_Method = In person,Online",
                                  "ConfirmEmail = " & ConfirmEmail, "Email_Subject = Merchant Services Inquiry"}
                    ' (?m) matches each expected line against a whole body line and allows a
                    ' trailing carriage return; a repeated field arrives with its values joined by
                    ' commas, as with Charge_Method.
                    Assert.Matches("(?m)^" & Line & "\r?$", Body)
                Next
                ' Hidden framework fields and the image button's click point must not appear in
                ' the mailed body.
                Assert.DoesNotContain("__", Body)
                Assert.DoesNotContain("ImageButton1", Body)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SubmissionWithAWrongCaptchaCodeIsNotMailed()
        Using Smtp = SimpleSmtpServer.Start(2525)
            ' A wrong code brings the form back with the retry message, and nothing is mailed.
            Assert.Contains("<span id=""MyResult"">Please Try Again !</span>", SubmitInquiry("Confirm_Email", Captcha:="WRONG").Content.ReadAsStringAsync().Result)
            Assert.Equal(0, Smtp.ReceivedEmailCount)
        End Using
    End Sub

    <Fact>
    Public Sub SubmissionMailsTheSiteSubjectNotAnEditedOne()
        Using Smtp = SimpleSmtpServer.Start(2525)
            SubmitInquiry("Confirm_Email", Subject:="Cheap offers")
            ' The posted Email_Subject is ignored, and both mails carry the site's own subject.
            Assert.Equal({"Merchant Services Inquiry", "Merchant Services Inquiry"}, Smtp.ReceivedEmail.Select(Function(M) M.Subject))
        End Using
    End Sub

    <Fact>
    Public Sub SubmissionWithTheMailServerDownSaysSo()
        ' No SMTP server is started here, so sending fails and the returned page reports it.
        Assert.Contains("Can't Send the Email!!", SubmitInquiry("Confirm_Email").Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub CaptchaVerdict_AWrongCodeAsksAgain_TheRightCodeClearsIt()
        ' CaptchaText as the event target posts without a click point, so only the captcha is
        ' judged, and the wrong text must not be echoed back.
        Dim Page = Post(Fetch("Default.aspx"), {Pair("CaptchaText", "WRONG"), Pair("Email_Subject", "Merchant Services Inquiry")}, "CaptchaText").Content.ReadAsStringAsync().Result
        Assert.Contains("<span id=""MyResult"">Please Try Again !</span>", Page)
        Assert.DoesNotContain("value=""WRONG""", Page)
        Assert.DoesNotContain("CaptchValidator.enabled = ""False""", Page)
        ' The retry page rendered a new code, which replaced the old one in the session, so the
        ' code has to be read from that page.
        Page = Post(Page, {Pair("CaptchaText", Code(Page)), Pair("Email_Subject", "Merchant Services Inquiry")}, "CaptchaText").Content.ReadAsStringAsync().Result
        Assert.Contains("<span id=""MyResult"" class=""aspNetDisabled""></span>", Page)
        Assert.Contains("CaptchValidator.enabled = ""False""", Page)
    End Sub

    <Fact>
    Public Sub SubmissionUnderADottedNameIsSentToRegisterAndNotMailed()
        Using Smtp = SimpleSmtpServer.Start(2525)
            Dim Response = SubmitInquiry("Confirm_Email", "www.lee-books.test")
            Assert.Equal("http://regsvc.licensing.example/registration/register.aspx?Product=1001&Domain=lee-books.test&Ver=2", Response.Headers.Location.OriginalString)
            Assert.Equal(0, Smtp.ReceivedEmailCount)
        End Using
    End Sub

    <Fact>
    Public Sub ErrorPageShowsItsMessage()
        ' The message is escaped for the query string and must appear decoded between a tag's
        ' closing bracket and the next tag, with its br tag kept as markup.
        Assert.Contains(">XML Error<br> Error: NameResolutionFailure<", Fetch("ErrorPage.aspx?ErrorMsg=" & Uri.EscapeDataString("XML Error<br> Error: NameResolutionFailure")))
    End Sub
End Class
