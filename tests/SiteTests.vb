Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

' Runs against the site that `./run test` serves at http://localhost:8080/.
Public Class SiteTests
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri("http://localhost:8080/")}

    Private Function Fetch(ByVal Path As String) As String
        Return Client.GetStringAsync(Path).Result
    End Function

    <Fact>
    Public Sub FormPageOpensWithEachFieldAndACaptchaCode_AboutOpens()
        Dim Page = Fetch("Default.aspx")
        For Each Field In {"Contact_Name", "Business_Name", "Phone_Number", "Email_Address", "Do_you_accept_credit_cards_Yes",
                           "Do_you_accept_credit_cards_No", "Needs_processing_equipment_Yes", "Needs_processing_equipment_No",
                           "Needs_processing_equipment_NotSure", "Charge_Method", "Business_State", "Product_or_services", "Comments",
                           "Confirm_Email", "Confirm_Email_No", "CaptchaText", "Email_Subject", "ImageButton1"}
            Assert.Contains("id=""" & Field & """", Page)
        Next
        Assert.Matches("<span id=""ccValidate"">[A-Z0-9]{5}</span>", Page)
        Assert.Contains("merchant services", Fetch("About.aspx"))
    End Sub
End Class
