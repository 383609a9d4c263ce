''' <summary>
''' Holds the SimplePipeServer objects registered as channels and finds them by name. Entries are
''' stored as plain objects. Lookup and removal cast each one to SimplePipeServer and read its Name
''' late-bound.
''' </summary>
Public Class ChannelList

  Dim col As System.Collections.ArrayList

  Public Sub New()
    MyBase.New()
    col = New System.Collections.ArrayList
  End Sub

  Public Function ChannelExists(ByVal name As String) As Boolean
    Dim result As Object, Channel As SimplePipeServer = Nothing
    For Each result In col
      Channel = CType(result, Lanvevo.SimplePipeServer)
      If Not (Channel Is Nothing) Then
        ' The comparison ignores case, so "Phone" and "phone" count as the same channel.
        If String.Compare(result.Name, name, True) = 0 Then
          Return True
        End If
      End If
    Next
    Return False
  End Function

  Public Sub AddChannel(ByVal obj As Object)
    col.Add(obj)
  End Sub

  Public Sub RemoveChannel(ByVal name As String)
    Dim result As Object, Channel As SimplePipeServer = Nothing
    For Each result In col
      Channel = CType(result, Lanvevo.SimplePipeServer)
      If Not (Channel Is Nothing) Then
        If String.Compare(result.Name, name, True) = 0 Then
          ' Leaving straight after Remove avoids advancing an enumerator whose list has just
          ' changed, and it removes only the first match.
          col.Remove(result)
          result = Nothing
          Exit Sub
        End If
      End If
    Next
  End Sub

End Class
