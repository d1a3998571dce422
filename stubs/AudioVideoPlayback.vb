' Stand-in for Managed DirectX 9's AudioVideoPlayback: music that keeps its playing and stopped
' state as the calls set it, and plays no sound. Only the members the game calls are here.
Imports System.IO

Namespace Microsoft.DirectX.AudioVideoPlayback
  Public Class Audio
    Public Event Ending As EventHandler
    Public Event Pausing As EventHandler
    Public Event Starting As EventHandler
    Public Event Stopping As EventHandler
    Public Event Disposing As EventHandler
    Public CurrentPosition As Double
    Public Volume As Integer
    Private State As Boolean

    Public Shared Function FromFile(ByVal FileName As String, ByVal AutoRun As Boolean) As Audio
      FromFile = New Audio
      FromFile.Open(FileName, AutoRun)
    End Function
    Public Sub Open(ByVal FileName As String, ByVal AutoRun As Boolean)
      If Not File.Exists(FileName) Then Throw New FileNotFoundException("Music file not found.", FileName)
      State = False : CurrentPosition = 0
      If AutoRun Then Play()
    End Sub
    Public Sub Play()
      State = True
      RaiseEvent Starting(Me, EventArgs.Empty)
    End Sub
    Public Sub [Stop]()
      State = False
      RaiseEvent Stopping(Me, EventArgs.Empty)
    End Sub
    Public ReadOnly Property Playing As Boolean
      Get
        Return State
      End Get
    End Property
    Public ReadOnly Property Stopped As Boolean
      Get
        Return Not State
      End Get
    End Property
  End Class
End Namespace
