''' <summary>
''' Names the states a telephony line call can be in, numbered from sIdle at 0 through sUnknown at
''' 16.
''' </summary>
Public Enum eLineCallState As Integer
  sIdle = 0
  sOffering = 1
  sAccepted = 2
  sDialtone = 3
  sDialing = 4
  sRingBack = 5
  sBusy = 6
  sSpecialInfo = 7
  sConnected = 8
  sProceeding = 9
  sOnHold = 10
  sConferenced = 11
  sOnHoldDependConf = 12
  sOnHoldPendTransfer = 13
  sDisconnected = 14
  sNew = 15
  sUnknown = 16
End Enum
