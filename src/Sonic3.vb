' Wraps the game's sound output: numbered DirectSound secondary buffers hold short effects, and a
' single AudioVideoPlayback Audio object plays one music file that restarts itself when it ends. A
' constructor must run first, because it creates the device and sizes the slot array that every
' wave method indexes and SetWaveVolume walks. Volumes are kept as clamped percentages in WaveVol
' and MusicVol and converted on each load or change. Silence stops every channel at once.
Imports Microsoft.DirectX.DirectSound
Imports System.Runtime.InteropServices
Imports Microsoft.DirectX.AudioVideoPlayback
Public Class Sonic3
  Private Declare Function PlaySound Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As String, _
    ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer
  Public Const SND_APPLICATION As Integer = &H80
  Public Const SND_ALIAS As Integer = &H10000
  Public Const SND_ALIAS_ID As Integer = &H110000
  Public Const SND_ASYNC As Integer = &H1
  Public Const SND_FILENAME As Integer = &H20000
  Public Const SND_LOOP As Integer = &H8
  Public Const SND_MEMORY As Integer = &H4
  Public Const SND_NODEFAULT As Integer = &H2
  Public Const SND_NOSTOP As Integer = &H10
  Public Const SND_NOWAIT As Integer = &H2000
  Public Const SND_PURGE As Integer = &H40
  Public Const SND_RESOURCE As Integer = &H40004
  Public Const SND_SYNC As Integer = &H0

  ''' <summary>
  ''' Prevent blocks new music from loading; Mfn holds the last file PlayMusic loaded.
  ''' </summary>
  Public Prevent As Boolean, MusicVol As Integer, WaveVol As Integer, Mfn As String = String.Empty
  Private WithEvents Bbx As Audio
  Private DS As Device, Trx() As SecondaryBuffer
  Public Sub PlayWave(ByVal Filename As String, ByVal Trxnum As Integer, 
                      ByVal PlayBool As Boolean)
    ' This loads the file into a new buffer that replaces whatever was in the slot, which is
    ' released first, and gives it the wave volume. Trxnum must be within Trx.
    If Trx(Trxnum) IsNot Nothing Then Trx(Trxnum).Dispose()
    Trx(Trxnum) = New SecondaryBuffer(Filename, DS)
    ' Maps 0 to 100 percent onto -10000 to 0 in DirectSound's hundredths of a decibel, so 80
    ' percent gives -2000.
    Trx(Trxnum).Volume = (WaveVol - 100) * 100
    If PlayBool = True Then Trx(Trxnum).Play(0, BufferPlayFlags.Default)
  End Sub
  Public Sub PlayWave(ByVal Trxnum As Integer, ByVal PlayBool As Boolean)
    ' Replays an already loaded slot from its start; any failure, such as an empty slot or an
    ' index outside Trx, is swallowed and the call does nothing.
    Try
      If PlayBool = True Then
        Trx(Trxnum).SetCurrentPosition(0)
        Trx(Trxnum).Play(0, BufferPlayFlags.Default)
      End If
    Catch ex As Exception
    End Try
  End Sub
  Public Sub PlayWaveLoop(ByVal Filename As String, ByVal Trxnum As Integer, _
                          ByVal PlayBool As Boolean)
    If Trx(Trxnum) IsNot Nothing Then Trx(Trxnum).Dispose()
    Trx(Trxnum) = New SecondaryBuffer(Filename, DS)
    Trx(Trxnum).Volume = (WaveVol - 100) * 100
    If PlayBool = True Then Trx(Trxnum).Play(0, BufferPlayFlags.Looping)
  End Sub
  Public Sub PlayWaveLoop(ByVal trxnum As Integer, ByVal PlayBool As Boolean)
    ' Resumes the slot looping from its current position without rewinding; unlike the
    ' two-argument PlayWave it has no Try, so an empty slot raises an exception.
    If PlayBool = True Then Trx(trxnum).Play(0, BufferPlayFlags.Looping)
  End Sub
  Public Sub StopWave(ByVal Trxnum As Integer)
    Trx(Trxnum).Stop()
  End Sub
  Public Function PlayMusic(ByVal Filename As String) As Double
    ' Stopping first yields the position reached, which becomes this function's result; it stays 0
    ' when nothing was playing. When Prevent is set, the music stays stopped and nothing new
    ' loads.
    PlayMusic = StopMusic()
    If Prevent = True Then Exit Function
    If Bbx Is Nothing Then
      ' The True argument starts playback on load, so no Play call follows.
      Bbx = Audio.FromFile(Filename, True)
      Me.SetMusicVolume(MusicVol)
    Else
      ' A later track reuses the same Audio object, which keeps its Ending handler attached.
      If Bbx.Playing = False Then Bbx.Open(Filename, True)
    End If
    Mfn = Filename
  End Function
  Public Function PlayMusic(ByVal Filename As String, ByVal StartAt As Double) As Double
    PlayMusic = StopMusic()
    If Prevent = True Then Exit Function
    If Bbx Is Nothing Then
      Bbx = Audio.FromFile(Filename, False)
      Me.SetMusicVolume(MusicVol)
      ' Seeking before Play lets a caller resume a track at a position that StopMusic returned
      ' earlier.
      Bbx.CurrentPosition = StartAt
      Bbx.Play()
    Else
      If Bbx.Playing = False Then
        Bbx.Open(Filename, False)
        Bbx.CurrentPosition = StartAt
        Bbx.Play()
      End If
    End If
    Mfn = Filename
  End Function
  Public Function StopMusic() As Double
    If Bbx IsNot Nothing AndAlso Bbx.Stopped = False Then
      StopMusic = Bbx.CurrentPosition : Bbx.Stop()
    End If
  End Function
  Public Sub SetWaveVolume(ByVal Percent As Integer)
    Dim I As Integer, J As Integer
    If Percent > 100 Then WaveVol = 100 Else If Percent < 0 Then WaveVol = 0 _
    Else WaveVol = Percent
    ' Same percent-to-hundredths-of-a-decibel mapping as in PlayWave, applied to every loaded
    ' slot.
    J = (WaveVol - 100) * 100
    For I = 0 To Trx.GetUpperBound(0)
      If Trx(I) IsNot Nothing Then Trx(I).Volume = J
    Next
  End Sub
  Public Function SetMusicVolume(ByVal Percent As Integer) As Boolean
    Try
      If Percent > 100 Then MusicVol = 100 Else If Percent < 0 Then MusicVol = 0 _
      Else MusicVol = Percent
      ' Maps percent onto -1000 to 0 for the Audio object, so 80 percent gives -200; before any
      ' music loads, only MusicVol is stored.
      Dim I As Integer = (MusicVol - 100) * 10
      If Bbx IsNot Nothing Then Bbx.Volume = I
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function
  Public Sub Silence()
    Dim S As String = String.Empty
    Dim I As Integer
    ' Stops any sound started through winmm's PlaySound, in addition to the DirectSound slots and
    ' the music.
    PlaySound(S, 0, SND_PURGE)
    For I = 0 To Trx.GetUpperBound(0)
      If Trx(I) IsNot Nothing Then StopWave(I)
    Next
    StopMusic()
  End Sub
  Public Sub New(ByVal NumTraxEx As Integer, ByVal WindowHandle As IntPtr)
    DS = New Device
    DS.SetCooperativeLevel(WindowHandle, CooperativeLevel.Priority)
    ' ReDim takes an upper bound, so NumTraxEx 4 yields five empty slots, 0 through 4.
    ReDim Trx(NumTraxEx)
    ' These calls run after ReDim because SetWaveVolume loops over Trx.
    SetWaveVolume(80) : SetMusicVolume(80)
  End Sub
  Public Sub New(ByVal WindowHandle As IntPtr, ByVal TrackNameList() As String)
    DS = New Device
    DS.SetCooperativeLevel(WindowHandle, CooperativeLevel.Normal)
    Dim I As Integer
    ReDim Trx(TrackNameList.GetUpperBound(0))
    For I = 0 To Trx.GetUpperBound(0)
      Trx(I) = New SecondaryBuffer(TrackNameList(I), DS)
    Next
    SetWaveVolume(80) : SetMusicVolume(80)
  End Sub
  Private Sub Bbx_Ending(ByVal sender As Object, ByVal e As System.EventArgs) _
  Handles Bbx.Ending
    ' Rewinding and replaying on Ending loops the music until StopMusic or Silence stops it.
    Bbx.CurrentPosition = 0
    Bbx.Play()
  End Sub
  Private Sub Bbx_Pausing(ByVal sender As Object, ByVal e As System.EventArgs) _
  Handles Bbx.Pausing

  End Sub
  Private Sub Bbx_Starting(ByVal sender As Object, ByVal e As System.EventArgs) _
  Handles Bbx.Starting

  End Sub
  Private Sub Bbx_Stopping(ByVal sender As Object, ByVal e As System.EventArgs) _
  Handles Bbx.Stopping

  End Sub
  Private Sub Bbx_Disposing(ByVal sender As Object, ByVal e As System.EventArgs) _
  Handles Bbx.Disposing

  End Sub
End Class
