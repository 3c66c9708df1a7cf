' Stand-in for the MSCaptcha control, which no package registry serves: it shows its code as text,
' not as an image. Each render makes a new random code, shows it and keeps it in the visitor's session;
' ValidateCaptcha compares the visitor's text with the code last shown.
Public Class CaptchaControl
    Inherits System.Web.UI.WebControls.WebControl
    Private Const Letters As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
    Private Shared ReadOnly Dice As New Random()
    Private Validated As Boolean

    Public ReadOnly Property UserValidated As Boolean
        Get
            Return Validated
        End Get
    End Property

    Public Sub ValidateCaptcha(ByVal text As String)
        Dim Shown As String = CType(Page.Session(UniqueID), String)
        Validated = Shown IsNot Nothing AndAlso text = Shown
    End Sub

    Protected Overrides Sub RenderContents(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim Code As String = ""
        SyncLock Dice
            For i = 1 To 5
                Code &= Letters(Dice.Next(Letters.Length))
            Next
        End SyncLock
        Page.Session(UniqueID) = Code
        writer.Write(Code)
    End Sub
End Class
