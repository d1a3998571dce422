' Stand-in for Managed DirectX 9's Direct3D: a plain device that keeps the game's vertex data and
' draws nothing. Only the members the game calls are here.
Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms

Namespace Microsoft.DirectX
  Public Structure Matrix
  End Structure
End Namespace

Namespace Microsoft.DirectX.Direct3D
  Public Enum DeviceType
    Hardware = 1
  End Enum
  Public Enum CreateFlags
    SoftwareVertexProcessing = 32
  End Enum
  Public Enum SwapEffect
    Discard = 1
  End Enum
  Public Enum Pool
    Managed = 1
  End Enum
  Public Enum Usage
    [None] = 0
    [WriteOnly] = 8
  End Enum
  Public Enum Format
    Unknown = 0
  End Enum
  Public Enum Filter
    [None] = 1
  End Enum
  Public Enum LockFlags
    [None] = 0
  End Enum
  Public Enum ClearFlags
    Target = 1
  End Enum
  Public Enum PrimitiveType
    TriangleList = 4
  End Enum
  Public Enum Cull
    CounterClockwise = 3
  End Enum
  Public Enum Blend
    SourceAlpha = 5
    InvSourceAlpha = 6
  End Enum
  <Flags()> Public Enum VertexFormats
    Transformed = 4
    Diffuse = 64
    Texture1 = 256
  End Enum

  Public Class PresentParameters
    Public SwapEffect As SwapEffect
    Public DeviceWindow As Control
    Public Windowed As Boolean
  End Class

  Public Class RenderStates
    Public CullMode As Cull
    Public AlphaBlendEnable As Boolean
    Public SourceBlend As Blend
    Public DestinationBlend As Blend
  End Class

  Public Class Device
    Implements IDisposable
    Public ReadOnly RenderState As New RenderStates
    Public VertexFormat As VertexFormats
    Private ReadOnly Frame As Stopwatch = Stopwatch.StartNew()
    ''' <summary>
    ''' The constructor opens no adapter and checks none of its arguments, so it cannot fail as the
    ''' Managed DirectX constructor does when no suitable device can be made.
    ''' </summary>
    Public Sub New(ByVal Adapter As Integer, ByVal Type As DeviceType, ByVal RenderWindow As Control, _
      ByVal Flags As CreateFlags, ByVal Parameters As PresentParameters)
    End Sub
    Public Sub Clear(ByVal Flags As ClearFlags, ByVal Colour As System.Drawing.Color, ByVal Z As Single, ByVal Stencil As Integer)
    End Sub
    Public Sub BeginScene()
    End Sub
    Public Sub EndScene()
    End Sub
    Public Sub SetTexture(ByVal Stage As Integer, ByVal Tex As Texture)
    End Sub
    Public Sub SetStreamSource(ByVal Stream As Integer, ByVal Source As VertexBuffer, ByVal Offset As Integer)
    End Sub
    Public Sub DrawPrimitives(ByVal Type As PrimitiveType, ByVal StartVertex As Integer, ByVal Count As Integer)
    End Sub
    ' Draws nothing; waits out the rest of a 1/60 s frame, as presenting at the screen's refresh does.
    Public Sub Present()
      Dim Left As Long = 1000 \ 60 - Frame.ElapsedMilliseconds
      If Left > 0 Then Threading.Thread.Sleep(CInt(Left))
      Frame.Restart()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  Public Class VertexBuffer
    Implements IDisposable
    Private ReadOnly Data As Array
    Public Sub New(ByVal VertexType As Type, ByVal Count As Integer, ByVal Dev As Device, _
      ByVal Use As Usage, ByVal Fmt As VertexFormats, ByVal Where As Pool)
      Data = Array.CreateInstance(VertexType, Count)
    End Sub
    ' The buffer's own array: what is written into it stays, and writing past its end fails.
    Public Function Lock(ByVal Offset As Integer, ByVal Flags As LockFlags) As Array
      Return Data
    End Function
    Public Sub Unlock()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  Public Class Texture
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  Public Class TextureLoader
    ''' <summary>
    ''' Only the file's existence is checked: the size, format, filters and colour key are ignored
    ''' and the texture holds no image, whereas the library loads the picture with those settings.
    ''' </summary>
    Public Shared Function FromFile(ByVal Dev As Device, ByVal File As String, ByVal Width As Integer, _
      ByVal Height As Integer, ByVal MipLevels As Integer, ByVal Use As Usage, ByVal Fmt As Format, _
      ByVal Where As Pool, ByVal TextureFilter As Filter, ByVal MipFilter As Filter, ByVal ColorKey As Integer) As Texture
      If Not IO.File.Exists(File) Then Throw New FileNotFoundException("Texture file not found.", File)
      Return New Texture
    End Function
  End Class

  Public Class CustomVertex
    Public Structure TransformedColoredTextured
      Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Diffuse Or VertexFormats.Texture1
      Public X, Y, Z, Rhw As Single
      Public Color As Integer
      Public Tu, Tv As Single
      Public Sub New(ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal Rhw As Single, _
        ByVal Color As Integer, ByVal Tu As Single, ByVal Tv As Single)
        Me.X = X : Me.Y = Y : Me.Z = Z : Me.Rhw = Rhw
        Me.Color = Color : Me.Tu = Tu : Me.Tv = Tv
      End Sub
    End Structure
  End Class
End Namespace
