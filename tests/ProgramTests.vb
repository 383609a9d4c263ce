Imports System.Threading

''' <summary>
''' What the program does, each test on the program started anew in this process.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    Public Sub New()
        StartProgram()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        EndProgram()
    End Sub

    Private Shared Function Status(ByVal Mute As String, ByVal Line1 As String) As String
        Return "<Phone mute=""" & Mute & """><Lines count=""2"" currentid=""1""><Line id=""1"" state=""" & Line1 &
               """ remoteparty=""555""/><Line id=""2"" state=""idle"" remoteparty=""""/></Lines></Phone>"
    End Function

    ''' <summary>
    ''' The window manager takes a moment to show a change of the window's state.
    ''' </summary>
    Private Shared Sub WaitForWindow(ByVal State As FormWindowState)
        WaitUntil(Function() Ask(Function() Form.WindowState = State), "the window is not " & State.ToString())
    End Sub

    <Fact>
    Public Sub StartOpensTheSoftphoneChannelAfterTheVersionCheck()
        ' A failed check would have stopped the load at its message box, or closed the window.
        Assert.True(Ask(Function() Form.Visible))
        Send("<Command Value=""none""/>")
    End Sub

    <Fact>
    Public Sub ConnectAndDisconnectButtons()
        Run(Sub() Form.btnConnect.PerformClick())
        Expect("Connect: softphone XPHONE")
        Expect("Headset: Lock")
        Assert.True(Ask(Function() Form.cmbDevice.Items.Count = 1 And Form.btnDisconnect.Enabled And Not Form.btnConnect.Enabled))
        Run(Sub() Form.btnDisconnect.PerformClick())
        Expect("Headset: Unlock")
        Assert.True(Ask(Function() Form.cmbDevice.Items.Count = 0 And Form.btnConnect.Enabled And Not Form.btnDisconnect.Enabled))
    End Sub

    <Fact>
    Public Sub WatcherRetriesUntilTheServiceMayBeStarted()
        Run(Sub() Form.btnConnect.PerformClick()) ' the service runs from here on, whichever test came first
        Expect("Headset: Lock")
        Run(Sub()
                Form.btnDisconnect.PerformClick()
                Form.chkStartService.Checked = False
            End Sub)
        Headset.Type("shutdown")
        Thread.Sleep(300)
        Run(Sub() Form.btnConnect.PerformClick())
        Assert.True(Ask(Function() Form.btnConnect.Enabled And Form.cmbDevice.Items.Count = 0))
        Run(Sub() Form.chkStartService.Checked = True)
        Expect("Service: started")
        Expect("Headset: Lock")
        Assert.True(Ask(Function() Form.btnDisconnect.Enabled))
        ' A service that shuts down while connected is started again by the watcher too, and is then
        ' told of the program's end.
        Headset.Type("shutdown")
        Expect("Service: started")
        Expect("Headset: Lock")
        Send("<Command Value=""terminate""/>")
        Expect("Headset: Unlock")
        Assert.True(UIThread.Join(10000), "the window stays open")
    End Sub

    <Fact>
    Public Sub DevicesFollowTheServiceAndTheAudioName()
        Environment.SetEnvironmentVariable("JABRA_DEVICES", "Headset A;Headset B")
        Try
            Init("headset b")
            Expect("Headset A: Lock")
            Expect("Headset A: Unlock")
            Expect("Headset B: Lock")
            Assert.Equal("Headset B", Ask(Function() Form.cmbDevice.SelectedItem.ToString()))
            Init("headset b") ' again: the list starts anew, and the new Headset B is locked
            Expect("Headset B: Lock")
            Assert.True(Ask(Function() Form.cmbDevice.Items.Count = 2))
        Finally
            Environment.SetEnvironmentVariable("JABRA_DEVICES", Nothing)
        End Try
        Headset.Type("detach Headset B")
        WaitUntil(Function() Ask(Function() Form.cmbDevice.Items.Count = 1), "Headset B stays in the list")
        Headset.Type("shutdown")
        WaitUntil(Function() Ask(Function() Form.btnConnect.Enabled And Form.cmbDevice.Items.Count = 0), "still connected")
    End Sub

    <Fact>
    Public Sub PhoneStatusDrivesRingerHookAndMute()
        Init()
        Expect("Headset: Lock")
        Send(Status("true", "offering"))
        Expect("Headset: SetRinger True")
        Expect("Headset: SetMicrophoneMute True")
        Send(Status("false", "connected"))
        Expect("Headset: SetRinger False")
        Expect("Headset: SetHookState True")
        Expect("Headset: SetMicrophoneMute False")
    End Sub

    <Fact>
    Public Sub HeadsetButtonsReachTheSoftphone()
        Init()
        Expect("Headset: Lock")
        Headset.Type("Hook True") ' before any phone status: there is no line yet
        Expect("Headset: SetHookState True")
        Assert.Equal("<?xml version=""1.0"" encoding=""utf-8""?><Command Type=""ButtonEvent"" Value=""23""/>", NextButtonCommand())
        Send(Status("false", "idle"))
        Expect("Headset: SetMicrophoneMute False")
        Headset.Type("KeyPad7 True")
        Headset.Type("KeyPad7 False")
        Assert.Contains("Value=""7""", NextButtonCommand())
        Headset.Type("KeyPadStar True")
        Headset.Type("KeyPadStar False")
        Assert.Contains("Value=""18""", NextButtonCommand())
        Headset.Type("Flash True")
        Headset.Type("Flash True")
        Assert.Contains("Value=""24""", NextButtonCommand())
        ' Nothing came of the keys' other edges and of the first Flash.
        Thread.Sleep(300)
        Assert.Empty(ButtonCommands)
    End Sub

    <Fact>
    Public Sub WindowOnlyHidesUntilTheSessionEndsAndConfigureShowsIt()
        WaitForWindow(FormWindowState.Normal) ' as Mono shows it at the start
        Run(Sub() Form.btnClose.PerformClick())
        WaitForWindow(FormWindowState.Minimized)
        Run(Sub() Form.WindowState = FormWindowState.Normal)
        WaitForWindow(FormWindowState.Normal)
        Run(Sub() Form.Close())
        WaitForWindow(FormWindowState.Minimized)
        ' The softphone's configure runs ShowMe, which puts the window back in the taskbar. Mono makes
        ' the window anew for that and keeps it hidden (README), so only ShowInTaskbar is checked.
        Send("<Command Value=""configure""/>")
        WaitUntil(Function() Ask(Function() Form.ShowInTaskbar), "configure did not show the window")
        SendWindowMessage(&H11, 0)
        Run(Sub() Form.Close())
        Assert.True(UIThread.Join(10000), "the window stays open")
    End Sub

    <Fact>
    Public Sub SetDeviceHookMessageSetsTheHeadsetsHook()
        Init()
        Expect("Headset: Lock")
        SendWindowMessage(&H401, 1)
        Expect("Headset: SetHookState True")
        SendWindowMessage(&H401, 0)
        Expect("Headset: SetHookState False")
    End Sub

    <Fact>
    Public Sub ChannelsAreOnePerNameAndNeedAListener()
        Dim Request As String = Nothing, Reply As String = ""
        Assert.True(sipcPipeCreateChannel("Rules-Channel", Sub(sender As Object, Text As String, ByRef Answer As String)
                                                               Request = Text
                                                               Answer = Text
                                                           End Sub))
        Assert.False(sipcPipeCreateChannel("RULES-channel", Nothing))
        WaitUntil(Function() WaitNamedPipe("\\.\pipe\Rules-Channel", 0) <> 0, "the channel does not listen")
        Assert.Equal(TSimpleIpcPipeSendResultType.rtOK, sipcSendMessage("Rules-Channel", "<x/>", Reply))
        Assert.Equal("<x/>", Request)
        Assert.Equal("<x/>", Reply)
        ' A request longer than the buffer arrives whole; a reply as long cannot be read whole.
        ' Until the server has made its next instance, the name is gone (as on Windows): sent again.
        Dim LongText As New String("x"c, 70000), Result As TSimpleIpcPipeSendResultType
        WaitUntil(Function()
                      Result = sipcSendMessage("Rules-Channel", LongText, Reply)
                      Return Result <> TSimpleIpcPipeSendResultType.rtChannelNotFound
                  End Function, "the channel is gone")
        Assert.Equal(TSimpleIpcPipeSendResultType.rtError, Result)
        Assert.Equal(LongText, Request)
        Assert.Equal(TSimpleIpcPipeSendResultType.rtChannelNotFound, sipcSendMessage("Nobody-Listens", "<x/>", Nothing))
        Assert.True(sipcPipeDestroyChannel("rules-CHANNEL"))
        Assert.False(PublicIpcChannelExists("Rules-Channel"))
    End Sub
End Class

''' <summary>
''' The program started as its users start it, in a process of its own.
''' </summary>
Public Class ProgramProcessTests

    <Fact>
    Public Sub SoftphoneCommandsConnectAndEndTheProgram()
        Dim Start As New ProcessStartInfo("mono", """" & GetType(frmMain).Assembly.Location & """")
        Start.UseShellExecute = False
        Start.RedirectStandardInput = True
        Start.RedirectStandardOutput = True
        ForgetShown()
        Using Program As Process = Process.Start(Start)
            Try
                AddHandler Program.OutputDataReceived, Sub(sender, e) Console.WriteLine(e.Data)
                Program.BeginOutputReadLine()
                WaitUntil(Function() sipcSendMessage(SoftphoneChannel, "<Command Value=""none""/>", Nothing) = TSimpleIpcPipeSendResultType.rtOK,
                          "the program does not answer")
                Init()
                Expect("Headset: Lock")
                Send("<Command Value=""terminate""/>")
                Expect("Headset: Unlock")
                Assert.True(Program.WaitForExit(10000), "the program goes on")
            Finally
                If Not Program.HasExited Then
                    Program.Kill()
                End If
            End Try
        End Using
    End Sub
End Class
