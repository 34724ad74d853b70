''' <summary>
''' Holds process-wide shared settings. QuerySystemSettings fills most of them from the database,
''' and AES_Decrypt reads the key and the FIPS flag from here.
''' </summary>
Public Class GlobalSettings

    Shared Property BuildNo As String = "8488"
    Shared Property SelfDestructFolder As String
    Shared Property BackgroundImage As String
    Shared Property CSSFile As String
    Shared Property Key As String
    Shared Property EncryptionKey As Byte() = New Byte(-1) {}
    Shared Property FIPSMode As String = "False"
    Shared Property FailedLoginAttempts As Integer

End Class
