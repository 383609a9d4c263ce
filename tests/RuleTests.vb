Imports System.Xml

''' <summary>
''' The rules that the program rests on: the soft phone's status and its lines.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub SetPhoneStatsSkipsUnknownLinesAndReadsLeadingDigits()
        Dim Phone As New clsSoftPhone
        Assert.Null(Phone.CurrentLine)
        Dim Status As New XmlDocument
        Status.LoadXml("<Phone mute=""true""><Lines count=""3x"" currentid=""2""><Line id=""2"" state=""busy"" remoteparty=""7""/>" &
                       "<Line id=""0"" state=""connected"" remoteparty=""8""/><Line id=""7"" state=""offering"" remoteparty=""9""/></Lines></Phone>")
        Phone.SetPhoneStats(Status)
        Assert.True(Phone.Mute)
        Assert.Equal(3, Phone.LineCount)
        Assert.Equal(eLineCallState.sBusy, Phone.CurrentLine.State)
        Assert.Equal("7", Phone.CurrentLine.RemoteParty)
        ' Ids 4 to 6 lie above the count of 3, yet indexing them must still give idle lines with
        ' an empty remote party.
        For Each Id As Integer In New Integer() {1, 3, 4, 5, 6}
            Assert.Equal(eLineCallState.sIdle, Phone(Id).State)
            Assert.Equal("", Phone(Id).RemoteParty)
        Next
    End Sub

    <Fact>
    Public Sub Str2LineCallStateIgnoresCaseAndGivesIdleForTheUnknown()
        Dim Phone As New clsSoftPhone
        Assert.Equal(eLineCallState.sOnHold, Phone.Str2LineCallState("OnHold"))
        Assert.Equal(eLineCallState.sConnected, Phone.Str2LineCallState("CONNECTED"))
        ' A name that is no state, such as "ringing", or an empty string, maps to idle.
        Assert.Equal(eLineCallState.sIdle, Phone.Str2LineCallState("ringing"))
        Assert.Equal(eLineCallState.sIdle, Phone.Str2LineCallState(""))
    End Sub

    <Fact>
    Public Sub HookIsOffOnlyWhileACallIsUnderWay()
        Dim OffHook As eLineCallState() = {eLineCallState.sRingBack, eLineCallState.sBusy, eLineCallState.sConnected,
                                           eLineCallState.sProceeding, eLineCallState.sOnHold}
        ' Every value of the enum is checked, so a new state is expected to be on hook unless it
        ' is added to OffHook.
        For Each State As eLineCallState In [Enum].GetValues(GetType(eLineCallState))
            Dim Line As New clsVirtualLine(1)
            Line.State = State
            Assert.Equal(OffHook.Contains(State), Line.HookState)
        Next
    End Sub
End Class
