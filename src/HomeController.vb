Imports System.Data.SQLite
Imports System.Web.Mvc
Imports PasswordstateSelfDestruct.Passwordstate

Public Class HomeController
    Inherits System.Web.Mvc.Controller

    <HttpGet>
    Function Index() As ActionResult
        ' Both values go into the session before the key check, so they are stored even when the
        ' request ends in the GeneralError redirect.
        Session("BackgroundImage") = GlobalSettings.BackgroundImage
        Session("CssStyle") = GlobalSettings.CSSFile

        ' If no API Key has been configured, redirect the user to the general error page
        If GlobalSettings.Key = "" Then
            Return RedirectToAction("GeneralError", "Error")
        End If

        ' If we get here, we must have a valid API Key
        Dim ReturnCode As Integer = 0
        ' Verification is reset on every GET, so a new visit to the page has to pass the
        ' passphrase form again before ViewMessage shows a protected message.
        Session("PassphraseVerified") = False
        ' The id is kept in the session because ViewMessage, the POST Index and the delete and
        ' update helpers read it from there, not from the query string.
        Session("UriID") = Request.QueryString("id")

        ' The lookup runs even when no id was given. The empty-id test below is checked first, so
        ' the code returned in that case is ignored.
        ReturnCode = IsMessageProtected(Session("UriID"))

        ' A missing query key gives Nothing, which VB treats as equal to "", so a missing id and
        ' an empty id both show EnterID.
        If Request.QueryString("id") = "" Then
            Return View("EnterID")
        ElseIf ReturnCode = 2 Then
            Return View("MessageNotFound")
        ElseIf ReturnCode = 3 Then
            Return RedirectToAction("BuildMismatch", "Error")
        ElseIf ReturnCode = 0 Then
            Return RedirectToAction("ViewMessage", "Home")
        ElseIf ReturnCode = 4 Then
            Return RedirectToAction("GeneralError", "Error")
        Else
            ' Only return code 1 (a passphrase is stored) reaches here, and it shows the
            ' passphrase form, which posts back to the POST Index.
            Return View()
        End If

    End Function


    ''' <summary>
    ''' Returns 0 when the row has no passphrase, 1 when it has one, 2 when no row matches, 3 when
    ''' the row's BuildNo differs from the running build, and 4 when any exception is logged. The
    ''' GET Index maps each code to a view or redirect.
    ''' </summary>
    Private Function IsMessageProtected(UriID As String) As Integer
        Dim ReturnCode As Integer = 0
        Dim sSQL As String = ""

        Try
            ' Every method here opens its own connection to the same SelfDestruct.db file under
            ' the configured folder. No connection is shared between calls.
            Using SQLiteConnection As New SQLiteConnection("data source=" + GlobalSettings.SelfDestructFolder + "\App_Data\SelfDestruct.db")
                SQLiteConnection.Open()

                sSQL = "SELECT SelfDestructID, Passphrase, BuildNo "
                sSQL += "FROM [SelfDestruct] "
                sSQL += "WHERE (UriID = ?)"

                Using SQLiteCommand As New SQLiteCommand(sSQL, SQLiteConnection)
                    ' The "?" placeholder is positional, so the parameter name does not matter.
                    ' Only the order in which values are added does.
                    SQLiteCommand.Parameters.AddWithValue("UriID", UriID)

                    ' The reader is not in a Using block, so the explicit Close and Dispose
                    ' further down are what release it.
                    Dim SQLiteDataReader As SQLiteDataReader = SQLiteCommand.ExecuteReader()
                    If SQLiteDataReader.HasRows = True Then
                        While (SQLiteDataReader.Read())
                            ' If several rows shared a UriID, the last row read would set the
                            ' code, because each pass overwrites it.
                            If SQLiteDataReader("Passphrase").ToString <> "" Then
                                ReturnCode = 1
                            Else
                                ReturnCode = 0
                            End If

                            ' This test runs after the passphrase test, so a build mismatch gives
                            ' 3 whether or not the message is protected.
                            If SQLiteDataReader("BuildNo").ToString <> GlobalSettings.BuildNo Then
                                ReturnCode = 3
                            End If
                        End While
                    Else
                        ReturnCode = 2
                    End If

                    SQLiteDataReader.Close()
                    SQLiteDataReader.Dispose()
                End Using
            End Using

        Catch ex As Exception
            Common.AddLogging("General", "An error has occurred calling the method of IsMessageProtected(). Error = " + ex.Message + "&stacktrace=" + ex.StackTrace)
            ' Any failure, including a missing database file, becomes code 4, which the GET Index
            ' sends to the GeneralError page.
            ReturnCode = 4
        End Try

        Return ReturnCode
    End Function


    ''' <summary>
    ''' Reads the message row, decrypts it, and redirects back to Index when a passphrase is set but
    ''' not yet verified. Otherwise it records the view and then shows the message.
    ''' </summary>
    Function ViewMessage() As ActionResult
        Dim sSQL As String = ""
        Dim Message As String = ""
        Dim ViewsLeft As String = ""
        Dim NoViews As Integer = 0
        Dim SelfDestructID As String = ""
        Dim FromUserID As String = ""
        Dim FromFirstName As String = ""
        Dim FromSurname As String = ""
        Dim ToEmailAddress As String = ""
        Dim PasswordID As String = ""
        Dim PasswordListID As String = ""
        Dim SentAt As String = ""
        Dim ExpiresAt As String = ""
        Dim FromEmailAddress As String = ""
        Dim PassphraseRequired As Boolean = False

        Dim ListOfMessages As New List(Of SelfDestructMessage)

        Try
            Using SQLiteConnection As New SQLiteConnection("data source=" + GlobalSettings.SelfDestructFolder + "\App_Data\SelfDestruct.db")
                SQLiteConnection.Open()

                sSQL = "SELECT * "
                sSQL += "FROM [SelfDestruct] "
                sSQL += "WHERE (UriID = ?)"

                Using SQLiteCommand As New SQLiteCommand(sSQL, SQLiteConnection)
                    ' The UriID comes from the session set by the GET Index. If this action is
                    ' reached without that visit, the session value is Nothing and the query may
                    ' match no row.
                    SQLiteCommand.Parameters.AddWithValue("UriID", Session("UriID"))

                    Using SQLiteDataReader As SQLiteDataReader = SQLiteCommand.ExecuteReader()
                    If SQLiteDataReader.HasRows = True Then
                        While (SQLiteDataReader.Read())
                            If SQLiteDataReader("Passphrase").ToString <> "" Then
                                PassphraseRequired = True
                            End If

                            Message = Crypto.AES_Decrypt(SQLiteDataReader("EncryptedMessage"))
                            ' NoViews drives both the remaining-views text and, after the loop,
                            ' whether the row is decremented or deleted.
                            NoViews = CInt(SQLiteDataReader("NoViews").ToString)

                            SelfDestructID = SQLiteDataReader("SelfDestructID").ToString
                            FromUserID = SQLiteDataReader("FromUserID").ToString
                            FromFirstName = SQLiteDataReader("FromFirstName").ToString
                            FromSurname = SQLiteDataReader("FromSurname").ToString
                            ToEmailAddress = SQLiteDataReader("ToEmailAddress").ToString
                            PasswordID = SQLiteDataReader("PasswordID").ToString
                            PasswordListID = SQLiteDataReader("PasswordListID").ToString
                            ' The stored text is parsed with CDate under the current culture,
                            ' trimmed to whole seconds, and reformatted for the notification
                            ' email.
                            SentAt = ConvertCurrentDateTime(CDate(SQLiteDataReader("SentAt").ToString)).ToString("yyyy-MM-dd HH:mm")
                            ExpiresAt = ConvertCurrentDateTime(CDate(SQLiteDataReader("ExpiresAt").ToString)).ToString("yyyy-MM-dd HH:mm")
                            FromEmailAddress = SQLiteDataReader("FromEmailAddress").ToString


                            ' The text describes the state after this view. For example, NoViews 3
                            ' gives "two more times", and the update below then leaves 2 in the
                            ' row. Values above 3 leave ViewsLeft as "".
                            If SQLiteDataReader("NoViews").ToString = "1" Then
                                ViewsLeft = " This message cannot be viewed again."
                            End If

                            If SQLiteDataReader("NoViews").ToString = "2" Then
                                ViewsLeft = " This message can only be viewed one more time."
                            End If

                            If SQLiteDataReader("NoViews").ToString = "3" Then
                                ViewsLeft = " This message can only be viewed two more times."
                            End If


                            ' One SelfDestructMessage is added per matching row, and that list is
                            ' the model passed to the view.
                            ListOfMessages.Add(New SelfDestructMessage With {.ViewsLeftMessage = ViewsLeft, .Message = Message})

                        End While
                    End If

                    SQLiteDataReader.Close()
                    SQLiteDataReader.Dispose()
                    End Using
                End Using
            End Using

            ' True.Equals returns False when the session value is Nothing or False, so only an
            ' explicit True set by a correct passphrase lets a protected message through.
            If PassphraseRequired AndAlso Not True.Equals(Session("PassphraseVerified")) Then
                Return RedirectToAction("Index", "Home")
            End If

            ' A count of 0 skips auditing, email and the count update, but the message list is
            ' still returned to the view.
            If NoViews <> 0 Then
                ' Auditing and email run before the count change. If either throws, the catch
                ' below redirects to GeneralError and the row keeps its count.
                AddAuditingData(SelfDestructID, FromUserID, FromFirstName, FromSurname, ToEmailAddress, PasswordID, PasswordListID)
                SendEmail(PasswordListID, PasswordID, FromUserID, FromFirstName, FromSurname, ToEmailAddress, SentAt, ExpiresAt, FromEmailAddress)

                ' For example, NoViews 1 means this was the last allowed view, so the row is
                ' deleted. NoViews 2 becomes 1 through ReduceNoViewsCount.
                If NoViews <= 1 Then
                    DeleteSelfDestructMessage(Session("UriID"))
                Else
                    ReduceNoViewsCount(Session("UriID"))
                End If

            End If


        Catch ex As Exception
            Common.AddLogging("General", "An error has occurred calling the ViewMessage() action in the Home Controller. Error = " + ex.Message + "&stacktrace=" + ex.StackTrace)
            Return RedirectToAction("GeneralError", "Error")
        End Try

        Return View(ListOfMessages)
    End Function


    <HttpPost>
    Function Index(ByVal form As FormCollection) As ActionResult
        Dim sSQL As String = ""
        Dim Passphrase As String = ""
        Dim ReturnCode As Integer = 0

        Try
            Using SQLiteConnection As New SQLiteConnection("data source=" + GlobalSettings.SelfDestructFolder + "\App_Data\SelfDestruct.db")
                SQLiteConnection.Open()

                sSQL = "SELECT SelfDestructID, Passphrase "
                sSQL += "FROM [SelfDestruct] "
                sSQL += "WHERE (UriID = ?)"

                Using SQLiteCommand As New SQLiteCommand(sSQL, SQLiteConnection)
                    SQLiteCommand.Parameters.AddWithValue("UriID", Session("UriID"))

                    Dim SQLiteDataReader As SQLiteDataReader = SQLiteCommand.ExecuteReader()
                    If SQLiteDataReader.HasRows = True Then
                        While (SQLiteDataReader.Read())
                            ' The stored passphrase is encrypted and must be decrypted before it
                            ' can be compared with the posted text.
                            Passphrase = Crypto.AES_Decrypt(SQLiteDataReader("Passphrase"))

                            ' Both sides are lower-cased, so the comparison ignores case.
                            ' Convert.ToString turns a missing form field into "" instead of
                            ' Nothing.
                            If Convert.ToString(form("Passphrase")).ToLower = Passphrase.ToLower Then
                                ' successful attempt
                                ReturnCode = 1
                                ' The counter key joins a fixed prefix with the UriID, so each
                                ' message has its own attempt count in the session.
                                Session("PassphraseAttempts" + Session("UriID")) = 0
                                Session("PassphraseVerified") = True
                            Else
                                ' unsuccessful passphrase attempt
                                ' counted per message, and kept when the message page is fetched again
                                Session("PassphraseAttempts" + Session("UriID")) += 1

                                ' For example, with FailedLoginAttempts set to 3, the first wrong
                                ' entry leaves 2, the second leaves 1, and the third leaves 0.
                                ' That third failure sets code 2, and the message is deleted.
                                Dim AttemptsLeft As Integer = GlobalSettings.FailedLoginAttempts - Session("PassphraseAttempts" + Session("UriID"))

                                If AttemptsLeft = 1 Then
                                    ViewBag.ErrorMessage = "Passphrase Incorrect. 1 attempt left."
                                ElseIf AttemptsLeft = 0 Then
                                    ReturnCode = 2
                                Else
                                    ViewBag.ErrorMessage = "Passphrase Incorrect. " + CStr(AttemptsLeft) + " attempts left."
                                End If
                            End If
                        End While
                    End If

                    ' Close and Dispose run here because the reader is not in a Using block.
                    SQLiteDataReader.Close()
                    SQLiteDataReader.Dispose()
                End Using
            End Using

        Catch ex As Exception
            Common.AddLogging("General", "An error has occurred with a POST request to the Home Controller. Error = " + ex.Message + "&stacktrace=" + ex.StackTrace)
            Return RedirectToAction("GeneralError", "Error")
        End Try

        ' This test sits after the Try, so a lockout still redirects even if
        ' DeleteSelfDestructMessage only logs a failure.
        If ReturnCode = 2 Then
            ' Have exceeded allowed attempts
            DeleteSelfDestructMessage(Session("UriID"))
            Return RedirectToAction("Lockout", "Error")

        ElseIf ReturnCode = 1 Then
            ' successful attempt
            Return RedirectToAction("ViewMessage", "Home")

        Else
            ' This path covers a wrong passphrase with attempts left (ViewBag holds the message)
            ' and also a UriID with no matching row.
            Return View()
        End If

    End Function


    ''' <summary>
    ''' This method has no Try block. Any database error reaches ViewMessage's catch and ends on the
    ''' GeneralError page.
    ''' </summary>
    Private Sub ReduceNoViewsCount(UriID As String)
        Dim sSQL As String = ""

        Using SQLiteConnection As New SQLiteConnection("data source=" + GlobalSettings.SelfDestructFolder + "\App_Data\SelfDestruct.db")
            ' The decrement runs inside SQLite, so the new count does not depend on the NoViews
            ' value read earlier in ViewMessage.
            sSQL = "UPDATE [SelfDestruct] SET NoViews = NoViews - 1 WHERE (UriID = ?)"

            Dim SQLiteCommand As New SQLiteCommand(sSQL, SQLiteConnection)
            SQLiteCommand.Parameters.AddWithValue("UriID", UriID)
            SQLiteConnection.Open()
            SQLiteCommand.ExecuteNonQuery()
            SQLiteCommand.Dispose()
        End Using

    End Sub


    ''' <summary>
    ''' Errors are logged and then swallowed, so callers carry on as if the delete succeeded.
    ''' </summary>
    Private Sub DeleteSelfDestructMessage(UriID As String)
        Dim sSQL As String = ""

        Try
            Using SQLiteConnection As New SQLiteConnection("data source=" + GlobalSettings.SelfDestructFolder + "\App_Data\SelfDestruct.db")
                sSQL = "DELETE FROM [SelfDestruct] WHERE (UriID = ?)"

                Dim SQLiteCommand As New SQLiteCommand(sSQL, SQLiteConnection)
                SQLiteCommand.Parameters.AddWithValue("UriID", UriID)
                SQLiteConnection.Open()
                SQLiteCommand.ExecuteNonQuery()
                SQLiteCommand.Dispose()
            End Using

        Catch ex As Exception
            Common.AddLogging("General", "An error has occurred calling the DeleteSelfStructMessagemethod in the Home Controller. Error = " + ex.Message + "&stacktrace=" + ex.StackTrace)
        End Try

    End Sub


    ''' <summary>
    ''' Builds the audit text from whether a password and a recipient address are known, then writes
    ''' one Auditing row. An empty PasswordID passes IDs of 0, which makes AddAuditing use the
    ''' shorter insert.
    ''' </summary>
    Sub AddAuditingData(SelfDestructID As String, FromUserID As String, FromFirstName As String, FromSurname As String, ToEmailAddress As String, PasswordID As String, PasswordListID As String)
        Dim AuditingDescription As String = ""

        If PasswordID = "" Then
            If ToEmailAddress = "" Then
                AuditingDescription = FromFirstName + " " + FromSurname + "'s (" + FromUserID + ") Self Destruct Message of ID (" + SelfDestructID + ") was read by the email address of 'Unknown Email Address'."
            Else
                AuditingDescription = FromFirstName + " " + FromSurname + "'s (" + FromUserID + ") Self Destruct Message of ID (" + SelfDestructID + ") was read by the email address of " + ToEmailAddress + "."
            End If

            AddAuditing("Self Destruct Message Read", AuditingDescription, 0, 0, FromUserID, FromFirstName, FromSurname)
        Else
            If ToEmailAddress = "" Then
                AuditingDescription = FromFirstName + " " + FromSurname + "'s (" + FromUserID + ") Self Destruct Message of ID (" + SelfDestructID + ") was read by the email address of 'Unknown Email Address'. This message was for PasswordID of (" + PasswordID + ") and PasswordListID of (" + PasswordListID + ")."
            Else
                AuditingDescription = FromFirstName + " " + FromSurname + "'s (" + FromUserID + ") Self Destruct Message of ID (" + SelfDestructID + ") was read by the email address of " + ToEmailAddress + ". This message was for PasswordID of (" + PasswordID + ") and PasswordListID of (" + PasswordListID + ")."
            End If

            ' CInt throws on non-numeric IDs, and the exception propagates to ViewMessage's catch.
            AddAuditing("Self Destruct Message Read", AuditingDescription, CInt(PasswordListID), CInt(PasswordID), FromUserID, FromFirstName, FromSurname)
        End If

    End Sub


    ''' <summary>
    ''' The statement and its parameter list are chosen together. The IDs are bound only when
    ''' intPasswordID is non-zero, matching the two column lists, so the count of "?" placeholders
    ''' and added values always agrees.
    ''' </summary>
    Sub AddAuditing(strActivity As String, strDescription As String, intPasswordListID As Integer, intPasswordID As Integer, FromUserID As String, FromFirstName As String, FromSurname As String)
        Dim sSQL As String = ""
        Dim ClientIPAddress As String = ""

        ClientIPAddress = GetIPAddress()

        Using SQLiteConnection As New SQLiteConnection("data source=" + GlobalSettings.SelfDestructFolder + "\App_Data\SelfDestruct.db")
            If intPasswordID <> 0 Then
                sSQL = "INSERT INTO [Auditing] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, PasswordListID, PasswordID, Platform) "
                sSQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
            Else
                sSQL = "INSERT INTO [Auditing] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, Platform) "
                sSQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?)"
            End If

            Dim SQLiteCommand As New SQLiteCommand(SQLiteConnection)
            SQLiteCommand.CommandText = sSQL
            ' Values bind to "?" in the order they are added, so this order has to follow the
            ' column list: AuditDate, UserID, FirstName, Surname, Activity, Description,
            ' IPAddress, optionally the two IDs, then Platform.
            SQLiteCommand.Parameters.AddWithValue("AuditDate", GetCurrentDateTime())
            SQLiteCommand.Parameters.AddWithValue("UserID", FromUserID)
            SQLiteCommand.Parameters.AddWithValue("FirstName", FromFirstName)
            SQLiteCommand.Parameters.AddWithValue("Surname", FromSurname)
            ' Left cuts Activity to 50 characters and Description to 1000, and shorter strings
            ' pass through unchanged.
            SQLiteCommand.Parameters.AddWithValue("Activity", Left(strActivity, 50))
            SQLiteCommand.Parameters.AddWithValue("Description", Left(strDescription, 1000))
            SQLiteCommand.Parameters.AddWithValue("IPAddress", ClientIPAddress)

            If intPasswordID <> 0 Then
                SQLiteCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                SQLiteCommand.Parameters.AddWithValue("PasswordID", intPasswordID)
            End If

            ' Platform is always written as 0 and is added last in both forms of the statement.
            SQLiteCommand.Parameters.AddWithValue("Platform", 0)

            SQLiteConnection.Open()
            SQLiteCommand.ExecuteNonQuery()
            SQLiteCommand.Dispose()
            SQLiteConnection.Close()
        End Using

    End Sub


    ''' <summary>
    ''' The read notification goes to the sender, because FromEmailAddress becomes the recipient and
    ''' FromFirstName the greeting name. The reader's address and the sent and expiry times go only
    ''' into the extra body text.
    ''' </summary>
    Sub SendEmail(PasswordListID As String, PasswordID As String, FromUserID As String, FromFirstName As String, FromSurname As String, ToEmailAddress As String, SentAt As String, ExpiresAt As String, FromEmailAddress As String)
        Dim AdditionalBodyText As String = ""

        If ToEmailAddress = "" Then
            ' An empty recipient is shown as 'Unknown Email Address', matching the wording in the
            ' audit description.
            AdditionalBodyText = "'Unknown Email Address' at " + SentAt + ", expiring at " + ExpiresAt + ","
        Else
            AdditionalBodyText = ToEmailAddress + " at " + SentAt + ", expiring at " + ExpiresAt + ","
        End If

        QueueEmail("Self Destruct Message Read", FromUserID, FromEmailAddress, FromFirstName, "", "", "", "", "", AdditionalBodyText, PasswordListID, PasswordID, FromFirstName, FromSurname)
    End Sub


    ''' <summary>
    ''' Writes one QueuedEmail row instead of sending mail directly. Unused fields are passed as ""
    ''' by SendEmail.
    ''' </summary>
    Shared Sub QueueEmail(Category As String, UserID As String, ToAddress As String, ToFirstName As String, PasswordList As String, PasswordTitle As String, PermissionType As String, AccessExpiresAt As String, AccessExpiresOnPasswordChange As String, AdditionalBodyText As String, PasswordListID As String, PasswordID As String, FromFirstName As String, FromSurname As String)
        Dim dteAccessExpiresAt As Object = DBNull.Value
        Dim sSQL As String = ""

        ' An empty expiry is stored as DBNull. Otherwise CDate parses it, and a string that cannot
        ' be parsed throws to the caller.
        If AccessExpiresAt <> "" Then
            dteAccessExpiresAt = CDate(AccessExpiresAt)
        End If

        Using SQLiteConnection As New SQLiteConnection("data source=" + GlobalSettings.SelfDestructFolder + "\App_Data\SelfDestruct.db")
            sSQL = "INSERT INTO [QueuedEmail] (Category, ToEmailAddress, ToFirstName, PasswordList, PasswordTitle, PermissionType, AccessExpiresAt, AccessExpiresOnPasswordChange, AdditionalBodyText, FromFirstName, FromSurname, EmailDate, PasswordListID, PasswordID, ToUserID) "
            sSQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

            Dim SQLiteCommand As New SQLiteCommand(SQLiteConnection)
            SQLiteCommand.CommandText = sSQL
            ' As in AddAuditing, these fifteen values bind to the "?" placeholders by position and
            ' must stay in the same order as the column list.
            SQLiteCommand.Parameters.AddWithValue("Category", Category)
            SQLiteCommand.Parameters.AddWithValue("ToEmailAddress", ToAddress)
            SQLiteCommand.Parameters.AddWithValue("ToFirstName", ToFirstName)
            SQLiteCommand.Parameters.AddWithValue("PasswordList", PasswordList)
            SQLiteCommand.Parameters.AddWithValue("PasswordTitle", PasswordTitle)
            SQLiteCommand.Parameters.AddWithValue("PermissionType", PermissionType)
            SQLiteCommand.Parameters.AddWithValue("AccessExpiresAt", dteAccessExpiresAt)
            SQLiteCommand.Parameters.AddWithValue("AccessExpiresOnPasswordChange", AccessExpiresOnPasswordChange)
            SQLiteCommand.Parameters.AddWithValue("AdditionalBodyText", AdditionalBodyText)
            SQLiteCommand.Parameters.AddWithValue("FromFirstName", FromFirstName)
            SQLiteCommand.Parameters.AddWithValue("FromSurname", FromSurname)
            SQLiteCommand.Parameters.AddWithValue("EmailDate", GetCurrentDateTime())
            SQLiteCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
            SQLiteCommand.Parameters.AddWithValue("PasswordID", PasswordID)
            SQLiteCommand.Parameters.AddWithValue("ToUserID", UserID)

            SQLiteConnection.Open()
            SQLiteCommand.ExecuteNonQuery()
            SQLiteCommand.Dispose()
            SQLiteConnection.Close()
        End Using

    End Sub


    ''' <summary>
    ''' Rebuilds the value from its parts down to whole seconds, which drops milliseconds and ticks
    ''' but keeps the DateTimeKind.
    ''' </summary>
    Public Shared Function ConvertCurrentDateTime(MyDateTime As DateTime) As DateTime
        Return New DateTime(MyDateTime.Year, MyDateTime.Month, MyDateTime.Day, MyDateTime.Hour, MyDateTime.Minute, MyDateTime.Second, MyDateTime.Kind)
    End Function


    ''' <summary>
    ''' Applies the same whole-second truncation to the local clock, so stored audit and email dates
    ''' carry no fractional seconds.
    ''' </summary>
    Public Shared Function GetCurrentDateTime() As DateTime
        Dim currentDateTime As DateTime = DateTime.Now
        Return New DateTime(currentDateTime.Year, currentDateTime.Month, currentDateTime.Day, currentDateTime.Hour, currentDateTime.Minute, currentDateTime.Second, currentDateTime.Kind)
    End Function


    Public Shared Function GetIPAddress() As String
        Dim ip As String
        ' When a proxy has set X-Forwarded-For, that header is used. Otherwise the direct
        ' connection address is used.
        Dim forwardedFor As String = System.Web.HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_FOR")
        If String.IsNullOrEmpty(forwardedFor) Then
            ip = System.Web.HttpContext.Current.Request.UserHostAddress
        Else
            ' A forwarded list such as "first, second" yields "first", the left-most entry, with
            ' no trimming needed since it has no leading space.
            ip = forwardedFor.Split(New Char() {","c})(0)
        End If

        Return ip
    End Function

End Class
