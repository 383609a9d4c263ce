''' <summary>
''' Exchanges text strings with another window through WM_COPYDATA. WndProc copies each incoming
''' string into an inbound queue, and SendIpcCommand adds strings to an outbound queue. A timer
''' takes at most one item from each queue per tick, raising OnIpc for a received string and sending
''' a queued one to the peer window that it finds by caption. Both queues are first-in, first-out.
''' </summary>
Public Class frmIPC
#Region "Public EVENTS"

    Public Event OnIpc(ByVal xmlStr As String)

#End Region

#Region "Private VARIABLES"

    ''' <summary>
    ''' Received strings not yet raised. WndProc appends to it and the timer removes index 0.
    ''' </summary>
    Private FMYXMLLIST_IN As List(Of String)
    ''' <summary>
    ''' Strings not yet sent. SendIpcCommand appends to it and the timer removes index 0.
    ''' </summary>
    Private FMYXMLLIST_OUT As List(Of String)

#End Region

#Region "WndProc Override"

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_QUERYENDSESSION As Integer = &H11
        Const WM_ENDSESSION As Integer = &H16
        Const WM_COPYDATA As Integer = &H4A

        Dim s As COPYDATASTRUCT
        Dim sMessage As String

        Select Case m.Msg
            Case WM_QUERYENDSESSION, WM_ENDSESSION
                'Default result - accept Logoff/Shutdown requests
                m.Result = 1

            Case WM_COPYDATA
                ' cbData gives the byte length, so exactly that many bytes are read. The sender's
                ' buffer is only valid during this message, so the string is copied before it is
                ' queued.
                s = m.GetLParam(GetType(COPYDATASTRUCT))
                'Get string - copy data
                sMessage = Runtime.InteropServices.Marshal.PtrToStringAnsi(s.lpData, s.cbData)
                'Queue message
                FMYXMLLIST_IN.Add(sMessage)

            ' All other messages keep the default form handling.
            Case Else
                MyBase.WndProc(m)

        End Select
    End Sub

#End Region

#Region "EVENT handlers"

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim sMessage As String = ""

        ' The timer stays off while this tick handles its items and is turned back on at the end.
        Timer1.Enabled = False

        ' Only one item per queue is handled per tick, so three queued strings take three ticks,
        ' about 60 ms at the 20 ms interval.
        If FMYXMLLIST_IN.Count > 0 Then
            sMessage = FMYXMLLIST_IN.Item(0)
            FMYXMLLIST_IN.RemoveAt(0)
            RaiseEvent OnIpc(sMessage)
        End If

        If FMYXMLLIST_OUT.Count > 0 Then
            sMessage = FMYXMLLIST_OUT.Item(0)
            FMYXMLLIST_OUT.RemoveAt(0)
            InternalSendIpcStr(sMessage)
        End If

        Timer1.Enabled = True
    End Sub

#End Region

#Region "METHODs"

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Other windows can find this one through this caption, the same way InternalSendIpcStr
        ' finds its peer below.
        Me.Text = "N2J-3E55EAE5-6FD3-4CFA-A523-E9041CCF990D"

        FMYXMLLIST_IN = New List(Of String)
        FMYXMLLIST_OUT = New List(Of String)
        Timer1.Interval = 20
        Timer1.Enabled = True

    End Sub

    Private Sub InternalSendIpcStr(ByVal AStr As String)
        Const WM_COPYDATA As Integer = &H4A
        Dim WndHandle As IntPtr
        Dim s As COPYDATASTRUCT
        Dim iMSG_PtrGlobal As IntPtr
        Dim gch2 As System.Runtime.InteropServices.GCHandle
        Dim iPtr As IntPtr
        Dim gch1 As System.Runtime.InteropServices.GCHandle

        ' The peer is matched by window title alone. If no window has that title, the message has
        ' already been dequeued and is dropped.
        WndHandle = FindWindow(vbNullString, "J2N-45A355F1-4421-768B-F32A-EE00687DAB1A")

        If Not WndHandle.Equals(IntPtr.Zero) And AStr.Length > 0 Then
            s = New COPYDATASTRUCT
            'Send message structure pointer:
            iMSG_PtrGlobal = Runtime.InteropServices.Marshal.StringToHGlobalAnsi(AStr)
            gch2 = Runtime.InteropServices.GCHandle.Alloc(iMSG_PtrGlobal, Runtime.InteropServices.GCHandleType.Pinned)

            Const NS_IPC_MESSAGE_ID As Integer = 0
            'Initialize message data
            s.dwData = NS_IPC_MESSAGE_ID
            s.lpData = iMSG_PtrGlobal
            ' The byte count uses the system ANSI encoding, the same encoding StringToHGlobalAnsi
            ' used for the buffer.
            s.cbData = System.Text.Encoding.Default.GetByteCount(AStr)
            iPtr = Runtime.InteropServices.Marshal.AllocHGlobal(Runtime.InteropServices.Marshal.SizeOf(s))
            'Place message structure:
            gch1 = Runtime.InteropServices.GCHandle.Alloc(iPtr, Runtime.InteropServices.GCHandleType.Pinned)
            '
            Runtime.InteropServices.Marshal.StructureToPtr(s, iPtr, False)
            'Send structure pointer to handle:

            SendMessage(WndHandle.ToInt32, WM_COPYDATA, Me.Handle.ToInt32, iPtr.ToInt32)

            'Free pinned message buffer
            gch2.Free()
            ' SendMessage returns only after the receiver has handled WM_COPYDATA, so both buffers
            ' can be freed here.
            Runtime.InteropServices.Marshal.FreeHGlobal(iMSG_PtrGlobal)

            'Free structure buffer:
            gch1.Free()
            Runtime.InteropServices.Marshal.FreeHGlobal(iPtr)
        End If
    End Sub

#Region "PUBLIC METHODs"

    ''' <summary>
    ''' Sending happens on a later tick. An empty string is dequeued there without being sent.
    ''' </summary>
    Public Sub SendIpcCommand(ByVal cmdXML As String)
        FMYXMLLIST_OUT.Add(cmdXML)
    End Sub

#End Region

#End Region

#Region "Win32"

    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

#End Region

#Region "Structures"

    ''' <summary>
    ''' Mirrors the Win32 COPYDATASTRUCT: an id, a byte count and a data pointer.
    ''' </summary>
    Private Structure COPYDATASTRUCT
        Public dwData As Integer
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

#End Region

End Class
