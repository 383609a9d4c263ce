''' <summary>
''' Keeps a background thread alive, sleeping in 100 ms steps, until terminate clears the flag and
''' waits up to one second for the thread to end.
''' </summary>
Public Class ThreadClass

  Private bRunning As Boolean
  Private MyThread As System.Threading.Thread

  Public Sub New()
    MyBase.New()
    MyThread = New System.Threading.Thread(AddressOf handleRun)
    MyThread.IsBackground = True
    bRunning = True
    MyThread.Start()
  End Sub

  Public Sub handleRun()
    While bRunning = True
      System.Threading.Thread.Sleep(100)
    End While
  End Sub

  Public Sub terminate()
    bRunning = False
    MyThread.Join(1000)
  End Sub

End Class
