''' <summary>
''' Checks that a request without a session gets a 302 redirect to sign-in, with the requested path
''' and query URL-encoded into ReturnUrl. It also checks that a signed-in client gets the shared
''' title, print call and error function for each of four page kinds. The period block appears only
''' on the two patient-record pages, and the close button only on the weekly schedule.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub RequestWithoutSession_EndsAtSignIn_AndSignedInPageAnswersForEachPage()
        Dim anonymous As New Site(False)
        Dim response = anonymous.Client.GetAsync(Site.PageUrl & "?Page=DL_SUMMARY").Result
        Assert.Equal(302, CInt(response.StatusCode))
        Assert.Equal("/SignIn.aspx?ReturnUrl=%2fDialysis%2fPrintPreview.aspx%3fPage%3dDL_SUMMARY", response.Headers.Location.OriginalString)

        Dim web As New Site()
        For Each query As String In {"Page=DL_SUMMARY", "Page=DL_PRECORD&Pt_No=NONE", "Page=DL_HDINVTREATMENTS&Pt_No=NONE", "Page=DL_WEEKLYSCHEDULE&date=01/01/2030"}
            Dim html As String = web.GetPage(query)
            Assert.Contains("<span id=""spTitle"">Print Preview</span>", html)
            Assert.Contains("window.print()", html)
            Assert.Contains("function ShowError(title, message)", html)
            Assert.Equal(query.StartsWith("Page=DL_PRECORD") OrElse query.StartsWith("Page=DL_HDINVTREATMENTS"), html.Contains("id=""divPeriod"""))
            Assert.Equal(query.StartsWith("Page=DL_WEEKLYSCHEDULE"), html.Contains("id=""imgbtnclose"""))
        Next
    End Sub
End Class
