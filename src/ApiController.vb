''' <summary>
''' Receives messages and display settings from the sending server. Each post must carry the API key in
''' the header APIKey, else it gets 401 and changes nothing.
''' </summary>
Public Class ApiController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Stores one posted message as a row in SelfDestruct.db under the site folder. It returns 200
    ''' only after ExecuteNonQuery completes, so a failing insert surfaces as an error rather than a
    ''' success.
    ''' </summary>
    <HttpPost>
    Function SelfDestruct(Message As SelfDestructPost) As ActionResult
        Dim sSQL As String = ""
        ' Stays DBNull when no passphrase was posted, so unprotected messages store NULL in
        ' Passphrase, which the tests check with Passphrase IS NULL.
        Dim Passphrase As Object = DBNull.Value

        ' The key check comes before any database work, so a 401 leaves the SelfDestruct table
        ' untouched.
        If Not IsKeyValid() Then
            Return New HttpStatusCodeResult(401)
        End If

        If Message.Passphrase <> "" Then
            Passphrase = Crypto.ToHexBytes(Message.Passphrase)
        End If

        Using SQLiteConnection As New SQLiteConnection("data source=" + GlobalSettings.SelfDestructFolder + "\App_Data\SelfDestruct.db")
            sSQL = "INSERT INTO [SelfDestruct] (UriID, EncryptedMessage, Passphrase, ExpiresAt, FromUserID, FromFirstName, FromSurname, ToEmailAddress, PasswordID, PasswordListID, Reason, FromEmailAddress, NoViews, SentAt, BuildNo) "
            ' The ? placeholders bind by position, so the order of the AddWithValue calls below
            ' has to follow this column list exactly.
            sSQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

            Dim SQLiteCommand As New SQLiteCommand(sSQL, SQLiteConnection)
            SQLiteCommand.Parameters.AddWithValue("UriID", Message.UriID)
            SQLiteCommand.Parameters.AddWithValue("EncryptedMessage", Crypto.ToHexBytes(Message.EncryptedMessage))
            SQLiteCommand.Parameters.AddWithValue("Passphrase", Passphrase)
            SQLiteCommand.Parameters.AddWithValue("ExpiresAt", Message.ExpiresAt)
            SQLiteCommand.Parameters.AddWithValue("FromUserID", Message.FromUserID)
            SQLiteCommand.Parameters.AddWithValue("FromFirstName", Message.FromFirstName)
            SQLiteCommand.Parameters.AddWithValue("FromSurname", Message.FromSurname)
            SQLiteCommand.Parameters.AddWithValue("ToEmailAddress", Message.ToEmailAddress)
            SQLiteCommand.Parameters.AddWithValue("PasswordID", Message.PasswordID)
            SQLiteCommand.Parameters.AddWithValue("PasswordListID", Message.PasswordListID)
            SQLiteCommand.Parameters.AddWithValue("Reason", Message.Reason)
            SQLiteCommand.Parameters.AddWithValue("FromEmailAddress", Message.FromEmailAddress)
            SQLiteCommand.Parameters.AddWithValue("NoViews", Message.NoViews)
            SQLiteCommand.Parameters.AddWithValue("SentAt", Message.SentAt)
            SQLiteCommand.Parameters.AddWithValue("BuildNo", Message.BuildNo)

            ' The connection opens only once the command is fully built, and the Using block
            ' closes it even when the insert throws.
            SQLiteConnection.Open()
            SQLiteCommand.ExecuteNonQuery()
            SQLiteCommand.Dispose()
        End Using

        Return New HttpStatusCodeResult(200)
    End Function


    ''' <summary>
    ''' Overwrites the display settings and reloads them, so the next request to the site uses the
    ''' new CSS file, background image and FIPS mode.
    ''' </summary>
    <HttpPost>
    Function SystemSettings(Settings As SystemSetting) As ActionResult
        Dim sSQL As String = ""

        If Not IsKeyValid() Then
            Return New HttpStatusCodeResult(401)
        End If

        Using SQLiteConnection As New SQLiteConnection("data source=" + GlobalSettings.SelfDestructFolder + "\App_Data\SelfDestruct.db")
            ' There is no WHERE clause, so every row in SystemSettings receives the posted values.
            sSQL = "UPDATE [SystemSettings] SET BackgroundImage = ?, CSSFile = ?, FIPSMode = ?"

            Dim SQLiteCommand As New SQLiteCommand(sSQL, SQLiteConnection)
            SQLiteCommand.Parameters.AddWithValue("BackgroundImage", Settings.BackgroundImage)
            SQLiteCommand.Parameters.AddWithValue("CSSFile", Settings.CSSFile)
            SQLiteCommand.Parameters.AddWithValue("FIPSMode", Settings.FIPSMode)

            SQLiteConnection.Open()
            SQLiteCommand.ExecuteNonQuery()
            SQLiteCommand.Dispose()
        End Using

        ' This runs after the Using block has closed, so the reload reads the update that was just
        ' written. Startup makes the same call.
        Common.QuerySystemSettings()

        Return New HttpStatusCodeResult(200)
    End Function


    Private Function IsKeyValid() As Boolean
        Dim APIKey As String = Request.Headers("APIKey")

        ' The IsNot Nothing test is needed because VB's = treats Nothing like an empty string, so
        ' without it a missing header could match an empty configured key.
        Return APIKey IsNot Nothing AndAlso APIKey = GlobalSettings.Key
    End Function

End Class
