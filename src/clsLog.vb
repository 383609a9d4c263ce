' Appends each message as one line to a log file, flushing after every write.
Imports System.IO

Public Class clsLog
    Private FLogFile As StreamWriter

    Public Sub New()
        FLogFile = File.AppendText("Jabra.log")
    End Sub

    Public Sub Log(ByVal AMsg As String)
        FLogFile.WriteLine(AMsg)
        FLogFile.Flush()
    End Sub
End Class
