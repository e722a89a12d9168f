' Stand-in for the Tzu engine (a Direct3D renderer with its own input, console and physics), which
' is not to be had. It holds only what src/ calls: the window, timing, a GDI+ backbuffer, the
' console and the keyboard and mouse input. See README.md.

Public Enum eAA
    None
    x4
End Enum

Public Enum eBits
    Bit32
End Enum

Public Enum eKeyboard
    Key_Esc = Keys.Escape
    Key_F12 = Keys.F12
    Key_PageUp = Keys.PageUp
    Key_PageDown = Keys.PageDown
    Key_Home = Keys.Home
    Key_End = Keys.End
    Key_Add = Keys.Add
    Key_Minus = Keys.Subtract
    Key_X = Keys.X
    Key_H = Keys.H
    Key_Z = Keys.Z
    Key_Q = Keys.Q
    Key_S = Keys.S
    Key_D = Keys.D
    Key_LeftShift = Keys.ShiftKey
    Key_LeftArrow = Keys.Left
    Key_RightArrow = Keys.Right
    Key_UpArrow = Keys.Up
    Key_DownArrow = Keys.Down
    Key_OEM_M2 = Keys.OemMinus
    Key_OEM_PERIOD = Keys.OemPeriod
End Enum

Public Module Tools

    ''' <summary>Colour from 0..1 channels.</summary>
    Public Function Get_Color(ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single) As Color
        Return Color.FromArgb(CInt(a * 255), CInt(r * 255), CInt(g * 255), CInt(b * 255))
    End Function

    Friend Function Dot(ByVal a As Vector3, ByVal b As Vector3) As Single
        Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
    End Function

    Friend Function Minus(ByVal a As Vector3, ByVal b As Vector3) As Vector3
        Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
    End Function

    ''' <summary>The item kept under name; Nothing when there is none.</summary>
    Friend Function Find(Of T)(ByVal items As Dictionary(Of String, T), ByVal name As String) As T
        Dim found As T = Nothing
        items.TryGetValue(name, found)
        Return found
    End Function

    ''' <summary>v at the given length; a zero vector stays zero.</summary>
    Friend Function Resize(ByVal v As Vector3, ByVal length As Single) As Vector3
        Dim l As Single = CSng(Math.Sqrt(Dot(v, v)))
        If l = 0 Then Return v
        Return New Vector3(v.X * length / l, v.Y * length / l, v.Z * length / l)
    End Function

End Module

Public Structure Vector2
    Public X, Y As Single

    Public Sub New(ByVal x As Single, ByVal y As Single)
        Me.X = x
        Me.Y = y
    End Sub
End Structure

''' <summary>Left-handed like Direct3D: X right, Y up, Z forward.</summary>
Public Structure Vector3
    Public X, Y, Z As Single

    Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub

    Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
        Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
    End Operator

    ''' <summary>Turns v about the Y axis by angles.Y degrees; a positive yaw turns to the right.</summary>
    Public Shared Function Rotate(ByVal v As Vector3, ByVal angles As Vector3) As Vector3
        Dim yaw As Double = angles.Y * Math.PI / 180
        Return New Vector3(CSng(v.X * Math.Cos(yaw) + v.Z * Math.Sin(yaw)), v.Y, CSng(v.Z * Math.Cos(yaw) - v.X * Math.Sin(yaw)))
    End Function
End Structure

Public Class TZEngine

    Public Shared ReadOnly GetInstance As New TZEngine

    Private mWindow As Control
    Private mBackBuffer As Bitmap
    Private ReadOnly mClock As Stopwatch = Stopwatch.StartNew
    Private mLastFrame, mFpsStart As Double
    Private mFrames, mScroll As Integer
    Private ReadOnly mLines As New List(Of String)
    Private mInputLine As String = ""
    ''' <summary>The bitmap that drawing goes to: the backbuffer or a render target.</summary>
    Friend Target As Bitmap
    ''' <summary>The camera that scenes draw with.</summary>
    Friend Camera As Scene.TZCamera

    Public Property Display_FPS As Boolean
    Public Property Display_Console As Boolean
    Public Property Console_MaxLine As Integer
    Public Property Thread_Max As Integer
    Public ReadOnly Property DoRender As Boolean
    Public ReadOnly Property DeltaTime As Single
    Public ReadOnly Property FramePerSecond As Integer
    Public ReadOnly Property Viewport_Width As Integer
    Public ReadOnly Property Viewport_Height As Integer

    Public Sub Init(ByVal handle As IntPtr, ByVal fullScreen As Boolean, ByVal aa As eAA)
        Dim client As Size = Control.FromHandle(handle).ClientSize
        Init_Reset(handle, Not fullScreen, client.Width, client.Height, True, eBits.Bit32, aa)
        TZInput.GetInstance.Hook(mWindow)
        ' The caller's Load handler never returns, and Mono maps a window only after Load: map it here.
        Dim xplat As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI")
        If xplat IsNot Nothing Then xplat.GetMethod("SetVisible", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, New Object() {handle, True, True})
        mWindow.FindForm.Activate()
        mWindow.Focus()
        mLastFrame = mClock.Elapsed.TotalSeconds
        _DoRender = True
    End Sub

    Public Sub Init_Reset(ByVal handle As IntPtr, ByVal windowed As Boolean, ByVal width As Integer, ByVal height As Integer, ByVal vsync As Boolean, ByVal bits As eBits, ByVal aa As eAA)
        mWindow = Control.FromHandle(handle)
        mWindow.ClientSize = New Size(width, height)
        _Viewport_Width = width
        _Viewport_Height = height
        If mBackBuffer IsNot Nothing Then mBackBuffer.Dispose()
        mBackBuffer = New Bitmap(width, height)
        Target = mBackBuffer
    End Sub

    ''' <summary>False once the backbuffer is released.</summary>
    Public ReadOnly Property TestCooperativeLevel As Boolean
        Get
            Return mBackBuffer IsNot Nothing
        End Get
    End Property

    ''' <summary>Loading is synchronous here, so it is done when this is called.</summary>
    Public Sub WaitLoad()
    End Sub

    Public Sub Add_MediaPath(ByVal path As String)
        Write_Line("media path " & path)
    End Sub

    Public Sub Camera_Update(ByVal cam As Scene.TZCamera, ByVal update As Boolean)
        Camera = cam
    End Sub

    Public Sub Render_Begin()
        Target = mBackBuffer
    End Sub

    Public Sub Render_Clear(ByVal color As Color)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Target)
            g.Clear(color)
        End Using
    End Sub

    ''' <summary>Draws the overlay, shows the backbuffer, waits for the next 1/60 s and moves the input on.</summary>
    Public Sub Render_End()
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(mBackBuffer)
            If Display_FPS Then g.DrawString(FramePerSecond & " FPS", Control.DefaultFont, Brushes.Yellow, 2, 2)
            If Display_Console Then
                Dim shown As New List(Of String)(mLines)
                shown.Add("> " & mInputLine)
                Dim first As Integer = Math.Max(0, shown.Count - Console_MaxLine - mScroll)
                For i As Integer = first To Math.Min(shown.Count, first + Console_MaxLine) - 1
                    g.DrawString(shown(i), Control.DefaultFont, Brushes.White, 2, 18 * (i - first + 1))
                Next
            End If
        End Using
        Using g As System.Drawing.Graphics = mWindow.CreateGraphics
            g.DrawImageUnscaled(mBackBuffer, 0, 0)
        End Using
        Dim wait As Double = mLastFrame + 1 / 60 - mClock.Elapsed.TotalSeconds
        If wait > 0 Then Threading.Thread.Sleep(CInt(wait * 1000))
        Dim now As Double = mClock.Elapsed.TotalSeconds
        _DeltaTime = CSng(now - mLastFrame)
        mLastFrame = now
        mFrames += 1
        If now - mFpsStart >= 1 Then
            _FramePerSecond = CInt(mFrames / (now - mFpsStart))
            mFrames = 0
            mFpsStart = now
        End If
        TZInput.GetInstance.Next_Frame()
    End Sub

    Public Sub Quit()
        _DoRender = False
    End Sub

    Public Sub Dispose()
        mBackBuffer.Dispose()
        mBackBuffer = Nothing
        Target = Nothing
    End Sub

    Friend Sub Write_Line(ByVal text As String)
        mLines.Add(text)
    End Sub

    ''' <summary>Lines scrolled back from the newest, kept within the lines there are.</summary>
    Public Property Console_ScrollLine As Integer
        Get
            Return mScroll
        End Get
        Set(ByVal value As Integer)
            mScroll = Math.Max(0, Math.Min(value, mLines.Count + 1 - Console_MaxLine))
        End Set
    End Property

    ''' <summary>Typed characters for the input line: Backspace removes one, Enter moves the line into the console.</summary>
    Public WriteOnly Property Console_Write As String
        Set(ByVal value As String)
            For Each c As Char In value
                If c = vbBack Then
                    If mInputLine.Length > 0 Then mInputLine = mInputLine.Remove(mInputLine.Length - 1)
                ElseIf c = vbCr Then
                    Write_Line(mInputLine)
                    mInputLine = ""
                ElseIf Not Char.IsControl(c) Then
                    mInputLine &= c
                End If
            Next
        End Set
    End Property

    Public Sub Console_Normal()
        Display_Console = False
        mScroll = 0
    End Sub

End Class

''' <summary>Keyboard and mouse of the engine's window, moved on once a frame by Render_End.</summary>
Public Class TZInput

    Public Shared ReadOnly GetInstance As New TZInput

    Private ReadOnly mHeld As New HashSet(Of Keys)
    Private ReadOnly mWentDown As New HashSet(Of Keys)
    Private mTyped As String = ""
    Private mCursor As Point

    Friend Sub Hook(ByVal window As Control)
        mHeld.Clear()
        Next_Frame()
        mCursor = Cursor.Position
        ' Arrow keys would otherwise move the focus instead of reaching KeyDown.
        AddHandler window.PreviewKeyDown, Sub(s, e) e.IsInputKey = True
        AddHandler window.KeyDown, Sub(s, e) If mHeld.Add(e.KeyCode) Then mWentDown.Add(e.KeyCode)
        AddHandler window.KeyUp, Sub(s, e) mHeld.Remove(e.KeyCode)
        AddHandler window.KeyPress, Sub(s, e) mTyped &= e.KeyChar
    End Sub

    Friend Sub Next_Frame()
        mWentDown.Clear()
        mTyped = ""
    End Sub

    ''' <summary>Held now.</summary>
    Public Function Key(ByVal k As eKeyboard) As Boolean
        Return mHeld.Contains(CType(k, Keys))
    End Function

    ''' <summary>Went down since the last frame.</summary>
    Public Function Key_Pressed(ByVal k As eKeyboard) As Boolean
        Return mWentDown.Contains(CType(k, Keys))
    End Function

    ''' <summary>The characters typed since the last frame.</summary>
    Public Function Key_Pressed() As String
        Return mTyped
    End Function

    ''' <summary>Cursor movement since the last call (X, Y; no wheel).</summary>
    Public Function Get_MouseState() As Vector3
        Dim now As Point = Cursor.Position
        Dim moved As New Vector3(now.X - mCursor.X, now.Y - mCursor.Y, 0)
        mCursor = now
        Return moved
    End Function

End Class
