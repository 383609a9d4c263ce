Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program as the tests reach it: frmMain on a thread of its own that runs its message loop,
''' with its real pipe channel and the headset stand-in behind it. What the stand-in shows on its
''' standard output is waited for with Expect, and Headset types lines on its standard input. The
''' softphone's side is the project's own channels: Send to the program, ButtonCommands from it.
''' </summary>
Friend Module TheProgram
    Friend Const SoftphoneChannel As String = "N2J-3E55EAE5-6FD3-4CFA-A523-E9041CCF990D"
    Friend Const PhoneChannel As String = "J2N-45A355F1-4421-768B-F32A-EE00687DAB1A"

    Friend ReadOnly Headset As New HeadsetKeys
    Friend ReadOnly ButtonCommands As New BlockingCollection(Of String)
    Private ReadOnly Log As New IO.StringWriter
    Private Mark As Integer = 0
    Friend Form As frmMain
    Friend UIThread As Thread
    Private SecondPhoneInstance As SimplePipeServer

    Sub New()
        Console.SetOut(Log)
        Console.SetIn(Headset)
        CreateSimpleIpcPipeEnvironment()
        sipcPipeCreateChannel(PhoneChannel, AddressOf OnButtonCommand)
        ' A second instance keeps the name while the first one's worker closes its own.
        SecondPhoneInstance = New SimplePipeServer(PhoneChannel, AddressOf OnButtonCommand)
    End Sub

    Private Sub OnButtonCommand(ByVal sender As Object, ByVal request As String, ByRef response As String)
        ButtonCommands.Add(request)
    End Sub

    ''' <summary>
    ''' Starts the program anew and waits until its window has loaded and its channel listens.
    ''' </summary>
    Friend Sub StartProgram()
        Dim Loaded As New ManualResetEventSlim()
        UIThread = New Thread(Sub()
                                  Form = New frmMain()
                                  AddHandler Form.Load, Sub() Loaded.Set()
                                  Application.Run(Form)
                              End Sub)
        UIThread.SetApartmentState(ApartmentState.STA)
        UIThread.IsBackground = True
        UIThread.Start()
        Assert.True(Loaded.Wait(20000), "frmMain did not load")
        WaitUntil(Function() WaitNamedPipe("\\.\pipe\" & SoftphoneChannel, 0) <> 0, "the softphone channel does not listen")
        ForgetShown()
    End Sub

    ''' <summary>
    ''' Expect looks only at what is shown from now on.
    ''' </summary>
    Friend Sub ForgetShown()
        SyncLock Console.Out
            Mark = Log.ToString().Length
        End SyncLock
    End Sub

    ''' <summary>
    ''' Ends the program as the softphone does, and then as the end of its process would: the
    ''' server thread of its softphone channel, which nothing in the program stops, stops.
    ''' </summary>
    Friend Sub EndProgram()
        If UIThread.IsAlive Then
            Send("<Command Value=""terminate""/>")
            Assert.True(UIThread.Join(10000), "the window stays open")
        End If
        Dim Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance
        Dim Channels As Object = GetType(SimpleIpcTasks).GetField("g_ChannelList", Flags).GetValue(Nothing)
        For Each Server As SimplePipeServer In CType(GetType(ChannelList).GetField("col", Flags).GetValue(Channels), ArrayList)
            Server.terminate()
            sipcSendMessage(Server.name, "", Nothing) ' an empty message wakes it, and is dropped
            WaitUntil(Function() WaitNamedPipe("\\.\pipe\" & Server.name, 0) = 0, "the channel stays open")
        Next
    End Sub

    ''' <summary>
    ''' Runs a step on the window's thread, as a person's action would.
    ''' </summary>
    Friend Sub Run(ByVal Action As Action)
        Ask(Function()
                Action()
                Return True
            End Function)
    End Sub

    Friend Function Ask(Of T)(ByVal Question As Func(Of T)) As T
        Dim Window As frmMain = Form
        Dim Result As IAsyncResult = Window.BeginInvoke(Question)
        Assert.True(Result.AsyncWaitHandle.WaitOne(10000), "the window did not answer")
        Return CType(Window.EndInvoke(Result), T)
    End Function

    ''' <summary>
    ''' Hands a window message to the form's WndProc, as Windows would.
    ''' </summary>
    Friend Sub SendWindowMessage(ByVal Msg As Integer, ByVal WParam As Integer)
        Run(Sub()
                Dim M As Message = Message.Create(Form.Handle, Msg, New IntPtr(WParam), IntPtr.Zero)
                GetType(frmMain).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, New Object() {M})
            End Sub)
    End Sub

    Friend Sub Send(ByVal Xml As String)
        Assert.Equal(TSimpleIpcPipeSendResultType.rtOK, sipcSendMessage(SoftphoneChannel, Xml, Nothing))
    End Sub

    ''' <summary>
    ''' Sends init for a headset named AudioName and waits for the connect.
    ''' </summary>
    Friend Sub Init(Optional ByVal AudioName As String = "Headset")
        Send("<Command Value=""init"" PhoneName=""XPHONE"" AudioDeviceName=""" & AudioName & """/>")
        Expect("Connect: softphone XPHONE")
    End Sub

    ''' <summary>
    ''' Waits until the stand-in shows Text after what was expected before.
    ''' </summary>
    Friend Sub Expect(ByVal Text As String)
        WaitUntil(Function()
                      Dim At As Integer
                      SyncLock Console.Out
                          At = Log.ToString().IndexOf(Text, Mark)
                      End SyncLock
                      If At >= 0 Then
                          Mark = At + Text.Length
                      End If
                      Return At >= 0
                  End Function, "not shown: " & Text)
    End Sub

    Friend Sub WaitUntil(ByVal Condition As Func(Of Boolean), ByVal What As String)
        Dim Limit As DateTime = DateTime.Now.AddSeconds(10)
        Do
            Try
                If Condition() Then
                    Return
                End If
            Catch ex As InvalidOperationException ' the window is being made anew, and has no handle
            End Try
            Assert.True(DateTime.Now < Limit, What)
            Thread.Sleep(20)
        Loop
    End Sub

    Friend Function NextButtonCommand() As String
        Dim Command As String = Nothing
        ButtonCommands.TryTake(Command, 5000)
        Return Command
    End Function
End Module

''' <summary>
''' The stand-in's standard input: what is typed at the headset.
''' </summary>
Friend Class HeadsetKeys
    Inherits IO.TextReader

    Private ReadOnly Lines As New BlockingCollection(Of String)

    Friend Sub Type(ByVal Line As String)
        Lines.Add(Line)
    End Sub

    Public Overrides Function ReadLine() As String
        Return Lines.Take()
    End Function
End Class
