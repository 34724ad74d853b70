''' <summary>
''' The site that test.sh started: its address (SITE_URL), its folder (SITE_FOLDER) and its database.
''' </summary>
Module Site

    ReadOnly Property Url As String = Environment.GetEnvironmentVariable("SITE_URL")
    ReadOnly Property Folder As String = Environment.GetEnvironmentVariable("SITE_FOLDER")
    ReadOnly Property Key As String = XDocument.Load(Folder + "/web.config").Descendants("add").First(Function(e) e.@key = "APIKey").@value

    ''' <summary>A browser of its own: it keeps its session cookie and follows redirects.</summary>
    Function NewBrowser() As HttpClient
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(Url)}
    End Function

    Function GetPage(browser As HttpClient, path As String) As String
        Return browser.GetStringAsync(path).Result
    End Function

    Function Scalar(sql As String, ParamArray values As Object()) As Object
        Using connection As New SQLiteConnection("data source=" + Folder + "/App_Data/SelfDestruct.db")
            connection.Open()
            Using command As New SQLiteCommand(sql, connection)
                For Each value In values
                    command.Parameters.AddWithValue(Nothing, value)
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

End Module
