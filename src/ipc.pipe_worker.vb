''' <summary>
''' Serves one connected pipe client on its own background thread, started by the constructor. It
''' reads one request message, possibly in several chunks, and passes the decoded text to the
''' callback. If the callback sets a non-empty response, the worker writes it back as one message.
''' Then it disconnects and closes the pipe handle it was given.
''' </summary>
Public Class SimpleIpcPipeWorker

  Private bRunning As Boolean
  Private MyThread As System.Threading.Thread
  Private hPipe As Integer
  Private callback As PipeServerCallback

  Public Sub New(ByVal pipeHandle As Integer, ByVal handleCallback As PipeServerCallback)
    MyBase.New()
    callback = handleCallback
    hPipe = pipeHandle
    MyThread = New System.Threading.Thread(AddressOf handleRun)
    MyThread.IsBackground = True
    MyThread.Start()
  End Sub

  Public Sub handleRun()
    ' The upper bound is 65536, so the array holds 65537 bytes, one more than any read asks for.
    Dim lpBuffer(SIPCP_INTERNAL_BUFFER_SIZE) As Byte, lTmp As Integer, lError As Integer
    Dim sMessage As String = "", rValue As Integer
    Dim sResponseMessage As String = Nothing
    bRunning = True
    sMessage = "" : rValue = 0
    ' A nonzero ReadFile result means the rest of the message fit. Zero with ERROR_MORE_DATA means
    ' a chunk was read and more follows, so rValue stays 0 and the loop reads again. For example,
    ' a 100000-byte message arrives as 65536 bytes, then 34464.
    While rValue = 0

      System.Array.Clear(lpBuffer, 0, SIPCP_INTERNAL_BUFFER_SIZE)
      rValue = ReadFile(hPipe, lpBuffer, SIPCP_INTERNAL_BUFFER_SIZE, lTmp, 0)
      If (rValue > 0) Then
        sMessage = sMessage & SimpleIpcTasks.ByteArrayToTextString(lpBuffer, lTmp)
        Exit While
      Else
        If (rValue = 0) Then
          lError = Runtime.InteropServices.Marshal.GetLastWin32Error()
          If (lError <> ERROR_MORE_DATA) Then
            ' Nothing marks a failed read, so the callback below is skipped and the pipe is just
            ' disconnected.
            sMessage = Nothing
            Exit While
          Else
            sMessage = sMessage & SimpleIpcTasks.ByteArrayToTextString(lpBuffer, lTmp)
          End If
        End If
      End If
    End While

    If Not (callback Is Nothing) And Not (sMessage Is Nothing) Then
      ' The callback receives this worker as sender and may fill sResponseMessage through its
      ' ByRef parameter.
      callback.Invoke(Me, sMessage, sResponseMessage)
      If Not (sResponseMessage Is Nothing) Then
        If sResponseMessage.Length > 0 Then
          Dim lpResponseBuffer() As Byte = SimpleIpcTasks.TextStringToByteArray(sResponseMessage)
          rValue = WriteFile(hPipe, lpResponseBuffer, lpResponseBuffer.Length, lTmp, 0)
          ' On a pipe, flushing blocks until the client has read the response, so the disconnect
          ' below cannot discard it.
          rValue = FlushFileBuffers(hPipe)
        End If
      End If
    End If

    ' The server loop has already created the next instance, so ending this one leaves the channel
    ' available to other clients.
    rValue = DisconnectNamedPipe(hPipe)
    CloseHandle(hPipe)
  End Sub

  Public Sub terminate()
    bRunning = False
    MyThread.Join(1000)
  End Sub

End Class
