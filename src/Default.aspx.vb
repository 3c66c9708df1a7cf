Imports System
Imports System.Net.Mail
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class _Default
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Declarations for the server controls on the page; the event handlers below read and change
    ''' several of them, and ReadForm finds the posted values by the last segment of each control's
    ''' posted key.
    ''' </summary>
    Protected WithEvents HyperLink2 As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents HyperLink1 As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents FormInputErrors As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents LblContact As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Contact_Name As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblBusiness As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Business_Name As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator4 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblPhone As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Phone_Number As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator2 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents LblEmail As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Email_Address As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents EmailValid As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents RequiredFieldValidator3 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblAcceptCC As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Do_you_accept_credit_cards_Yes As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents Do_you_accept_credit_cards_No As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents lblAcceptCC0 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Needs_processing_equipment_Yes As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents Needs_processing_equipment_No As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents Needs_processing_equipment_NotSure As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents lblProcessing As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Charge_Method As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents lblState As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Business_State As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidator5 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblProducts As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Product_or_services As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator6 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblComments As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Comments As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblComments1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Confirm_Email As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents Confirm_Email_No As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents ccValidate As Global.MSCaptcha.CaptchaControl
    Protected WithEvents lblComments0 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents CaptchaText As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CaptchValidator As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents MyResult As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Email_Subject As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents ImageButton1 As Global.System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' These per-request fields are filled in Page_Load from the posted form and from session
    ''' values, then read by the click handlers and SendtheEmail later in the same request.
    ''' </summary>
    Public subText As String
    Public WantsCopy As Boolean
    Public EmailToAddress As String
    Public EmailSubject As String
    Public EmailServer As String
    Public EmailPort As Int32
    Public EmailFromAddress As String
    Public EmailPassword As String
    Public EmailTextBody As String
    Public EmailPath As String
    ''' <summary>
    ''' X and Y hold no data; ReadForm uses them as its loop counters.
    ''' </summary>
    Public X As Int32
    Public Y As Int32
    ''' <summary>
    ''' Runs before the click and change handlers on every request, including the first GET, so the
    ''' form summary, the copy flag, the recipient and the mail settings are ready before a send is
    ''' attempted.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim MyForm As FormAnswered
        MyForm = ReadForm()
        subText = MyForm.fsubText
        WantsCopy = MyForm.fWantsCopy
        EmailToAddress = MyForm.fEmailToAddress
        ' The subject comes from session, not from the form's Email_Subject value that ReadForm
        ' collects.
        EmailSubject = CType(Session("EmailSubject"), String)
        '   # ------ Email Settings -----
        EmailFromAddress = CType(Session("EmailFromAddress"), String)
        EmailPassword = CType(Session("EmailPassword"), String)
        EmailServer = CType(Session("EmailServer"), String)
        ' If the session has no EmailPort entry, CType turns Nothing into 0.
        EmailPort = CType(Session("EmailPort"), Int32)
        EmailTextBody = CType(Session("EmailBody"), String)
        ' The session holds a virtual path to the template file; MapPath turns it into the
        ' physical path that ReadEmailBody opens.
        EmailPath = Server.MapPath(EmailTextBody)
    End Sub
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim objregister As New LR2.RegLog
        ' The log call comes before the validity check, so it is recorded even for a submission
        ' that fails validation.
        objregister.registerlog("1001")
        If Not Page.IsValid Then Exit Sub
        Dim MyBody As String
        MyBody = ReadEmailBody()
        ' Every "<Substitute>" marker in the template becomes the "name = value" list built by
        ' ReadForm; a template without the marker is sent unchanged.
        MyBody = Replace(MyBody, "<Substitute>", subText)
        ' The first message always goes to the configured sender address itself. The visitor gets
        ' a copy only when they chose Confirm_Email.
        SendtheEmail(EmailFromAddress, MyBody)
        If WantsCopy Then
            SendtheEmail(EmailToAddress, MyBody)
        End If
        ' Reached only if neither SendtheEmail nor ReadEmailBody ended the response on an error.
        Response.Redirect("Thankyou.aspx")
    End Sub
    ''' <summary>
    ''' Change events are raised before the button's click in the same postback. Clearing the box
    ''' and enabling the required validator on a wrong answer therefore makes the later Page.IsValid
    ''' check fail.
    ''' </summary>
    Protected Sub CaptchaText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CaptchaText.TextChanged
        ccValidate.ValidateCaptcha(CaptchaText.Text)
        If Not ccValidate.UserValidated Then
            MyResult.Text = "Please Try Again !"
            MyResult.Enabled = True
            CaptchaText.Text = ""
            CaptchValidator.Enabled = True
        Else
            MyResult.Text = ""
            ' On a correct answer the required validator is turned off, so the CAPTCHA no longer
            ' blocks validation.
            MyResult.Enabled = False
            CaptchValidator.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Sends one plain-text message to SendAddress. It logs in to EmailServer on EmailPort with the
    ''' session account and does not use SSL.
    ''' </summary>
    Protected Sub SendtheEmail(ByVal SendAddress As String, ByVal MailBody As String)
        Dim MyCredential As New System.Net.NetworkCredential(EmailFromAddress, EmailPassword)
        Dim MyMailMessage As System.Net.Mail.MailMessage
        Dim MySMTPClient As New System.Net.Mail.SmtpClient()
        MySMTPClient.Host = EmailServer
        MySMTPClient.UseDefaultCredentials = False
        MySMTPClient.Credentials = MyCredential
        MySMTPClient.Port = EmailPort
        MySMTPClient.EnableSsl = False
        MyMailMessage = New System.Net.Mail.MailMessage()
        MyMailMessage.To.Clear()
        MyMailMessage.To.Add(New System.Net.Mail.MailAddress(SendAddress))
        MyMailMessage.From = New System.Net.Mail.MailAddress(EmailFromAddress)
        MyMailMessage.IsBodyHtml = False
        MyMailMessage.Priority = MailPriority.Normal
        MyMailMessage.Subject = EmailSubject
        Try
            MyMailMessage.Body = MailBody
            MySMTPClient.Send(MyMailMessage)
        Catch e As Exception
            Response.Write("Can't Send the Email!! <br>Error: " + e.ToString)
            Response.End()
        Finally
            MyMailMessage.Dispose()
            MySMTPClient.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' No return type is declared, so the result is an Object; callers assign it to a String.
    ''' </summary>
    Protected Function ReadEmailBody()
        Dim MyEmailTextBody As StreamReader
        ' "Empty" is returned only if opening succeeds but reading throws without ending the
        ' request.
        Dim MyCorps As String = "Empty"
        Try
            MyEmailTextBody = File.OpenText(EmailPath)
        Catch e As Exception
            Response.Write("Can't OPEN Email Text Body at " & EmailPath & "<br>Error: " + e.ToString)
            ' Response.End stops the request here, so the read below is never attempted with an
            ' unopened reader.
            Response.End()
        End Try
        Try
            MyCorps = MyEmailTextBody.ReadToEnd
        Catch e As Exception
            Response.Write("Can't READ Email Text Body at " & EmailPath & "<br>Error: " + e.ToString)
            Response.End()
        End Try
        MyEmailTextBody.Close()
        Return MyCorps
    End Function
    ''' <summary>
    ''' Builds a text summary of the posted fields and picks out the copy choice and the visitor's
    ''' e-mail address from the same pass.
    ''' </summary>
    Protected Function ReadForm() As FormAnswered
        Dim FieldName As String
        Dim PartNames As Array
        Dim FromForm As New FormAnswered
        '' === Build SubText with all the fields
        ''' === All Validators are Checked
        For X = 1 To Request.Form.Count - 6
            '' === Fetch the field name
            FieldName = Request.Form.Keys(X)
            ' Posted keys of nested controls are "$"-separated. The inner loop keeps the last
            ' segment, so "ctl00$Main$Email_Address" becomes "Email_Address".
            PartNames = FieldName.Split("$")
            For Y = 0 To PartNames.Length() - 1
                FieldName = PartNames(Y)
            Next
            FromForm.fsubText = FromForm.fsubText & FieldName & " = "
            ' Each field adds "name = value" and a blank line; fields outside the loop range never
            ' appear in the mail.
            FromForm.fsubText = FromForm.fsubText & Request.Form.Item(X) & vbCrLf & vbCrLf
            If FieldName = "Email_Subject" Then
                FromForm.fEmailSubject = Request.Form.Item(X)
            End If
            ' ConfirmEmail is the radio group's posted key. A copy is wanted only when its value
            ' equals "Confirm_Email"; any other value clears the flag.
            If FieldName = "ConfirmEmail" Then
                If Request.Form.Item(X) = "Confirm_Email" Then
                    FromForm.fWantsCopy = True
                Else
                    FromForm.fWantsCopy = False
                End If
            End If
            If FieldName = "Email_Address" Then
                FromForm.fEmailToAddress = Request.Form.Item(X)
            End If
        Next
        Return FromForm
    End Function
    ''' <summary>
    ''' Same flow as Button1_Click, wired to the image button through Handles.
    ''' </summary>
    Protected Sub ImageButton1_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
        Dim objregister As New LR2.RegLog
        objregister.registerlog("1001")
        If Not Page.IsValid Then Exit Sub
        Dim MyBody As String
        MyBody = ReadEmailBody()
        MyBody = Replace(MyBody, "<Substitute>", subText)
        SendtheEmail(EmailFromAddress, MyBody)
        If WantsCopy Then
            SendtheEmail(EmailToAddress, MyBody)
        End If
        Response.Redirect("Thankyou.aspx")
    End Sub
End Class
