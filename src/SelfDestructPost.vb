''' <summary>
''' Plain data holder for one self-destruct message. It carries the encrypted body, passphrase, URI
''' identifier, expiry, sender and recipient details, view count and build number, all as strings.
''' </summary>
Public Class SelfDestructPost

    Property EncryptedMessage As String
    Property Passphrase As String
    Property UriID As String
    Property ExpiresAt As String
    Property FromUserID As String
    Property FromFirstName As String
    Property FromSurname As String
    Property ToEmailAddress As String
    Property PasswordID As String
    Property PasswordListID As String
    Property Reason As String
    Property FromEmailAddress As String
    Property NoViews As String
    Property SentAt As String
    Property BuildNo As String

End Class
