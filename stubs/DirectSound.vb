' Stand-in for Managed DirectX 9's DirectSound: a device and buffers that keep their state and
' play no sound. Only the members the game calls are here.
Imports System.IO

Namespace Microsoft.DirectX.DirectSound
  Public Enum CooperativeLevel
    Normal = 1
    Priority = 2
  End Enum
  Public Enum BufferPlayFlags
    [Default] = 0
    Looping = 1
  End Enum

  Public Class Device
    Public Sub SetCooperativeLevel(ByVal Owner As IntPtr, ByVal Level As CooperativeLevel)
    End Sub
  End Class

  Public Class SecondaryBuffer
    Public Volume As Integer
    Public Sub New(ByVal FileName As String, ByVal Dev As Device)
      If Not File.Exists(FileName) Then Throw New FileNotFoundException("Sound file not found.", FileName)
    End Sub
    Public Sub Play(ByVal Priority As Integer, ByVal Flags As BufferPlayFlags)
    End Sub
    Public Sub [Stop]()
    End Sub
    Public Sub SetCurrentPosition(ByVal Position As Integer)
    End Sub
    Public Sub Dispose()
    End Sub
  End Class
End Namespace
