Friend Module Hidden

    ''' <summary>TZMap's first light, which Form1 reaches as a Friend.</summary>
    Public Function First_Light(ByVal map As TZMap) As Light.TZLight
        Return CType(GetType(TZMap).GetField("first_light", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(map), Light.TZLight)
    End Function

End Module

''' <summary>Form1 with its key events reachable, counting the closes it refuses.</summary>
Public Class KeyForm
    Inherits Form1

    Public Refused As Integer

    Public Sub New()
        AddHandler FormClosing, Sub(s, e) If e.Cancel Then Refused += 1
    End Sub

    Public Sub Keys_Down(ByVal keys() As Keys)
        For Each k As Keys In keys
            OnKeyDown(New KeyEventArgs(k))
        Next
    End Sub

    Public Sub Keys_Up(ByVal keys() As Keys)
        For Each k As Keys In keys
            OnKeyUp(New KeyEventArgs(k))
        Next
    End Sub

    Public Sub Type(ByVal text As String)
        For Each c As Char In text
            OnKeyPress(New KeyPressEventArgs(c))
        Next
    End Sub
End Class

''' <summary>The program as its user runs it: Form1 shown by Application.Run on its own thread,
''' its Load handler running the render loop, keys pressed in its window.</summary>
Friend NotInheritable Class Session
    Implements IDisposable

    Public Form As KeyForm
    Private ReadOnly mThread As Threading.Thread

    Public Sub New()
        mThread = New Threading.Thread(Sub()
                                           Form = New KeyForm
                                           Application.Run(Form)
                                       End Sub)
        mThread.Start()
        Do Until Form IsNot Nothing AndAlso Form.IsHandleCreated
            Threading.Thread.Sleep(10)
        Loop
        ' Answered only from the loop's Application.DoEvents, once Render3D has started.
        Read(Function() True)
    End Sub

    ''' <summary>Runs on the form's thread, between two frames. (Mono's Invoke would run it on
    ''' this thread: its InvokeRequired is False here.)</summary>
    Public Function Read(Of T)(ByVal f As Func(Of T)) As T
        Return CType(Form.EndInvoke(Form.BeginInvoke(f)), T)
    End Function

    Public Sub Run(ByVal action As Action)
        Form.EndInvoke(Form.BeginInvoke(action))
    End Sub

    Public Function Field(ByVal name As String) As Object
        Return Read(Function() GetType(Form1).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form))
    End Function

    Public ReadOnly Property Camera As Scene.TZCamera
        Get
            Return CType(Field("Cam"), Scene.TZCamera)
        End Get
    End Property

    Public ReadOnly Property Position As Vector3
        Get
            Dim cam As Scene.TZCamera = Camera
            Return Read(Function() cam.Position)
        End Get
    End Property

    ''' <summary>Holds the keys for some frames and gives the camera's movement per second.</summary>
    Public Function Hold(ByVal seconds As Double, ByVal ParamArray keys() As Keys) As Vector3
        Dim before As Vector3 = Position
        Run(Sub() Form.Keys_Down(keys))
        Dim clock As Stopwatch = Stopwatch.StartNew
        Threading.Thread.Sleep(CInt(seconds * 1000))
        Run(Sub() Form.Keys_Up(keys))
        Dim held As Double = clock.Elapsed.TotalSeconds
        Threading.Thread.Sleep(50)
        Dim after As Vector3 = Position
        Return New Vector3(CSng((after.X - before.X) / held), CSng((after.Y - before.Y) / held), CSng((after.Z - before.Z) / held))
    End Function

    Public Sub Tap(ByVal ParamArray keys() As Keys)
        Hold(0.05, keys)
    End Sub

    ''' <summary>Waits for the program to end by itself.</summary>
    Public Function Ended() As Boolean
        Return mThread.Join(10000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mThread.IsAlive Then Form.BeginInvoke(Sub() Form.Keys_Down({Keys.Escape}))
        Ended()
    End Sub
End Class
