Imports System.Web
Imports System.Web.SessionState
Imports System.Xml
Imports System.Net
Imports System.IO

Namespace LR2

''' <summary>
''' Runs a per-product license check against a remote registration service and caches the service's
''' answer in application state, keyed by the product name.
''' </summary>
Public Class RegLog
    ''' <summary>
    ''' These references are taken from HttpContext.Current when the object is built, so an instance
    ''' must be created and used within one request.
    ''' </summary>
    Dim RefApplication As HttpApplicationState = HttpContext.Current.Application
    Dim RefSession As HttpSessionState = HttpContext.Current.Session
    Dim RefResponse As HttpResponse = HttpContext.Current.Response
    Dim RefRequest As HttpRequest = HttpContext.Current.Request

    ''' <summary>
    ''' Sends the browser to ErrorPage.aspx with the message appended to the query string as given,
    ''' without URL encoding.
    ''' </summary>
    Sub ErrorOut(ByVal ErrMsg)
        Dim iLoc
        iLoc = "ErrorPage.aspx?ErrorMsg=" & ErrMsg
        RefResponse.Redirect(iLoc)
    End Sub

    ''' <summary>
    ''' Fetches the URL with a GET request and returns the whole response body as text; any failure
    ''' redirects to the error page with the exception message.
    ''' </summary>
    Public Function GetHtmlPage(ByVal strURL As String) As String
        Dim strFirst As String
        Try
            Dim strResult As String
            Dim wrGETURL As WebRequest

            wrGETURL = WebRequest.Create(strURL)
            Dim myWebResponse As WebResponse = wrGETURL.GetResponse()
            Using sr1 As StreamReader = New StreamReader(myWebResponse.GetResponseStream())
                strResult = sr1.ReadToEnd()
                sr1.Close()
            End Using
            GetHtmlPage = strResult
        Catch ex As Exception
            strFirst = "This product requires server support of HTTPWebRequest object.<br/> "
            strFirst = strFirst & "Contact your ISP to enable web service calls."

            strFirst = strFirst & ex.Message
            ErrorOut(strFirst)
            GetHtmlPage = False
        End Try
    End Function

    ''' <summary>
    ''' Loads XML from the URL with DTD processing prohibited and no resolver, then returns the
    ''' inner text of the document's second top-level node (ChildNodes(1)); load or parse failures
    ''' go to the error page.
    ''' </summary>
    Public Function GetXMLRead(ByVal strURL As String) As String
        Dim Reader As XmlDocument = New XmlDocument()
        Dim strFirst As String
        Try
            Dim settings As New XmlReaderSettings()
            settings.DtdProcessing = DtdProcessing.Prohibit
            settings.XmlResolver = Nothing
            Using xr As XmlReader = XmlReader.Create(strURL, settings)
                Reader.Load(xr)
            End Using
            GetXMLRead = Reader.ChildNodes(1).InnerText.ToString()
        Catch ex As Exception
            strFirst = "XML Error<br> "
            strFirst = strFirst & Err.Description
            ErrorOut(strFirst)
            GetXMLRead = False
        End Try
    End Function

    Private Structure DomainView
        Public CharCount As Integer
        Public GetDArray As Array

        Private ReadOnly Property Domainarray() As Array
            Get
                Return GetDArray
            End Get
        End Property

        ''' <summary>
        ''' Splits the text on the separator and returns the upper bound of the pieces, which equals
        ''' the separator count; the pieces stay in GetDArray for the caller.
        ''' </summary>
        Public Function CountChar(ByVal sText As String, ByVal strChar As String) As Integer
            Dim strArray, chrCount
            strArray = Split(Trim(sText), strChar)
            chrCount = UBound(strArray)

            CharCount = chrCount
            GetDArray = strArray

            Return chrCount
        End Function
    End Structure

    ''' <summary>
    ''' Decides whether to query the service for this host and product, then redirects, reports an
    ''' error, requests an email, or just refreshes the cached value, depending on the answer.
    ''' </summary>
    Sub registerlog(ByVal Product)
        'Set this var to your production web service url
        Dim WEBURL = "http://regsvc.licensing.example/"
        'Set this var to your web service URL. ie: http://www.yourdomain.com/serials/
        Dim DProtocal, result
        Dim strDomain, strwebURL, strCheckURL, strEmailURL, strChkURL, emailresponse
        Dim strProduct, Domains, chrCount
        Dim strEncDomain, strEncProduct, strEncEmail
        strDomain = RefRequest.ServerVariables("SERVER_NAME")

        ' A host without a dot, such as a bare machine name, skips the check entirely.
        If InStr(strDomain, ".") = 0 Then Exit Sub

        Dim tmpdomainview As New DomainView()
        chrCount = tmpdomainview.CountChar(strDomain, ".")

        If chrCount > 1 Then
            Dim EndNum
            EndNum = UBound(tmpdomainview.GetDArray)
            strDomain = tmpdomainview.GetDArray(EndNum - 1) & "." & tmpdomainview.GetDArray(EndNum)
        End If

        If Len(HttpContext.Current.Application(Product)) > 0 Then
            On Error Resume Next
            ' Throttles checks using the cached value: with a cached 20 and 15 sessions, 15 Mod 5
            ' is 0 and a check runs; with 13 sessions the flag is 3 and none runs. A non-numeric
            ' value raises an error and forces the flag to 0.
            HttpContext.Current.Application("CheckFlag") = CInt(RefApplication("NumSessions")) Mod (CInt(HttpContext.Current.Application(Product)) / 4)
            If Err.Number <> 0 Then
                HttpContext.Current.Application("CheckFlag") = 0
            End If
        End If

        ' A check runs when nothing is cached yet or the throttle flag is zero.
        If Len(HttpContext.Current.Application(Product)) <= 0 Or HttpContext.Current.Application("CheckFlag") = 0 Then
            'no current connections available lets check our license!
            strEncDomain = HttpUtility.UrlEncode(CStr(strDomain))
            strEncProduct = HttpUtility.UrlEncode(CStr(Product))
            strEncEmail = HttpUtility.UrlEncode(CStr(RefSession("EmailFromAddress")))
            strCheckURL = WEBURL & "registration/register.aspx?Product=" & strEncProduct & "&Domain=" & strEncDomain & "&Ver=2"
            strwebURL = WEBURL & "webservices/checksrv.asmx/CheckSrv"
            strEmailURL = WEBURL & "webservices/emailsrv.asmx/EmailSrv"
            strChkURL = strwebURL & "?Domain=" & strEncDomain & "&Product=" & strEncProduct
            result = GetXMLRead(strChkURL)
            ' "unregistered" is tested first because it also contains "registered", and "inactive"
            ' comes before "active" for the same reason.
            If InStr(result, "unregistered") <> 0 Then
                RefResponse.Redirect(strCheckURL)
            Else
                'Registered Let's verify we don't need to expire it yet
                If InStr(result, "inactive") <> 0 Then
                    ' The answer is semicolon separated; its second field becomes the cached value
                    ' that drives the throttle above.
                    Domains = Split(result, ";")
                    HttpContext.Current.Application(Product) = Domains(1)
                    strChkURL = strEmailURL & "?Domain=" & strEncDomain & "&Product=" & strEncProduct & "&CEmail=" & strEncEmail & "&Msg=2"
                    result = GetXMLRead(strChkURL)
                    strProduct = "The License for this Software is no longer valid!<br>" & vbCrLf
                    strProduct = strProduct & "Please contact the merchant at " & RefSession("EmailFromAddress")
                    ErrorOut(strProduct)
                Else
                    If InStr(result, "active") <> 0 Then
                        Domains = Split(result, ";")
                        HttpContext.Current.Application(Product) = Domains(1)
                    Else
                        Domains = Split(result, ";")
                        ' The first field is read as a date; when it is five days or fewer away,
                        ' for example three, or already past, the email service is called with
                        ' Msg=1001.
                        DProtocal = Domains(0)
                        HttpContext.Current.Application(Product) = Domains(1)

                        'lets check the protocal timeframe
                        Select Case Int(DateDiff("d", FormatDateTime(Now(), 2), DProtocal))
                            Case Is > 5
                                'no update required!
                            Case Else
                                strChkURL = strEmailURL & "?Domain=" & strEncDomain & "&Product=" & strEncProduct & "&CEmail=" & strEncEmail & "&Msg=1001"
                                result = GetHtmlPage(strChkURL)
                        End Select
                    End If
                End If
            End If
        End If
    End Sub

End Class

End Namespace
