' Maps a Boolean to an integer flag, where True gives 1 and False gives 0.
Option Strict Off
Option Explicit On

Imports System.Object
Imports Microsoft.Win32
Imports System.Xml.XPath

Module modTools
  Public Function MyBool(ByVal ABoolean As Boolean) As Integer
    If ABoolean = True Then
      MyBool = 1
    Else
      MyBool = 0
    End If
  End Function
End Module
