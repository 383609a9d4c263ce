' Keeps the status of a softphone with six virtual lines, ids 1 to 6, and refreshes it from an XML
' status document. SetPhoneStats reads mute from the root element, then reads the line count and
' current line id from the root's first child. It then copies the state and remote party of each
' of that child's elements onto the line with the same id. Lines are reached through the default
' indexer, which yields Nothing outside 1 to 6, so elements with such ids are skipped.
' Str2LineCallState maps state text to eLineCallState values.
Imports System.Xml

Public Class clsSoftPhone

    Private FSoftPhoneName As String = "XPHONE"
    Private FVirtualLines As New List(Of clsVirtualLine)
    ''' <summary>
    ''' -99 means no line is selected; CurrentLine returns Nothing until a valid id is set.
    ''' </summary>
    Private FCurrentLineID As Integer = -99
    Private FLineCount As Integer = 1
    Private FMute As Boolean = False

    Public Sub New()
        ' Line ids 1 to 6 sit at list indices 0 to 5, which the indexer relies on.
        For i As Integer = 0 To 5
            Me.FVirtualLines.Add(New clsVirtualLine(i + 1))
        Next
    End Sub

    Public Property SoftPhoneName() As String
        Get
            Return Me.FSoftPhoneName
        End Get
        Set(ByVal value As String)
            Me.FSoftPhoneName = value
        End Set
    End Property

    Default Public ReadOnly Property VirtualLine(ByVal LineId As Integer) As clsVirtualLine
        Get
            Dim Result As clsVirtualLine = Nothing
            ' Example: id 6 reads index 5, while id 0 or 7 returns Nothing instead of throwing.
            If LineId >= 1 And LineId <= 6 Then
                Result = Me.FVirtualLines(LineId - 1)
            End If
            Return Result
        End Get
    End Property

    Public ReadOnly Property CurrentLine As clsVirtualLine
        Get
            Return Me.VirtualLine(Me.CurrentLineID)
        End Get
    End Property

    Public Property CurrentLineID() As Integer
        Get
            Return Me.FCurrentLineID
        End Get
        Set(ByVal value As Integer)
            Me.FCurrentLineID = value
        End Set
    End Property

    Public Property LineCount() As Integer
        Get
            Return Me.FLineCount
        End Get
        Set(ByVal value As Integer)
            Me.FLineCount = value
        End Set
    End Property

    Public Property Mute() As Boolean
        Get
            Return Me.FMute
        End Get
        Set(ByVal value As Boolean)
            Me.FMute = value
        End Set
    End Property

    Public Sub SetPhoneStats(ByVal xml As XmlDocument)
        ' The implicit conversion accepts True/False text or a number, where nonzero means True;
        ' other text throws.
        Me.Mute = xml.DocumentElement.Attributes.ItemOf("mute").Value()
        Dim xmlXPhone = xml.DocumentElement.FirstChild()
        ' Val reads the leading number and gives 0 for non-numeric text, so "3x" becomes 3.
        Me.LineCount = Val(xmlXPhone.Attributes.ItemOf("count").Value)
        Me.CurrentLineID = Val(xmlXPhone.Attributes.ItemOf("currentid").Value)
        For Each ChildNode As XmlNode In xmlXPhone.ChildNodes
            ' Every child needs an id attribute, since a missing one makes ItemOf return Nothing
            ' before .Value is read.
            Dim LineId As Integer = Val(ChildNode.Attributes.ItemOf("id").Value)
            Dim AVirtualLine As clsVirtualLine = Me.VirtualLine(LineId)
            If AVirtualLine IsNot Nothing Then
                AVirtualLine.State = Me.Str2LineCallState(ChildNode.Attributes.ItemOf("state").Value)
                AVirtualLine.RemoteParty = ChildNode.Attributes.ItemOf("remoteparty").Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Lowercasing makes the match case-insensitive, so "OnHold" gives sOnHold; unmatched text
    ''' falls back to sIdle.
    ''' </summary>
    Public Function Str2LineCallState(ByVal AStr As String) As eLineCallState
        Dim Result As eLineCallState = eLineCallState.sIdle
        Select Case AStr.ToLower
            Case "idle"
                Result = eLineCallState.sIdle
            Case "offering"
                Result = eLineCallState.sOffering
            Case "accepted"
                Result = eLineCallState.sAccepted
            Case "dialtone"
                Result = eLineCallState.sDialtone
            Case "dialing"
                Result = eLineCallState.sDialing
            Case "ringback"
                Result = eLineCallState.sRingBack
            Case "busy"
                Result = eLineCallState.sBusy
            Case "specialinfo"
                Result = eLineCallState.sSpecialInfo
            Case "connected"
                Result = eLineCallState.sConnected
            Case "proceeding"
                Result = eLineCallState.sProceeding
            Case "onhold"
                Result = eLineCallState.sOnHold
            Case "conferenced"
                Result = eLineCallState.sConferenced
            Case "onholddependconf"
                Result = eLineCallState.sOnHoldDependConf
            Case "onholdpendtransfer"
                Result = eLineCallState.sOnHoldPendTransfer
            Case "disconnected"
                Result = eLineCallState.sDisconnected
            Case "new"
                Result = eLineCallState.sNew
            Case "unknown"
                Result = eLineCallState.sUnknown
        End Select
        Return Result
    End Function
End Class
