''' <summary>
''' Drives the viewer in the running site with messages posted by NewMessage, each under a fresh
''' GUID id. An unprotected three-view message shows its remaining views counting down, is deleted
''' after the third view, and adds exactly three audit rows and three queued emails that name the
''' sender and the reader. A protected message opens with its passphrase typed in another case after
''' two wrong tries. Three wrong tries in one browser lock it out and delete the row. Unknown ids,
''' build 1 and FIPS-encrypted text lead to their pages, styled from SystemSettings, even without
''' the logs folder.
''' </summary>
Public Class ViewerTests

    Private Shared Function NewMessage(passphrase As String, views As Integer, Optional build As String = Nothing, Optional fips As Boolean = False) As String
        Dim id = Guid.NewGuid().ToString("N")
        Assert.Equal(200, PostMessage(Url, Key, id, "Text of " + id, passphrase, views, If(build, GlobalSettings.BuildNo), fips))
        Return id
    End Function

    Private Shared Function Count(table As String) As Long
        Return Scalar("SELECT COUNT(*) FROM " + table)
    End Function

    Private Shared Function PostPassphrase(browser As HttpClient, passphrase As String) As HttpResponseMessage
        Return browser.PostAsync("/", New FormUrlEncodedContent({New KeyValuePair(Of String, String)("Passphrase", passphrase)})).Result
    End Function

    <Fact>
    Sub UnprotectedMessageCountsDownAuditsEachViewAndIsDeleted()
        Dim id = NewMessage("", 3)
        Dim messageID = Scalar("SELECT SelfDestructID FROM SelfDestruct WHERE UriID = ?", id).ToString()
        Dim audits = Count("Auditing"), emails = Count("QueuedEmail")
        Dim browser = NewBrowser()

        Dim first = browser.GetAsync("/?id=" + id).Result
        Assert.Equal("/Home/ViewMessage", first.RequestMessage.RequestUri.AbsolutePath)
        Dim page = first.Content.ReadAsStringAsync().Result
        Assert.Contains("Text of " + id, page)
        Assert.Contains("This message can only be viewed two more times.", page)
        Assert.Contains("This message can only be viewed one more time.", GetPage(browser, "/?id=" + id))
        Assert.Contains("This message cannot be viewed again.", GetPage(browser, "/?id=" + id))
        Assert.Contains("Message Not Found", GetPage(browser, "/?id=" + id))

        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM SelfDestruct WHERE UriID = ?", id))
        Assert.Equal(audits + 3, Count("Auditing"))
        Assert.Equal(emails + 3, Count("QueuedEmail"))
        Assert.Equal(3L, Scalar("SELECT COUNT(*) FROM Auditing WHERE FirstName = 'Sally' AND Surname = 'Sender' AND Description LIKE ?", "%Message of ID (" + messageID + ") was read by the email address of reader@example.com.%"))
        Assert.Equal("reader@example.com", Scalar("SELECT AdditionalBodyText FROM QueuedEmail ORDER BY rowid DESC LIMIT 1").ToString().Split(" "c)(0))
        Assert.Equal("Sally Sender sally.sender@example.com", Scalar("SELECT FromFirstName || ' ' || FromSurname || ' ' || ToEmailAddress FROM QueuedEmail ORDER BY rowid DESC LIMIT 1"))
    End Sub

    <Fact>
    Sub ProtectedMessageOpensWithItsPassphraseAndLocksOutAfterTooManyWrongOnes()
        Dim id = NewMessage("Open Sesame", 1)
        Dim browser = NewBrowser()

        Assert.Contains("name=""Passphrase""", GetPage(browser, "/?id=" + id))
        Assert.Contains("Passphrase Incorrect. 2 attempts left.", PostPassphrase(browser, "wrong").Content.ReadAsStringAsync().Result)
        Assert.Contains("Passphrase Incorrect. 1 attempt left.", PostPassphrase(browser, "wrong").Content.ReadAsStringAsync().Result)
        Assert.Contains("Text of " + id, PostPassphrase(browser, "OPEN SESAME").Content.ReadAsStringAsync().Result)

        Dim lockedID = NewMessage("Open Sesame", 3)
        ' Fetching the message page again keeps the failed attempts counted.
        GetPage(browser, "/?id=" + lockedID)
        PostPassphrase(browser, "wrong")
        GetPage(browser, "/?id=" + lockedID)
        PostPassphrase(browser, "wrong")
        GetPage(browser, "/?id=" + lockedID)
        Dim lockout = PostPassphrase(browser, "wrong")

        Assert.Equal("/Error/Lockout", lockout.RequestMessage.RequestUri.AbsolutePath)
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM SelfDestruct WHERE UriID = ?", lockedID))
    End Sub

    <Fact>
    Sub ErrorPathsShowTheirPagesInTheSettingsStyle()
        Dim css As String = Scalar("SELECT CSSFile FROM SystemSettings")
        Dim image As String = Scalar("SELECT BackgroundImage FROM SystemSettings")
        Dim browser = NewBrowser()
        Dim log = Path.Combine(Folder, "logs", "General_" + DateTime.Now.ToString("yyyyMMdd") + ".log")
        Dim logLength = If(File.Exists(log), New FileInfo(log).Length, 0)

        Dim notFound = GetPage(browser, "/?id=" + Guid.NewGuid().ToString("N"))
        Dim mismatch = browser.GetAsync("/?id=" + NewMessage("", 1, build:="1")).Result
        Dim undecryptable = browser.GetAsync("/?id=" + NewMessage("", 1, fips:=True)).Result

        Assert.Contains("Message Not Found", notFound)
        Assert.Equal("/Error/BuildMismatch", mismatch.RequestMessage.RequestUri.AbsolutePath)
        Assert.Equal("/Error/GeneralError", undecryptable.RequestMessage.RequestUri.AbsolutePath)
        Assert.Contains("ViewMessage() action", File.ReadAllText(log).Substring(logLength))
        ' Without the logs folder the error still leads to its page.
        Directory.Move(Path.Combine(Folder, "logs"), Path.Combine(Folder, "logs.off"))
        Try
            Assert.Equal("/Error/GeneralError", browser.GetAsync("/?id=" + NewMessage("", 1, fips:=True)).Result.RequestMessage.RequestUri.AbsolutePath)
        Finally
            Directory.Move(Path.Combine(Folder, "logs.off"), Path.Combine(Folder, "logs"))
        End Try
        Assert.Equal(200, PostSettings(Url, Key, css, image, "False"))
        For Each page In {notFound, mismatch.Content.ReadAsStringAsync().Result, undecryptable.Content.ReadAsStringAsync().Result}
            Assert.Contains("<link href=""/Content/" + css + """", page)
            Assert.Contains("url('/Content/" + image + "')", page)
        Next
    End Sub

End Class
