''' <summary>
''' Plain data holder: two auto-implemented string properties, Message and ViewsLeftMessage, with no
''' logic of its own.
''' </summary>
Public Class SelfDestructMessage

    Property ViewsLeftMessage As String
    Property Message As String

End Class
