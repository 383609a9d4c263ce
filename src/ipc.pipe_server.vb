''' <summary>
''' Runs one named-pipe channel on a background thread that starts from the constructor. The thread
''' creates a duplex, message-mode pipe instance under the local pipe namespace and waits for a
''' client to connect. It then hands the connected handle to a new SimpleIpcPipeWorker and loops to
''' create the next instance, so each client is served by its own worker. The callback given at
''' construction is passed to every worker. terminate clears the flag the loop checks and waits up
''' to one second for the thread.
''' </summary>
Public Class SimplePipeServer

  Private bRunning As Boolean = False
  Private MyThread As System.Threading.Thread = Nothing
  Private hPipe As Integer = INVALID_HANDLE_VALUE
  Private ServerPipeName As String
  Private callback As PipeServerCallback

  Public Sub New(ByVal name As String, ByVal handleCallback As PipeServerCallback)
    MyBase.New()
    callback = handleCallback
    ServerPipeName = name
    MyThread = New System.Threading.Thread(AddressOf handleRun)
    MyThread.IsBackground = True
    bRunning = True
    MyThread.Start()
  End Sub
  Public ReadOnly Property name() As String
    Get
      Return ServerPipeName
    End Get
  End Property

  Private Sub handleRun()
    Dim myWorker As SimpleIpcPipeWorker, dwMode As Integer
    ' The "\\.\pipe\" prefix puts the name in the local machine's pipe namespace, which is where
    ' sipcSendMessage looks for it.
    Dim sFullName As String = "\\.\pipe\" & ServerPipeName
    Dim rValue As Integer, dwOpenMode As Integer
    Dim lpOverlapped As System.Threading.NativeOverlapped
    dwOpenMode = PIPE_ACCESS_DUPLEX Or FILE_FLAG_WRITE_THROUGH
    dwMode = PIPE_TYPE_MESSAGE Or PIPE_READMODE_MESSAGE Or PIPE_WAIT
    While bRunning = True
      ' Unlimited instances let several clients be connected at once, with 65536-byte buffers each
      ' way and a default timeout of zero.
      hPipe = CreateNamedPipe(sFullName, dwOpenMode, dwMode, PIPE_UNLIMITED_INSTANCES, _
      SIPCP_INTERNAL_BUFFER_SIZE, SIPCP_INTERNAL_BUFFER_SIZE, 0, System.IntPtr.Zero)
      If hPipe <> INVALID_HANDLE_VALUE Then
        ' The handle is not opened for overlapped I/O, so this call blocks until a client
        ' connects.
        rValue = ConnectNamedPipe(hPipe, lpOverlapped)
        If hPipe <> INVALID_HANDLE_VALUE Then
          myWorker = New SimpleIpcPipeWorker(hPipe, callback)
          ' Resetting the field gives the handle to the worker, which disconnects and closes it.
          hPipe = INVALID_HANDLE_VALUE
        End If
      End If
    End While
  End Sub

  Public Sub terminate()
    bRunning = False
    ' Join returns after at most one second, whether or not the thread has ended.
    MyThread.Join(1000)
  End Sub

  ''' <summary>
  ''' Uses the platform default encoding, the same one the client side in SimpleIpcTasks uses, so
  ''' text round-trips only when both ends share it.
  ''' </summary>
  Public Function TextStringToByteArray(ByRef str As String) As Byte()
    Dim t As System.Text.Encoding = System.Text.Encoding.Default
    Return t.GetBytes(str)
  End Function
  Public Function ByteArrayToTextString(ByRef Barr As Byte()) As String
    Dim t As System.Text.Encoding = System.Text.Encoding.Default
    Return t.GetString(Barr)
  End Function

End Class
