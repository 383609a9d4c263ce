' Bridges a headset device service and a separate softphone process, with this form running in the
' background as a tray window. Over a named IPC channel the softphone sends XML that starts the
' connection ("init"), closes the form ("terminate"), shows it ("configure") and pushes phone
' state ("phone"); UpdateDevice turns that state into ringer, hook and mute settings on the chosen
' device. Headset button events come back on a service thread, are marshalled to the form's
' thread, mapped by GenerateJabraButtonCommand and sent to the phone channel as XML. All device
' and control state is touched on the window's thread, and a timer reconnects whenever FConnected
' is False.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Text
Imports JabraTelephonyAPI
Imports System.Threading


Public Class frmMain
    Inherits Form

    Private Delegate Sub JabraOnButtonEventDelegate(ByVal BtnEvent As JabraTelephonyAPI.ButtonEvent, ByVal Value As Boolean)


    ''' <summary>
    ''' Channel this form listens on for XML commands from the softphone; OnIpcCommand handles what
    ''' arrives here.
    ''' </summary>
    Private Const IpcJabraChannelName As String = "N2J-3E55EAE5-6FD3-4CFA-A523-E9041CCF990D"
    ''' <summary>
    ''' Channel that receives the ButtonEvent commands built in InternalOnBtnEvent.
    ''' </summary>
    Private Const IpcPhoneChannelName As String = "J2N-45A355F1-4421-768B-F32A-EE00687DAB1A"

    ''' <summary>
    ''' Custom window message: a nonzero WParam sets the device off-hook and zero sets it on-hook.
    ''' </summary>
    Private Const WM_SET_DEVICE_HOOK As Integer = &H401

    ''' <summary>
    ''' Set by the service shutdown callback and cleared by the next connect. When True, closing skips
    ''' Disconnect.
    ''' </summary>
    Private FServerIsShuttingDown As Boolean = False
    ''' <summary>
    ''' Only when True does closing really close; otherwise the form hides. Set by the session-end
    ''' messages, a too-old service API, or the "terminate" command.
    ''' </summary>
    Private FCanCloseForm As Boolean = False

    ''' <summary>
    ''' Device picked in the combo box and locked for exclusive use; Nothing when none is chosen or
    ''' setting it up failed.
    ''' </summary>
    Private FCurrentDevice As JabraTelephonyAPI.IDevice = Nothing
    ''' <summary>
    ''' Audio device name from the "init" command, compared case-insensitively to pick which
    ''' attached device gets selected.
    ''' </summary>
    Private FAudioDeviceName As String = ""

    Private WithEvents FSoftPhone As clsSoftPhone

    ''' <summary>
    ''' Counts Flash presses so that only every second press acts.
    ''' </summary>
    Private FFlashCounter As Integer = 0
    ''' <summary>
    ''' Last hook and ringer states sent to the device, kept so SetDeviceHook and SetDeviceRinger
    ''' skip calls that would change nothing.
    ''' </summary>
    Private FLastHookState As Boolean = False
    Private FLastRinger As Boolean = False

    ''' <summary>
    ''' True while a connection to the service is up; the watcher timer reconnects whenever it is
    ''' False.
    ''' </summary>
    Private FConnected As Boolean = False

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Select Case m.Msg
            Case &H11, &H16
                FCanCloseForm = True
                m.Result = New IntPtr(1) 'Let the form close when the Windows session ends
                MyBase.WndProc(m)
            Case WM_SET_DEVICE_HOOK
                If (FCurrentDevice IsNot Nothing) Then
                    ' The custom message is consumed here and never passed to the base handler.
                    SetDeviceHook(m.WParam <> IntPtr.Zero)
                End If
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        btnDisconnect.Enabled = False
        cmbDevice.Enabled = False

        chkStartService.Checked = True

        Dim V As String = ""
        Try
            ' Any failure to read the API version leaves V empty, which the check below treats as
            ' too old.
            V = DeviceServiceConnector.GetApiVersion.ToString()
        Catch ex As Exception
            V = ""
        End Try
        If V = "" OrElse New Version(V) < New Version("1.3.0.0") Then
            MsgBox("Please install Jabra PC Suite 2.9.2778.0 or better!", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)

            ' Set first so FormClosing lets the close go through instead of hiding the window.
            FCanCloseForm = True
            Me.Close()
            Return
        End If
        ' Opened only now that the window has its handle and the service box is checked, so the
        ' softphone's first init is handled on the window's thread and can start the service.
        sipcPipeCreateChannel(IpcJabraChannelName, AddressOf OnIpcCommand)
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A normal close (button, Alt+F4) only hides the form, so the IPC channel and the device
        ' connection stay alive.
        If FCanCloseForm = False Then
            e.Cancel = True
            HideMe()
            Return
        End If


        ' btnDisconnect is enabled only while connected; if the service itself is shutting down,
        ' Disconnect is skipped.
        If Not FServerIsShuttingDown And btnDisconnect.Enabled = True Then
            DeviceServiceConnector.Disconnect()
            TimerJabraServiceWatcher.Enabled = False
            FConnected = False
        End If
    End Sub


    Private Sub NotifyIcon1_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NotifyIcon1.DoubleClick
        ' The event is raised by a mouse action, so its arguments are read as MouseEventArgs to
        ' get the button.
        If CType(e, MouseEventArgs).Button = Windows.Forms.MouseButtons.Left Then
            ShowMe()
        End If
    End Sub

    Private Sub NotifyIcon1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseClick

    End Sub


    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        ConnectJabraServer()
        ' Starting the timer means a failed connect is retried on later ticks.
        TimerJabraServiceWatcher.Enabled = True
    End Sub

    ''' <summary>
    ''' Tears down any earlier connection and then connects again; devices are re-added by the
    ''' attach callback that Connect registers, which is why the list is cleared first.
    ''' </summary>
    Private Sub ConnectJabraServer()
        Try
            ' Errors are ignored because there may be no connection to drop yet.
            DeviceServiceConnector.Disconnect()
        Catch ex As System.Exception
        End Try
        FConnected = False
        FCurrentDevice = Nothing
        cmbDevice.Items.Clear()
        'Connect to the device service
        Try
            ' The checkbox decides whether the service is started when it isn't running; the three
            ' callbacks may arrive on service threads and marshal themselves to the form.
            DeviceServiceConnector.Connect(System.Guid.Empty, _
                FSoftPhone.SoftPhoneName, New Version("1.0.0.0"), _
                chkStartService.Checked, AddressOf JabraOnShutdown, _
                AddressOf JabraOnDeviceAttached, AddressOf JabraOnDeviceDetached)

            ' Notify the device service that we're available now
            DeviceServiceConnector.SetSoftphoneAvailable(True)

            chkStartService.Enabled = False
            btnConnect.Enabled = False
            btnDisconnect.Enabled = True
            ' Reached only when Connect and SetSoftphoneAvailable both succeed; on any exception
            ' FConnected stays False so the watcher timer tries again.
            FConnected = True
            FServerIsShuttingDown = False
        Catch ex As Exception
        End Try

    End Sub

    Private Sub cmbDevice_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDevice.SelectedIndexChanged
        ' Chosen device from combobox.
        Dim NewDevice As IDevice = cmbDevice.SelectedItem
        ' Selecting the same device again skips the re-lock but still resets the cached states in
        ' InitDevice.
        If NewDevice IsNot Nothing Then
            If NewDevice IsNot FCurrentDevice Then
                'A new device has been selected so unlock the current device, if any. Also clear out any previously set callbacks.
                If FCurrentDevice IsNot Nothing Then
                    FCurrentDevice.Unlock()
                    FCurrentDevice.ClearButtonEventHandler()
                End If

                ' Set up call back to get notified about which buttons are pressed
                Try
                    ' Handler is set before locking, so a failed Lock leaves NewDevice Nothing and
                    ' no device current.
                    NewDevice.SetButtonEventHandler(AddressOf JabraOnButtonEvent)

                    'Lock the device so we get exclusive access
                    NewDevice.Lock()
                Catch ex As Exception
                    ShowErrorMsg(ex.Message)
                    ' A device that could not be set up is dropped, so FCurrentDevice becomes
                    ' Nothing below.
                    NewDevice = Nothing
                End Try

            End If
        End If
        FCurrentDevice = NewDevice
        InitDevice()
    End Sub


    Private Sub btnDisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDisconnect.Click
        ' The timer is stopped first so it cannot reconnect straight after this manual disconnect.
        TimerJabraServiceWatcher.Enabled = False
        Try
            DeviceServiceConnector.Disconnect()
        Catch ex As System.Exception
        End Try

        chkStartService.Enabled = True
        btnConnect.Enabled = True
        btnDisconnect.Enabled = False

        FCurrentDevice = Nothing

        cmbDevice.Items.Clear()
        cmbDevice.Enabled = False

        FConnected = False
    End Sub

    Private Sub ShowErrorMsg(ByVal Msg As String)
        MessageBox.Show(Me, Msg, "Lanvevo", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Returns the index of the first device whose AudioDeviceName matches FAudioDeviceName
    ''' ignoring case, or 0 when none matches, so the first device is picked by default. Example:
    ''' items "Headset A" and "Headset B" with the name "headset b" give 1.
    ''' </summary>
    Private Function FindDeviceByAudioName() As Integer
        Dim X As Integer = 0
        Dim Item As IDevice = Nothing

        For Each Item In cmbDevice.Items
            If Item.AudioDeviceName.ToLower = FAudioDeviceName.ToLower Then
                X = cmbDevice.Items.IndexOf(Item)
                Exit For
            End If
        Next
        Return X
    End Function

    ''' <summary>
    ''' Maps a headset button to the softphone's button code (modXPhoneStuff) sent as the command,
    ''' and -1 means send nothing. Keypad keys act on release (Value False): 0-9, Hash 10, CharH 11,
    ''' CharP 30. KeyPadStar gives 18 on press. MultiLED gives 24 on either edge. Hook gives 23 going
    ''' off-hook and 24 going on-hook, and nothing if the line (on-hook when there is none) already
    ''' has that hook state.
    ''' </summary>
    Private Function GenerateJabraButtonCommand(ByVal Btn As ButtonEvent, ByVal Value As Boolean) As Integer
        Dim Result As Integer = -1
        Dim Line As clsVirtualLine = FSoftPhone.CurrentLine
        Select Case Btn
            Case ButtonEvent.Redial
                Return XPHONE_BUTTON_REDIAL
            Case ButtonEvent.Flash
                ' The first Flash only raises the counter and sends nothing; the second resets it
                ' to 0 and hangs up when there is a line. Example: two presses give -1 then the
                ' hang-up code.
                If FFlashCounter = 0 Then
                    FFlashCounter += 1
                    Return -1
                Else
                    FFlashCounter = 0
                    If Line IsNot Nothing Then
                        Return XPHONE_BUTTON_HANGUP
                    Else
                        Return -1
                    End If

                End If
            Case ButtonEvent.Hook
                ' With no current line the expression is False, so it counts as on-hook.
                If (Line IsNot Nothing AndAlso Line.HookState) <> Value Then
                    If Value Then
                        Result = XPHONE_BUTTON_DIAL
                    Else
                        Result = XPHONE_BUTTON_HANGUP
                    End If
                End If

            Case Else
                If Not Value Then
                    Select Case Btn
                        Case ButtonEvent.KeyPad0
                            Result = XPHONE_BUTTON_0
                        Case ButtonEvent.KeyPad1
                            Result = XPHONE_BUTTON_1
                        Case ButtonEvent.KeyPad2
                            Result = XPHONE_BUTTON_2
                        Case ButtonEvent.KeyPad3
                            Result = XPHONE_BUTTON_3
                        Case ButtonEvent.KeyPad4
                            Result = XPHONE_BUTTON_4
                        Case ButtonEvent.KeyPad5
                            Result = XPHONE_BUTTON_5
                        Case ButtonEvent.KeyPad6
                            Result = XPHONE_BUTTON_6
                        Case ButtonEvent.KeyPad7
                            Result = XPHONE_BUTTON_7
                        Case ButtonEvent.KeyPad8
                            Result = XPHONE_BUTTON_8
                        Case ButtonEvent.KeyPad9
                            Result = XPHONE_BUTTON_9
                        Case ButtonEvent.CharH
                            Result = XPHONE_BUTTON_HASH
                        Case ButtonEvent.KeyPadHash
                            Result = XPHONE_BUTTON_STAR
                        Case ButtonEvent.CharP
                            Result = XPHONE_BUTTON_BACKSPACE
                        Case ButtonEvent.MultiLED
                            Result = XPHONE_BUTTON_HANGUP
                        Case ButtonEvent.Flash, ButtonEvent.Backspace, ButtonEvent.CharK
                    End Select
                Else
                    Select Case Btn
                        Case ButtonEvent.KeyPadStar
                            Result = XPHONE_BUTTON_MUTE
                        Case ButtonEvent.MultiLED
                            Result = XPHONE_BUTTON_HANGUP
                    End Select
                End If
        End Select

        Return Result
    End Function

    ''' <summary>
    ''' Runs on the pipe's thread first and re-enters itself on the window's thread through Invoke,
    ''' so all handling below touches controls on their own thread.
    ''' </summary>
    Private Sub OnIpcCommand(ByVal sender As Object, ByVal request As String, ByRef response As String)
        If Me.InvokeRequired Then
            Dim D As New PipeServerCallback(AddressOf OnIpcCommand)
            Me.Invoke(D, New Object() {sender, request, response})
        Else
            Dim Node As String
            Dim Xml As XmlDocument = New XmlDocument()
            ' Without a resolver, LoadXml does not fetch external DTDs or entities named in the
            ' request.
            Xml.XmlResolver = Nothing
            Try
                Xml.LoadXml(request)
                Dim Root As XmlElement = Xml.DocumentElement
                ' Root element names are lowercased, so "Command" and "command" are handled the
                ' same.
                Node = Root.Name.ToLower

                Select Case Node

                    Case "command"
                        Dim Cmd As String = Root.GetAttribute("Value").ToLower()
                        Select Case Cmd
                            Case "init"
                                FSoftPhone.SoftPhoneName = Root.GetAttribute("PhoneName")
                                FAudioDeviceName = Root.GetAttribute("AudioDeviceName")
                                ' Name and audio device are stored before connecting, because
                                ' Connect passes the softphone name and the attach callbacks use
                                ' the audio name to pick a device.
                                ConnectJabraServer()
                                UpdateDevice()
                                TimerJabraServiceWatcher.Enabled = True

                            Case "terminate"
                                FCanCloseForm = True
                                Close()

                            Case "configure"
                                ShowMe()
                        End Select

                    Case "phone"
                        ' The softphone object reads the new phone state from the whole document;
                        ' UpdateDevice then pushes it to the headset.
                        FSoftPhone.SetPhoneStats(Xml)
                        UpdateDevice()
                End Select

            Catch ex As Exception
                ' Malformed XML or any failure while handling it is dropped without a reply.
                Return
            Finally
                Xml = Nothing
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Copies the softphone's current line to the device: ringer on only while the call is
    ''' offering, hook from the line, mute from the phone. With no line the ringer is turned off and
    ''' the hook state is left as is.
    ''' </summary>
    Private Sub UpdateDevice()
        Dim Line As clsVirtualLine = Nothing
        If FCurrentDevice IsNot Nothing Then
            Line = FSoftPhone.CurrentLine
            If Line IsNot Nothing Then
                SetDeviceRinger(Line.State = eLineCallState.sOffering)
                SetDeviceHook(Line.HookState)
            Else
                SetDeviceRinger(False)
            End If
            FCurrentDevice.SetMicrophoneMute(FSoftPhone.Mute)
        End If
    End Sub

    Private Sub JabraOnShutdown(ByVal ServerIsShuttingDown As Boolean)
        If Me.InvokeRequired Then
            Dim D As New ShutdownNotificationDelegate(AddressOf JabraOnShutdown)
            Me.Invoke(D, New Object() {ServerIsShuttingDown})
        Else
            ' Stored so FormClosing won't call Disconnect on a service that is going away;
            ' FConnected False lets the watcher timer reconnect.
            FServerIsShuttingDown = ServerIsShuttingDown
            FConnected = False
            FCurrentDevice = Nothing
            btnConnect.Enabled = True
            chkStartService.Enabled = True
            btnDisconnect.Enabled = False

            cmbDevice.Items.Clear()
            cmbDevice.Enabled = False
        End If
    End Sub
    Private Sub JabraOnDeviceAttached(ByVal Device As JabraTelephonyAPI.IDevice)
        If Me.InvokeRequired Then
            Dim D As New DeviceAttachedDelegate(AddressOf JabraOnDeviceAttached)
            Me.Invoke(D, New Object() {Device})
        Else
            ' Each attach re-runs the selection, so a device matching FAudioDeviceName can take
            ' over from the one chosen before.
            cmbDevice.Items.Add(Device)
            cmbDevice.Enabled = cmbDevice.Items.Count > 0
            If cmbDevice.Items.Count > 0 Then
                cmbDevice.SelectedIndex = FindDeviceByAudioName()
            End If
        End If
    End Sub

    Private Sub JabraOnDeviceDetached(ByVal Device As JabraTelephonyAPI.IDevice)
        If Me.InvokeRequired Then
            Dim D As New DeviceDetachedDelegate(AddressOf JabraOnDeviceDetached)
            Me.Invoke(D, New Object() {Device})
        Else
            cmbDevice.Items.Remove(Device)
            ' Reference comparison: only the very object held as current is cleared.
            If Device Is FCurrentDevice Then
                FCurrentDevice = Nothing
            End If
            cmbDevice.Enabled = cmbDevice.Items.Count > 0
        End If
    End Sub

    Private Sub JabraOnButtonEvent(ByVal Device As JabraTelephonyAPI.IDevice, ByVal BtnEvent As JabraTelephonyAPI.ButtonEvent, ByVal Value As Boolean)

        ' The hook is mirrored on the device right away on the calling thread, before the command
        ' is sent.
        ReflectDeviceBtnEvent(BtnEvent, Value)

        If Me.InvokeRequired Then
            Try
                ' Invoke failures, such as the form already being gone, are swallowed so the
                ' service's callback thread sees no exception.
                Me.Invoke(New JabraOnButtonEventDelegate(AddressOf InternalOnBtnEvent), New Object() {BtnEvent, Value})
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub InternalOnBtnEvent(ByVal BtnEvent As JabraTelephonyAPI.ButtonEvent, ByVal Value As Boolean)
        ' A negative result means the event maps to no softphone command.
        Dim X As Integer = GenerateJabraButtonCommand(BtnEvent, Value)
        If X >= 0 Then
            Dim XmlTerminal As String = _
                String.Format("<?xml version=""1.0"" encoding=""utf-8""?><Command Type=""ButtonEvent"" Value=""{0}""/>",
                              X)
            ' Fire-and-forget: no reply handler is given.
            sipcSendMessage(IpcPhoneChannelName, XmlTerminal, Nothing)
        End If
    End Sub

    Sub New()
        InitializeComponent()
        ' The IPC environment is set up before the softphone object exists; the listening channel
        ' is only opened in frmMain_Load.
        CreateSimpleIpcPipeEnvironment()
        LinkLabel1.Links.Item(0).LinkData = "www.softphone-vendor.example"
        FSoftPhone = New clsSoftPhone
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, _
                                       ByVal e As LinkLabelLinkClickedEventArgs) _
                                       Handles LinkLabel1.LinkClicked
        ' Determine which link was clicked within the LinkLabel.
        Dim wrkLink As String = e.Link.LinkData
        If wrkLink IsNot Nothing Then
            ' Display the appropriate link based on the value of the 
            ' LinkData property of the Link object.
            System.Diagnostics.Process.Start(wrkLink)
        End If
    End Sub

    Private Sub ShowMe()
        If Me.WindowState = FormWindowState.Minimized Then
            Me.ShowInTaskbar = True
            Me.WindowState = FormWindowState.Normal
        End If
        ' TopMost brings the window in front of other windows when it is shown from the tray or by
        ' "configure".
        Me.TopMost = True
    End Sub

    Private Sub HideMe()
        ' Minimized and out of the taskbar, the form is reachable only through the tray icon.
        Me.WindowState = FormWindowState.Minimized
        Me.ShowInTaskbar = False
    End Sub

    Private Sub frmMain_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyData = Keys.Escape Then
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        HideMe()
    End Sub
    ''' <summary>
    ''' Sends the hook state only when it differs from the last one sent, so repeated phone updates
    ''' don't resend it to the device.
    ''' </summary>
    Private Sub SetDeviceHook(ByVal OffHook As Boolean)
        ' Both operands of And are always evaluated, but the comparison reads only a Boolean
        ' field, so a Nothing device is still never called.
        If FCurrentDevice IsNot Nothing And FLastHookState <> OffHook Then
            FLastHookState = OffHook
            FCurrentDevice.SetHookState(OffHook)
        End If
    End Sub

    Private Sub SetDeviceRinger(ByVal Ringer As Boolean)
        If FCurrentDevice IsNot Nothing And FLastRinger <> Ringer Then
            FLastRinger = Ringer
            FCurrentDevice.SetRinger(Ringer)
        End If
    End Sub

    Private Sub ReflectDeviceBtnEvent(ByVal BtnEvent As JabraTelephonyAPI.ButtonEvent, ByVal Value As Boolean)
        'reflect the button events back onto the device.. the physical headset button should turn on or off depending on the state of this button event.
        Dim Device As IDevice = FCurrentDevice
        If Device IsNot Nothing Then
            If BtnEvent = ButtonEvent.Hook Then
                ' The cache is updated too, so the next UpdateDevice does not send the same hook
                ' state again.
                FLastHookState = Value
                Device.SetHookState(Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the caches and the Flash counter for a newly chosen device, so its state is handled
    ''' from a clean start.
    ''' </summary>
    Private Sub InitDevice()
        If FCurrentDevice IsNot Nothing Then
            FLastHookState = False
            FLastRinger = False
            FFlashCounter = 0
        End If
    End Sub

    Private Sub TimerJabraServiceWatcher_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerJabraServiceWatcher.Tick
        'delayed reconnect...
        If FConnected Then
            ' While connected, each tick does nothing; reconnecting happens only after a shutdown
            ' callback or a failed connect.
            Return
        End If
        ConnectJabraServer()
    End Sub

End Class
