' Stand-in for the headset maker's device service and its headsets (the JabraTelephonyAPI library),
' which cannot be had here. It prints to standard output what a headset would show, and takes from
' standard input what a person would do at a headset:
'   attach NAME, detach NAME   a headset is plugged in or pulled out
'   shutdown                   the device service shuts down, and no longer runs
'   BUTTON True|False          a button of the headsets is pressed or released (e.g. Hook True)
' The service does not run when the program starts: Connect starts it if asked to (and shows
' "Service: started"), or else fails. It attaches one headset per name in JABRA_DEVICES (names
' separated by ;), or one named Headset.
Imports System.Collections.Generic
Imports System.Threading

Public Enum ButtonEvent
    Hook
    Flash
    Redial
    KeyPad0
    KeyPad1
    KeyPad2
    KeyPad3
    KeyPad4
    KeyPad5
    KeyPad6
    KeyPad7
    KeyPad8
    KeyPad9
    KeyPadStar
    KeyPadHash
    CharH
    CharP
    CharK
    Backspace
    MultiLED
End Enum

Public Delegate Sub ShutdownNotificationDelegate(ByVal ServerIsShuttingDown As Boolean)
Public Delegate Sub DeviceAttachedDelegate(ByVal Device As IDevice)
Public Delegate Sub DeviceDetachedDelegate(ByVal Device As IDevice)
Public Delegate Sub ButtonEventDelegate(ByVal Device As IDevice, ByVal BtnEvent As ButtonEvent, ByVal Value As Boolean)

Public Interface IDevice
    ReadOnly Property AudioDeviceName As String
    Sub Lock()
    Sub Unlock()
    Sub SetButtonEventHandler(ByVal Handler As ButtonEventDelegate)
    Sub ClearButtonEventHandler()
    Sub SetHookState(ByVal OffHook As Boolean)
    Sub SetRinger(ByVal Ringer As Boolean)
    Sub SetMicrophoneMute(ByVal Mute As Boolean)
End Interface

''' <summary>
''' One headset: shows each thing done to it as a line "NAME: Member value".
''' </summary>
Friend Class Headset
    Implements IDevice

    Private FName As String
    Friend Locked As Boolean = False
    Friend Handler As ButtonEventDelegate = Nothing

    Public Sub New(ByVal Name As String)
        FName = Name
    End Sub

    Public ReadOnly Property AudioDeviceName As String Implements IDevice.AudioDeviceName
        Get
            Return FName
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return FName
    End Function

    Private Sub Show(ByVal Member As String, Optional ByVal Value As String = "")
        Console.WriteLine((FName & ": " & Member & " " & Value).TrimEnd())
    End Sub

    Public Sub Lock() Implements IDevice.Lock
        If Locked Then
            Throw New InvalidOperationException(FName & " is locked by another softphone.")
        End If
        Locked = True
        Show("Lock")
    End Sub

    Public Sub Unlock() Implements IDevice.Unlock
        Locked = False
        Show("Unlock")
    End Sub

    Public Sub SetButtonEventHandler(ByVal Handler As ButtonEventDelegate) Implements IDevice.SetButtonEventHandler
        Me.Handler = Handler
    End Sub

    Public Sub ClearButtonEventHandler() Implements IDevice.ClearButtonEventHandler
        Handler = Nothing
    End Sub

    Public Sub SetHookState(ByVal OffHook As Boolean) Implements IDevice.SetHookState
        Show("SetHookState", OffHook.ToString())
    End Sub

    Public Sub SetRinger(ByVal Ringer As Boolean) Implements IDevice.SetRinger
        Show("SetRinger", Ringer.ToString())
    End Sub

    Public Sub SetMicrophoneMute(ByVal Mute As Boolean) Implements IDevice.SetMicrophoneMute
        Show("SetMicrophoneMute", Mute.ToString())
    End Sub
End Class

''' <summary>
''' The device service: calls the softphone back from threads of its own, as a real service does.
''' </summary>
Public Class DeviceServiceConnector
    Private Shared FHeadsets As New List(Of Headset)
    Private Shared FOnShutdown As ShutdownNotificationDelegate
    Private Shared FOnAttached As DeviceAttachedDelegate
    Private Shared FOnDetached As DeviceDetachedDelegate
    Private Shared FInputReader As Thread
    Private Shared FServiceRuns As Boolean = False

    Public Shared Function GetApiVersion() As Version
        Return GetType(DeviceServiceConnector).Assembly.GetName().Version
    End Function

    Public Shared Sub Connect(ByVal AppId As Guid, ByVal SoftphoneName As String, ByVal SoftphoneVersion As Version,
                              ByVal StartService As Boolean, ByVal OnShutdown As ShutdownNotificationDelegate,
                              ByVal OnAttached As DeviceAttachedDelegate, ByVal OnDetached As DeviceDetachedDelegate)
        If Not FServiceRuns Then
            If Not StartService Then
                Throw New InvalidOperationException("The device service is not running.")
            End If
            FServiceRuns = True
            Console.WriteLine("Service: started")
        End If
        FOnShutdown = OnShutdown
        FOnAttached = OnAttached
        FOnDetached = OnDetached
        Dim Names As String = If(Environment.GetEnvironmentVariable("JABRA_DEVICES"), "Headset")
        Console.WriteLine("Connect: softphone {0} {1}", SoftphoneName, SoftphoneVersion)
        Dim Attacher As New Thread(Sub()
                                       For Each Name As String In Names.Split(";"c)
                                           Attach(Name)
                                       Next
                                   End Sub)
        Attacher.IsBackground = True
        Attacher.Start()
        If FInputReader Is Nothing Then
            FInputReader = New Thread(AddressOf ReadInput)
            FInputReader.IsBackground = True
            FInputReader.Start()
        End If
    End Sub

    ''' <summary>
    ''' Forgets the callbacks and the headsets, unlocking those that are locked.
    ''' </summary>
    Public Shared Sub Disconnect()
        FOnShutdown = Nothing
        FOnAttached = Nothing
        FOnDetached = Nothing
        For Each Device As Headset In TakeHeadsets(Function(H) True)
            If Device.Locked Then
                Device.Unlock()
            End If
        Next
    End Sub

    Public Shared Sub SetSoftphoneAvailable(ByVal Available As Boolean)
        Console.WriteLine("SetSoftphoneAvailable: {0}", Available)
    End Sub

    Private Shared Sub Attach(ByVal Name As String)
        Dim Device As New Headset(Name)
        SyncLock FHeadsets
            FHeadsets.Add(Device)
        End SyncLock
        Dim OnAttached As DeviceAttachedDelegate = FOnAttached
        If OnAttached IsNot Nothing Then
            OnAttached(Device)
        End If
    End Sub

    ''' <summary>
    ''' Removes from the list the headsets that Match accepts and returns them.
    ''' </summary>
    Private Shared Function TakeHeadsets(ByVal Match As Predicate(Of Headset)) As List(Of Headset)
        SyncLock FHeadsets
            Dim Taken As List(Of Headset) = FHeadsets.FindAll(Match)
            FHeadsets.RemoveAll(Match)
            Return Taken
        End SyncLock
    End Function

    Private Structure PollFd
        Public Fd As Integer
        Public Events As Short
        Public ReturnedEvents As Short
    End Structure

    Private Declare Function poll Lib "libc" (ByRef Fds As PollFd, ByVal Count As UInteger, ByVal Timeout As Integer) As Integer

    ''' <summary>
    ''' Reads only when standard input holds something, and waits for it in 100 ms steps: Mono ends
    ''' this thread at the program's end with a signal that a thread inside Mono's read can miss, and
    ''' then waits for the thread for ever. Peek tells whether lines read before are still buffered.
    ''' </summary>
    Private Shared Function NextLine(ByVal MayHoldLines As Boolean) As String
        Dim Input As New PollFd With {.Fd = 0, .Events = 1} ' POLLIN
        If Not (MayHoldLines AndAlso Console.In.Peek() >= 0) Then
            While poll(Input, 1, 100) <= 0
            End While
        End If
        Return Console.ReadLine()
    End Function

    Private Shared Sub ReadInput()
        Dim Line As String = NextLine(False)
        While Line IsNot Nothing
            Dim Words As String() = Line.Trim().Split(New Char() {" "c}, 2)
            Dim Button As ButtonEvent
            Dim Value As Boolean
            If Words.Length = 2 AndAlso Words(0) = "attach" Then
                Attach(Words(1))
            ElseIf Words.Length = 2 AndAlso Words(0) = "detach" Then
                Dim OnDetached As DeviceDetachedDelegate = FOnDetached
                For Each Device As Headset In TakeHeadsets(Function(H) H.AudioDeviceName = Words(1))
                    If OnDetached IsNot Nothing Then
                        OnDetached(Device)
                    End If
                Next
            ElseIf Line.Trim() = "shutdown" Then
                Dim OnShutdown As ShutdownNotificationDelegate = FOnShutdown
                FServiceRuns = False
                TakeHeadsets(Function(H) True)
                If OnShutdown IsNot Nothing Then
                    OnShutdown(True)
                End If
            ElseIf Words.Length = 2 AndAlso [Enum].TryParse(Words(0), Button) AndAlso Boolean.TryParse(Words(1), Value) Then
                Dim Pressed As List(Of Headset)
                SyncLock FHeadsets
                    Pressed = New List(Of Headset)(FHeadsets)
                End SyncLock
                For Each Device As Headset In Pressed
                    Dim Handler As ButtonEventDelegate = Device.Handler
                    If Handler IsNot Nothing Then
                        Handler(Device, Button, Value)
                    End If
                Next
            Else
                Console.WriteLine("Cannot read: " & Line)
            End If
            Line = NextLine(True)
        End While
    End Sub
End Class
