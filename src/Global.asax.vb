''' <summary>
''' When each session starts, copies six email settings from the application's appSettings into
''' Session under the same names; a setting missing from the configuration is stored as Nothing.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        '   # ------ Email Settings, read by _Default.Page_Load and LR2.RegLog -----
        For Each Name In {"EmailFromAddress", "EmailPassword", "EmailServer", "EmailPort", "EmailBody", "EmailSubject"}
            Session(Name) = System.Configuration.ConfigurationManager.AppSettings(Name)
        Next
    End Sub
End Class
