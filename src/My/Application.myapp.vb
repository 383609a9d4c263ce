' Limits the application to one running instance through a named mutex taken at startup and
' released at shutdown.
Imports System
Imports System.Threading

Namespace My
    Partial Friend Class MyApplication
        Private siMutex As Mutex

        Private Sub MyApplication_Shutdown(sender As Object, e As EventArgs) Handles Me.Shutdown
            Me.siMutex.ReleaseMutex()
        End Sub

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' allow only one instance of the application to run!
            Me.siMutex = New System.Threading.Mutex(False, "{2BDE37E5-7F7F-4091-9D30-DD83B778D41D}")
            ' A zero timeout checks without waiting; if another process owns the mutex, startup is
            ' cancelled.
            If Me.siMutex.WaitOne(0, False) = False Then
                e.Cancel = True
            End If
        End Sub
    End Class
End Namespace
