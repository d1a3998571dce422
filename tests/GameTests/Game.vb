Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives one Form1 through its own private members, as the program joins them.
''' </summary>
Public Class Game
  Implements IDisposable
  Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
  Public ReadOnly Form As New Form1

  Public Shared ReadOnly Dir As String = Application.StartupPath
  ''' <summary>The shipped maps 0 to 194, as LoadMap reads them, loaded once.</summary>
  Private Shared World As Array

  ''' <summary>A game past Form1_Load's loading: sounds, enemies, controls, a world of plain maps.</summary>
  Public Shared Function Loaded() As Game
    Dim G As New Game
    Dim Sounds(19) As String
    For I As Integer = 0 To 19 : Sounds(I) = Path.Combine(Dir, "files", "plug.wav") : Next
    G("Bbx") = New Sonic3(G.Form.Handle, Sounds)
    G("RNG") = New Random(0)
    G.Run("LoadDarksiders", Path.Combine(Dir, "dark.txt"))
    G.Run("LoadLightsiders", Path.Combine(Dir, "light.txt"))
    G.Run("LoadAntipersonnel", Path.Combine(Dir, "anti.txt"))
    G.Run("LoadControls")
    G.Run("LoadWorld", Path.Combine(Dir, "files", "globedat.txt"))
    If World Is Nothing Then
      For MI As Integer = 0 To 194 : G.Run("LoadMap", Path.Combine(Dir, "files", MI & ".qrl"), MI) : Next
      World = G("Map")
    End If
    G("Map") = World.Clone
    G.Run("Init") : G.Run("InitTextures")
    For Each B In {"MapBfr:7926", "SpriteBfr:1284", "TextBfr:18900", "TimerBfr:66", "UnderBfr:64800"}
      G(B.Split(":"c)(0)) = New Direct3D.VertexBuffer(GetType(Direct3D.CustomVertex.TransformedColoredTextured), CInt(B.Split(":"c)(1)),
        G("D9"), Direct3D.Usage.WriteOnly, Direct3D.CustomVertex.TransformedColoredTextured.Format, Direct3D.Pool.Managed)
    Next
    G("Self") = New Point(960, 1160)
    G("SelfLift") = CByte(255) : G("Resolute") = 1 : G("Controlling") = -1
    G("Dispmode") = Form1.DispModes.Regular
    G.Enter(0)
    Return G
  End Function

  ''' <summary>Writes a map file whose rows are given, padding each with floor to 120 cells and the map to 90 rows.</summary>
  Public Shared Function MapFile(ParamArray Rows() As String) As String
    Dim FN As String = Path.Combine(Dir, "test.qrl")
    Dim Lines As New List(Of String)
    For Y As Integer = 0 To 89
      Dim R As String = If(Y < Rows.Length, Rows(Y), "")
      Lines.Add(R & New String("0"c, 120 - CellCount(R)))
    Next
    File.WriteAllLines(FN, Lines, Text.Encoding.UTF8)
    Return FN
  End Function

  Private Shared Function CellCount(R As String) As Integer
    Dim N As Integer, I As Integer
    Do While I < R.Length
      If R(I) = "?"c OrElse R(I) = "!"c Then
        I = R.IndexOf("@"c, I) + 1
      ElseIf R(I) = "$"c OrElse R(I) = ChrW(21) OrElse R(I) = "³"c Then
        I += 2
      Else
        I += 1
      End If
      N += 1
    Loop
    Return N
  End Function

  ''' <summary>Makes map MI the current one, as a screen change into it does.</summary>
  Public Sub Enter(MI As Integer)
    Dim W(,) As Integer = Me("WorldMapIndex")
    W(0, 0) = MI
    Me("SGV") = New Point(0, 0)
    Run("MapApplyProperties")
  End Sub

  Public Function Cell(X As Integer, Y As Integer, Optional MI As Integer = -1) As String
    Dim M(,,) As String = Me("Map")
    Return M(X, Y, If(MI < 0, CInt(Me("MapID")), MI))
  End Function

  Default Public Property Item(Name As String) As Object
    Get
      Return GetType(Form1).GetField(Name, Flags).GetValue(Form)
    End Get
    Set(Value As Object)
      GetType(Form1).GetField(Name, Flags).SetValue(Form, Value)
    End Set
  End Property

  Public Function Run(Name As String, ParamArray Args() As Object) As Object
    Dim Found = GetType(Form1).GetMethods(Flags).Where(Function(M) M.Name = Name AndAlso M.GetParameters.Length = Args.Length)
    Try
      Return Found.First.Invoke(Form, Args)
    Catch Ex As TargetInvocationException
      Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Ex.InnerException).Throw() : Throw
    End Try
  End Function

  Public Sub KeyDown(K As Keys)
    Run("Form1_DirectionKeyDown", Form, New KeyEventArgs(K))
    Run("Form1_KeyDown", Form, New KeyEventArgs(K))
  End Sub

  Public Sub KeyUp(K As Keys)
    Run("Form1_KeyUp", Form, New KeyEventArgs(K))
  End Sub

  ''' <summary>A key pressed and released.</summary>
  Public Sub Press(K As Keys)
    KeyDown(K) : KeyUp(K)
  End Sub

  ''' <summary>
  ''' Runs Form1_Load on the shipped data. Each step runs once a frame until it returns True; after
  ''' the last one the loop is told to stop.
  ''' </summary>
  Public Shared Function Play(ParamArray Steps() As Func(Of Game, Boolean)) As Game
    Dim G As New Game, N As Integer, Failure As Exception = Nothing
    Dim T As New Timer With {.Interval = 1}
    AddHandler T.Tick, Sub()
                         Try
                           If Steps(N)(G) Then N += 1
                         Catch Ex As Exception
                           Failure = Ex
                         End Try
                         If Failure IsNot Nothing OrElse N = Steps.Length Then T.Stop() : G("Running") = False
                       End Sub
    ' An exception that ends Form1_Load ends the game loop: the test fails rather than waits.
    Dim Died As Threading.ThreadExceptionEventHandler = Sub(S, E)
                                                          Failure = E.Exception : G("Running") = False : G.Form.Close()
                                                        End Sub
    AddHandler Application.ThreadException, Died
    T.Start()
    Application.Run(G.Form)
    RemoveHandler Application.ThreadException, Died
    If Failure IsNot Nothing Then Throw New Exception("A step failed", Failure)
    Return G
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    Form.Dispose()
  End Sub
End Class
