' Writes dated log files and loads system settings from a SQLite database into GlobalSettings.
' Both methods build their paths from GlobalSettings.SelfDestructFolder, so it must be set before
' either is called. Loading the settings also derives GlobalSettings.EncryptionKey from
' GlobalSettings.Key, so Key must already hold hex text when QuerySystemSettings runs.
Imports System.Data.SQLite

Namespace Passwordstate
Public Class Common

    Public Shared Sub AddLogging(ByVal LogFileType As String, ByVal Message As String)

        Try

            ' Each log type gets one file per day, named as the type, an underscore, the
            ' eight-digit date and ".log".
            Dim fileName As String = LogFileType + "_" + DateTime.Now.ToString("yyyyMMdd") + ".log"

            ' True opens the file in append mode, and the file is created if it is missing. The
            ' logs folder itself must already exist, or the write fails into the Catch below.
            Using sw As System.IO.StreamWriter = New System.IO.StreamWriter(GlobalSettings.SelfDestructFolder + "\logs\" + fileName, True)
                sw.WriteLine(Now() + " - " + Message)
            End Using

        Catch ex As Exception

            ' The log file itself cannot be written: report to the trace, not to this method again.
            System.Diagnostics.Trace.WriteLine("An error has occurred executing the call 'WriteLogFile' - " + ex.Message + "&stacktrace=" + ex.StackTrace)

        End Try

    End Sub
    
    Public Shared Sub QuerySystemSettings()

        Dim myQuery As String = ""

        Using myConn As SQLiteConnection = New SQLiteConnection("data source=" + GlobalSettings.SelfDestructFolder + "\App_Data\SelfDestruct.db")

            myConn.Open()

            myQuery = "SELECT * "
            myQuery += "FROM [SystemSettings] "

            Using myCmd As SQLiteCommand = New SQLiteCommand(myQuery, myConn)

                Dim data As SQLiteDataReader = myCmd.ExecuteReader()

                ' With no rows, every GlobalSettings value keeps what it held before.
                If data.HasRows Then

                    ' Every row is applied in turn, so if the table has several rows, the values
                    ' from the last one win.
                    While data.Read()

                        GlobalSettings.BackgroundImage = data("BackgroundImage").ToString()
                        GlobalSettings.CSSFile = data("CSSFile").ToString()
                        ' This comes from GlobalSettings.Key and not from the row, so it is
                        ' recomputed identically for each row.
                        GlobalSettings.EncryptionKey = Crypto.ToHexBytes(GlobalSettings.Key)
                        GlobalSettings.FIPSMode = data("FIPSMode").ToString()
                        ' The column text is converted implicitly to Integer; text that is not a
                        ' number throws here.
                        GlobalSettings.FailedLoginAttempts = data("FailedLoginAttempts").ToString()

                    End While

                End If

                data.Close()
                data.Dispose()

            End Using

        End Using

    End Sub

End Class
End Namespace
