''' <summary>
''' Gives a process a named-channel API. CreateSimpleIpcPipeEnvironment must run first, because
''' every channel call uses the shared list it creates. A registered channel is a SimplePipeServer,
''' whose workers pass each request to a PipeServerCallback that may fill in a response. Clients
''' call sipcSendMessage to open the pipe, write one request and optionally read one reply. Text is
''' encoded with the platform default encoding on both ends.
''' </summary>
Public Delegate Sub PipeServerCallback(ByVal sender As Object, ByVal request As String, ByRef response As String)

Module SimpleIpcTasks

  Public Enum TSimpleIpcPipeSendResultType
    rtOK
    rtError
    rtChannelNotFound
    rtTimeOut
  End Enum

  ''' <summary>
  ''' Is Nothing until the environment is created and again after it is destroyed.
  ''' </summary>
  Private g_ChannelList As ChannelList

  Public Sub CreateSimpleIpcPipeEnvironment()
    g_ChannelList = New ChannelList
  End Sub

  Public Sub DestroySimpleIpcPipeEnvironment()
    g_ChannelList = Nothing
  End Sub

  Public Function sipcPipeCreateChannel(ByVal name As String, ByVal handleCallback As PipeServerCallback) As Boolean
    Dim Channel As SimplePipeServer
    ' A name already registered, in any letter case, returns False and starts no server.
    If (g_ChannelList.ChannelExists(name)) Then
      sipcPipeCreateChannel = False
    Else
      ' Constructing the server starts its listening thread right away.
      Channel = New SimplePipeServer(name, handleCallback)
      g_ChannelList.AddChannel(Channel)
      sipcPipeCreateChannel = True
    End If
  End Function

  Public Function sipcPipeDestroyChannel(ByVal name As String) As Boolean
    If Not g_ChannelList.ChannelExists(name) Then
      sipcPipeDestroyChannel = False
    Else
      g_ChannelList.RemoveChannel(name)
      Return True
    End If
  End Function

  Public Function PublicIpcChannelExists(ByVal name As String) As Boolean
    Return g_ChannelList.ChannelExists(name)
  End Function

  ''' <summary>
  ''' Returns rtChannelNotFound when no instance can be opened and rtError when the write or reply
  ''' read fails. Pass response as Nothing to skip waiting for a reply.
  ''' </summary>
  Public Function sipcSendMessage(ByVal name As String, ByVal request As String, ByRef response As String) As TSimpleIpcPipeSendResultType
    Dim hPipe As IntPtr = CType(INVALID_HANDLE_VALUE, IntPtr), dwWaitResult As Long, lpBuffer() As Byte = New Byte(SIPCP_INTERNAL_BUFFER_SIZE) {}
    Dim lTmp As Integer, lpNumberOfBytesRead As Integer, lpNumberOfBytesWritten As Integer, sFullName As String = "\\.\pipe\" & name, lCode As Long, i As Integer
    ' Waits at most 5 ms; zero means there is no such pipe, or no instance freed up in that time.
    dwWaitResult = WaitNamedPipe(sFullName, 5)
    If dwWaitResult = 0 Then
      Return TSimpleIpcPipeSendResultType.rtChannelNotFound
    End If
    i = 0
    ' Makes at most three open attempts (i = 1, 2, 3) and gives up when i reaches 4. After each
    ' busy result it waits up to 100 ms for a free instance.
    Do
      i = i + 1
      If i >= 4 Then
        Return TSimpleIpcPipeSendResultType.rtChannelNotFound
      End If
      hPipe = CreateFile(sFullName, GENERIC_READ Or GENERIC_WRITE, 0, System.IntPtr.Zero, _
              OPEN_EXISTING, 0, 0)
      If (hPipe <> INVALID_HANDLE_VALUE) Then
        Exit Do
      End If
      lCode = GetLastError()
      ' Any failure other than a busy pipe is treated as a missing channel.
      If lCode <> ERROR_PIPE_BUSY Then
        Return TSimpleIpcPipeSendResultType.rtChannelNotFound
      End If
      WaitNamedPipe(sFullName, 100)
    Loop
    If (hPipe = INVALID_HANDLE_VALUE) Then
      Return TSimpleIpcPipeSendResultType.rtChannelNotFound
    End If
    Dim lpRequestBuffer() As Byte = TextStringToByteArray(request)
    ' One WriteFile sends the whole request, which the message-mode server receives as one
    ' message.
    lTmp = WriteFile(hPipe, lpRequestBuffer, lpRequestBuffer.Length, lpNumberOfBytesWritten, 0)
    If lTmp = 0 Then
      CloseHandle(hPipe)
      sipcSendMessage = TSimpleIpcPipeSendResultType.rtError
      Exit Function
    End If
    ' Flushing blocks until the server has read the request.
    lTmp = FlushFileBuffers(hPipe)
    If Not (response Is Nothing) Then
      ' If no reply arrives within the polling window, response keeps its passed value and the
      ' result is still rtOK.
      If canReadMessage(hPipe) Then
        lTmp = ReadFile(hPipe, lpBuffer, SIPCP_INTERNAL_BUFFER_SIZE, lpNumberOfBytesRead, _
              0)
        response = ByteArrayToTextString(lpBuffer, lpNumberOfBytesRead)
        If lTmp = 0 Then
          CloseHandle(hPipe)
          Return TSimpleIpcPipeSendResultType.rtError
        End If
      End If
    End If
    CloseHandle(hPipe)
    Return TSimpleIpcPipeSendResultType.rtOK
  End Function

  ''' <summary>
  ''' Polls PeekNamedPipe up to 100 times, 10 ms apart, for about one second. It returns True as
  ''' soon as any bytes are waiting.
  ''' </summary>
  Public Function canReadMessage(ByRef hPipe As IntPtr) As Boolean
    Dim i As Integer = 0, lBytesAvail As Long
    Do
      If PeekNamedPipe(hPipe, Nothing, 0, 0, lBytesAvail, 0) Then
        If (lBytesAvail > 0) Then
          canReadMessage = True
          Exit Function
        End If
      End If
      Threading.Thread.Sleep(10)
      i = i + 1
    Loop While (i < 100)
    canReadMessage = False
  End Function

  Public Function TextStringToByteArray(ByRef str As String) As Byte()
    Dim t As System.Text.Encoding = System.Text.Encoding.Default
    Return t.GetBytes(str)
  End Function
  ''' <summary>
  ''' Decodes only the first Count bytes, so stale bytes later in a reused buffer are ignored.
  ''' </summary>
  Public Function ByteArrayToTextString(ByRef Barr As Byte(), ByVal Count As Integer) As String
    Dim t As System.Text.Encoding = System.Text.Encoding.Default
    Return t.GetString(Barr, 0, Count)
  End Function

End Module
