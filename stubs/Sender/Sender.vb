''' <summary>
''' Stand-in for the sending server. It encrypts a message so that the site's Crypto.AES_Decrypt reads it
''' back and posts it to /Api/SelfDestruct, or posts display settings to /Api/SystemSettings, each with
''' the API key in the header APIKey.
''' </summary>
Public Module Sender

    Const Usage As String = "usage: Sender.exe message <site> <key> <id> <text> [--passphrase P] [--views N] [--build B] [--fips]" + vbLf +
                            "       Sender.exe settings <site> <key> <CSSFile> <BackgroundImage> <FIPSMode>"

    Function Main(args As String()) As Integer
        Dim status As Integer

        If args.Length = 6 AndAlso args(0) = "settings" Then
            status = PostSettings(args(1), args(2), args(3), args(4), args(5))
        ElseIf args.Length >= 5 AndAlso args(0) = "message" Then
            Dim passphrase As String = "", views As Integer = 1, build As String = GlobalSettings.BuildNo, fips As Boolean = False
            Dim i As Integer = 5
            While i < args.Length
                Select Case args(i)
                    Case "--passphrase" : i += 1 : passphrase = args(i)
                    Case "--views" : i += 1 : views = CInt(args(i))
                    Case "--build" : i += 1 : build = args(i)
                    Case "--fips" : fips = True
                    Case Else : Console.Error.WriteLine(Usage) : Return 2
                End Select
                i += 1
            End While
            status = PostMessage(args(1), args(2), args(3), args(4), passphrase, views, build, fips)
            If status = 200 Then Console.WriteLine(args(1).TrimEnd("/"c) + "/?id=" + args(3))
        Else
            Console.Error.WriteLine(Usage)
            Return 2
        End If

        Console.Error.WriteLine("HTTP " & status)
        Return If(status = 200, 0, 1)
    End Function

    ''' <summary>Posts a message, encrypted with the key; an empty passphrase leaves it unprotected.</summary>
    Function PostMessage(site As String, key As String, id As String, text As String, passphrase As String, views As Integer, build As String, fips As Boolean) As Integer
        Return Post(site, "/Api/SelfDestruct", key, New Dictionary(Of String, String) From {
            {"UriID", id},
            {"EncryptedMessage", Encrypt(text, key, fips)},
            {"Passphrase", If(passphrase = "", "", Encrypt(passphrase, key, fips))},
            {"NoViews", CStr(views)},
            {"BuildNo", build},
            {"FromUserID", "sender"},
            {"FromFirstName", "Sally"},
            {"FromSurname", "Sender"},
            {"FromEmailAddress", "sally.sender@example.com"},
            {"ToEmailAddress", "reader@example.com"},
            {"Reason", "Sent by the sender stand-in"},
            {"SentAt", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")},
            {"ExpiresAt", DateTime.Now.AddDays(7).ToString("yyyy-MM-dd HH:mm:ss")}})
    End Function

    Function PostSettings(site As String, key As String, cssFile As String, backgroundImage As String, fipsMode As String) As Integer
        Return Post(site, "/Api/SystemSettings", key, New Dictionary(Of String, String) From {
            {"CSSFile", cssFile}, {"BackgroundImage", backgroundImage}, {"FIPSMode", fipsMode}})
    End Function

    ''' <summary>
    ''' Hex of the cipher text followed by its IV. Without FIPS: Rijndael with a 256-bit block, a 32-byte IV
    ''' and UTF-8 text, as decryptStringFromBytes_AES reads it. With FIPS: AES-256 CBC PKCS7, a 16-byte IV
    ''' and text in code page 1252, the site's Encoding.Default, as AES_Decrypt decodes it.
    ''' </summary>
    Function Encrypt(text As String, key As String, fips As Boolean) As String
        Dim algorithm As SymmetricAlgorithm = If(fips, Aes.Create(), New RijndaelManaged With {.BlockSize = 256})
        Dim plain As Byte() = If(fips, Encoding.GetEncoding(1252), Encoding.UTF8).GetBytes(text)

        Using algorithm
            algorithm.KeySize = 256
            algorithm.Key = Crypto.ToHexBytes(key)
            algorithm.Mode = CipherMode.CBC
            algorithm.Padding = PaddingMode.PKCS7
            algorithm.GenerateIV()

            Using encryptor = algorithm.CreateEncryptor()
                Return Crypto.ToHexString(Crypto.Combine(encryptor.TransformFinalBlock(plain, 0, plain.Length), algorithm.IV))
            End Using
        End Using
    End Function

    Private Function Post(site As String, path As String, key As String, fields As Dictionary(Of String, String)) As Integer
        Using client As New HttpClient()
            Dim request As New HttpRequestMessage(HttpMethod.Post, site.TrimEnd("/"c) + path) With {.Content = New FormUrlEncodedContent(fields)}
            request.Headers.Add("APIKey", key)
            Return client.SendAsync(request).Result.StatusCode
        End Using
    End Function

End Module
