''' <summary>
''' Data holder for display settings and the FIPS flag, which defaults to "False".
''' </summary>
Public Class SystemSetting

    Property BackgroundImage As String
    Property CSSFile As String
    Property FIPSMode As String = "False"

End Class
