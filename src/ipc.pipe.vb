''' <summary>
''' Win32 named-pipe and file declarations shared by the pipe server, the workers and the client
''' send path.
''' </summary>
Module IpcIO

  ' The buffer size
  ' ---------------
  ' We're working with messages, not streams. The buffer size is an upper
  ' bound on data transfer. ReadFile but not WriteFile has buffer size in
  ' PipeCreate that is used to set the pipe's buffer size. Uncertain what
  ' means, except in regards to ReadFile. It can probably be bigger. If set
  ' too low on the recieving end ReadFile would set GetLastError to
  ' ERROR_MORE_DATA and hand back as much data as possible.

  ' named pipes definitions
  Public Const SIPCP_INTERNAL_BUFFER_SIZE As Integer = 65536

  ' Access  rights
  Public Const GENERIC_READ As Integer = &H80000000
  ''' <summary>
  ''' Combined by Or with GENERIC_READ to open a pipe for both reading and writing.
  ''' </summary>
  Public Const GENERIC_WRITE As Integer = &H40000000

  ' Disposition
  Public Const OPEN_EXISTING As Integer = 3


  'File sharing parameters
  Public Const FILE_SHARE_READ As Integer = &H1
  Public Const FILE_SHARE_WRITE As Integer = &H2

  ' Attributes
  'OverlappedI/OFlags
  Public Const FILE_ATTRIBUTE_NORMAL As Short = 128
  Public Const FILE_FLAG_NO_BUFFERING As Integer = &H20000000
  ''' <summary>
  ''' Same bits as GENERIC_READ; the meaning depends on which parameter receives the value.
  ''' </summary>
  Public Const FILE_FLAG_WRITE_THROUGH As Integer = &H80000000

  ''' <summary>
  ''' These Short flags widen to Integer when combined with Or before the call.
  ''' </summary>
  Public Const PIPE_ACCESS_DUPLEX As Short = &H3
  Public Const PIPE_READMODE_MESSAGE As Short = &H2
  Public Const PIPE_TYPE_MESSAGE As Short = &H4
  Public Const PIPE_WAIT As Short = &H0
  ''' <summary>
  ''' Lets the server create a new instance for each connection while earlier ones are still being
  ''' served by workers.
  ''' </summary>
  Public Const PIPE_UNLIMITED_INSTANCES As Integer = 255
  Public Const NMPWAIT_USE_DEFAULT_WAIT As Integer = 0
  ''' <summary>
  ''' As a Short, -1 widens to -1 when compared with Integer handles, matching the all-ones invalid
  ''' handle.
  ''' </summary>
  Public Const INVALID_HANDLE_VALUE As Short = (-1)
  ''' <summary>
  ''' ReadFile on a message pipe fails with this code when the message is longer than the buffer;
  ''' later calls return the rest.
  ''' </summary>
  Public Const ERROR_MORE_DATA As Integer = 234
  ''' <summary>
  ''' CreateFile fails with this code when every instance of the pipe is already in use.
  ''' </summary>
  Public Const ERROR_PIPE_BUSY As Integer = 231
  ' Win32 API calls

  Public Declare Function CreateNamedPipe Lib "kernel32" Alias "CreateNamedPipeA" (ByVal lpName As String, ByVal dwOpenMode As Integer, ByVal dwPipeMode As Integer, ByVal nMaxInstances As Integer, ByVal nOutBufferSize As Integer, ByVal nInBufferSize As Integer, ByVal nDefaultTimeOut As Integer, ByVal lpSecurityAttributes As IntPtr) As IntPtr
  ''' <summary>
  ''' The pipe is not opened for overlapped I/O, so this call blocks until a client connects.
  ''' </summary>
  Public Declare Function ConnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As IntPtr, ByRef lpOverlapped As System.Threading.NativeOverlapped) As Integer
  Public Declare Function DisconnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As IntPtr) As Integer
  Public Declare Function PeekNamedPipe Lib "kernel32" (ByVal hNamedPipe As IntPtr, ByVal lpBuffer() As Byte, ByVal nBufferSize As Integer, ByRef lpBytesRead As Integer, ByRef lpTotalBytesAvail As Integer, ByRef lpBytesLeftThisMessage As Integer) As Boolean
  Public Declare Function FlushFileBuffers Lib "kernel32" (ByVal hFile As IntPtr) As Integer
  Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer
  Public Declare Function GetLastError Lib "kernel32" () As Integer
  ''' <summary>
  ''' The array is passed as a pointer to its first byte; a zero lpOverlapped makes the read
  ''' blocking.
  ''' </summary>
  Public Declare Function ReadFile Lib "kernel32" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Integer
  Public Declare Function WriteFile Lib "kernel32" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Integer
  Public Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDistribution As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As IntPtr
  ''' <summary>
  ''' Returns nonzero when an instance is free within nTimeOut milliseconds, and zero on timeout or
  ''' when no such pipe exists.
  ''' </summary>
  Public Declare Function WaitNamedPipe Lib "kernel32" Alias "WaitNamedPipeA" (ByVal lpNamedPipeName As String, ByVal nTimeOut As Integer) As Integer

End Module
