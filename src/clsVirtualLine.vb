''' <summary>
''' Holds the call state and remote party for one line, identified by the number given to the
''' constructor. HookState is not stored: it is computed from FLineState on each read, so it follows
''' every assignment to State at once. Neither setter checks its value.
''' </summary>
Public Class clsVirtualLine
    Private FLineID As Integer
    ''' <summary>
    ''' A new line starts idle, so HookState reports False until State is assigned.
    ''' </summary>
    Private FLineState As eLineCallState = eLineCallState.sIdle
    ''' <summary>
    ''' Starts empty rather than Nothing, so RemoteParty can be read before it is ever set.
    ''' </summary>
    Private FRemoteParty As String = ""

    Public Sub New(ByVal ALineID As Integer)
        Me.FLineID = ALineID
    End Sub

    Public Property State() As eLineCallState
        Get
            Return Me.FLineState
        End Get
        Set(ByVal value As eLineCallState)
            Me.FLineState = value
        End Set
    End Property

    Public Property RemoteParty() As String
        Get
            Return Me.FRemoteParty
        End Get
        Set(ByVal value As String)
            Me.FRemoteParty = value
        End Set
    End Property

    ''' <summary>
    ''' True only for RingBack, Busy, Connected, Proceeding and OnHold. Dialing, Dialtone, Offering,
    ''' Conferenced and every other state report False.
    ''' </summary>
    Public ReadOnly Property HookState() As Boolean
        Get
            ' Any state that no Case below matches keeps this default of False.
            Dim Result As Boolean = False
            Select Case Me.FLineState
                Case eLineCallState.sRingBack
                    Result = True
                Case eLineCallState.sBusy
                    Result = True
                Case eLineCallState.sConnected
                    Result = True
                Case eLineCallState.sProceeding
                    Result = True
                Case eLineCallState.sOnHold
                    Result = True
            End Select

            Return Result
        End Get
    End Property
End Class
