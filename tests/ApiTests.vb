''' <summary>
''' Tests the API against the running site. A posted message gets one row with a NULL passphrase and
''' the sending build, and its ?id link shows the decrypted text, umlauts included. A reversed key,
''' or no key header at all, gets 401 on both endpoints and changes neither the SelfDestruct table
''' nor the CSSFile setting. Posted settings show on the next page request, and with FIPSMode True
''' an AES-encrypted message opens. The Finally block puts back the original CSS file with FIPSMode
''' False, so later tests see the usual settings.
''' </summary>
Public Class ApiTests

    <Fact>
    Sub PostedMessageIsStoredAndItsLinkOpensIt()
        Dim id = Guid.NewGuid().ToString("N")

        Assert.Equal(200, PostMessage(Url, Key, id, "Stored text, Grüße", "", 1, GlobalSettings.BuildNo, False))

        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM SelfDestruct WHERE UriID = ? AND Passphrase IS NULL AND BuildNo = ?", id, GlobalSettings.BuildNo))
        Assert.Contains("Stored text, Grüße", WebUtility.HtmlDecode(GetPage(NewBrowser(), "/?id=" + id)))
    End Sub

    <Fact>
    Sub PostWithoutTheKeyGets401AndChangesNothing()
        Dim id = Guid.NewGuid().ToString("N")
        Dim otherKey = New String(Key.Reverse().ToArray())
        Dim css As String = Scalar("SELECT CSSFile FROM SystemSettings")

        Assert.Equal(401, PostMessage(Url, otherKey, id, "text", "", 1, GlobalSettings.BuildNo, False))
        Assert.Equal(401, PostSettings(Url, otherKey, "Other.css", "Blank.png", "False"))
        Assert.Equal(HttpStatusCode.Unauthorized, NewBrowser().PostAsync("/Api/SystemSettings", New FormUrlEncodedContent({New KeyValuePair(Of String, String)("CSSFile", "Other.css")})).Result.StatusCode)

        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM SelfDestruct WHERE UriID = ?", id))
        Assert.Equal(css, Scalar("SELECT CSSFile FROM SystemSettings"))
    End Sub

    <Fact>
    Sub PostedSettingsApplyFromTheNextRequest()
        Dim id = Guid.NewGuid().ToString("N")
        Dim css As String = Scalar("SELECT CSSFile FROM SystemSettings")
        Dim background As String = Scalar("SELECT BackgroundImage FROM SystemSettings")

        Try
            Assert.Equal(200, PostSettings(Url, Key, "Other.css", background, "True"))
            Assert.Contains("<link href=""/Content/Other.css""", GetPage(NewBrowser(), "/"))

            PostMessage(Url, Key, id, "AES text, Grüße", "", 1, GlobalSettings.BuildNo, True)
            Assert.Contains("AES text, Grüße", WebUtility.HtmlDecode(GetPage(NewBrowser(), "/?id=" + id)))
        Finally
            PostSettings(Url, Key, css, background, "False")
        End Try
    End Sub

End Class
