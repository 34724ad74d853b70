''' <summary>
''' Checks that / shows the id entry form and links the stylesheet named in SystemSettings. It also
''' checks that this stylesheet is served as text/css and that an empty id gives the form again.
''' </summary>
Public Class HomeTests

    <Fact>
    Sub FirstPageIsTheEnterIdFormStyledByTheSettingsRow()
        Dim css As String = Scalar("SELECT CSSFile FROM SystemSettings")
        Dim browser = NewBrowser()

        Dim page = GetPage(browser, "/")

        Assert.Contains("<input type=""text"" id=""id"" name=""id"" />", page)
        Assert.Contains("<link href=""/Content/" + css + """", page)
        Assert.Equal("text/css", browser.GetAsync("/Content/" + css).Result.Content.Headers.ContentType.MediaType)
        Assert.Contains("name=""id""", GetPage(browser, "/?id="))
    End Sub

End Class
