''' <summary>The program's jobs, run in Form1 under the engine stand-in, keys pressed in its window.</summary>
Public Class Form1Tests

    ' 10000 * DeltaTime a frame, moved in five physics steps of 1/30 s: 10000 * 5 / 30 a second.
    Private Const Walk As Single = 10000 * 5 / 30

    Private Shared Function Dot(ByVal a As Vector3, ByVal b As Vector3) As Single
        Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
    End Function

    ''' <summary>
    ''' Horizontal right of a look, matching the scene's right vector but not normalised: look (0,
    ''' 0, 1) gives (1, 0, 0). Its Y is always 0, and a tilted look shortens it by the cosine of the
    ''' pitch, so dot products taken with it come out that much smaller than the sideways distance.
    ''' </summary>
    Private Shared Function Right_Of(ByVal look As Vector3) As Vector3
        Return New Vector3(look.Z, 0, -look.X)
    End Function

    ''' <summary>
    ''' Degrees turned from +Z towards +X, the same Atan2(X, Z) convention that TZCamera.Rotate
    ''' uses, so a positive difference is a turn to the right: look (1, 0, 1) gives 45.
    ''' </summary>
    Private Shared Function Yaw(ByVal look As Vector3) As Double
        Return Math.Atan2(look.X, look.Z) * 180 / Math.PI
    End Function

    <Fact>
    Public Sub Start_stands_the_camera_at_the_spawn_and_draws_the_map_through_the_render_texture()
        Using s As New Session
            ' The spawn stands at the origin, raised 5 on Y.
            Assert.Equal(New Vector3(0, 5, 0), s.Position)
            ' Render_End recomputes FramePerSecond only once a full second has passed since the
            ' last count, so the test waits just over one second. The range is built around the 60
            ' frames a second that Render_End's sleep allows.
            Threading.Thread.Sleep(1100)
            Assert.InRange(TZEngine.GetInstance.FramePerSecond, 30, 70)
            Dim shot As New Bitmap(s.Form.ClientSize.Width, s.Form.ClientSize.Height)
            Using g As Graphics = Graphics.FromImage(shot)
                ' The copy is taken from the screen, so it sees only what the window actually
                ' shows there.
                g.CopyFromScreen(s.Read(Function() s.Form.PointToScreen(Point.Empty)), Point.Empty, shot.Size)
            End Using
            ' The sun's orange (255, 160, 64) on the names of the meshes it reaches.
            Dim orange As Integer = 0
            For x As Integer = 0 To shot.Width - 1
                For y As Integer = 0 To shot.Height - 1
                    Dim c As Color = shot.GetPixel(x, y)
                    ' (255, 160, 64) passes: R > 120, G lies between 114.75 and 204, and B < 102.
                    ' DimGray (105, 105, 105), used for meshes no light reaches, fails on R.
                    If c.R > 120 AndAlso c.G > c.R * 0.45 AndAlso c.G < c.R * 0.8 AndAlso c.B < c.R * 0.4 Then orange += 1
                Next
            Next
            Assert.True(orange > 20, orange & " orange pixels")
        End Using
    End Sub

    <Fact>
    Public Sub Z_and_S_move_along_the_look_in_five_fixed_steps_a_frame_Q_and_D_strafe_on_the_ground()
        Using s As New Session
            Dim look As Vector3 = s.Camera.Look
            ' The movement Hold reports for Z, projected on the look, must be within 12% of Walk.
            ' S must give the same amount in the opposite direction.
            Assert.InRange(Dot(s.Hold(0.6, Keys.Z), look), Walk * 0.88, Walk * 1.12)
            Assert.InRange(Dot(s.Hold(0.6, Keys.S), look), -Walk * 1.12, -Walk * 0.88)
            ' The mouse tilts the look upwards; strafing still keeps to the ground.
            Cursor.Position = Cursor.Position + New Size(0, 30)
            Threading.Thread.Sleep(100)
            look = s.Camera.Look
            Assert.NotEqual(0, look.Y)
            Dim strafe As Vector3 = s.Hold(0.3, Keys.D)
            ' Strafing adds nothing on Y even with the look tilted, so the comparison is exact.
            Assert.Equal(0, strafe.Y)
            Assert.True(Dot(strafe, Right_Of(look)) > Walk * 0.8)
            Assert.True(Dot(s.Hold(0.3, Keys.Q), Right_Of(look)) < -Walk * 0.8)
        End Using
    End Sub

    <Fact>
    Public Sub Shift_runs_forward_and_sideways_but_not_backward_and_OEM_keys_change_the_speed()
        Using s As New Session
            Dim look As Vector3 = s.Camera.Look
            ' Shift scales forward movement by 2.5 and sideways movement by 2, while backward
            ' movement stays at Walk.
            Assert.InRange(Dot(s.Hold(0.6, Keys.ShiftKey, Keys.Z), look), Walk * 2.5 * 0.88, Walk * 2.5 * 1.12)
            Assert.InRange(Dot(s.Hold(0.6, Keys.ShiftKey, Keys.D), Right_Of(look)), Walk * 2 * 0.88, Walk * 2 * 1.12)
            Assert.InRange(Dot(s.Hold(0.6, Keys.ShiftKey, Keys.S), look), -Walk * 1.12, -Walk * 0.88)
            ' OEM minus must bring speed_camDef below 10000, and OEM period must raise it again
            ' from there.
            s.Hold(0.3, Keys.OemMinus)
            Dim slower As Integer = CInt(s.Field("speed_camDef"))
            Assert.True(slower < 10000)
            s.Hold(0.3, Keys.OemPeriod)
            Assert.True(CInt(s.Field("speed_camDef")) > slower)
        End Using
    End Sub

    <Fact>
    Public Sub Arrows_and_the_mouse_turn_the_camera()
        Using s As New Session
            Dim before As Double = Yaw(s.Camera.Look)
            ' One degree a second.
            s.Hold(1, Keys.Right)
            ' Arrow keys turn the camera at one degree a second, so a one-second hold gives 1 ±
            ' 0.3 degrees. Left then brings the yaw back to about where it started.
            Assert.InRange(Yaw(s.Camera.Look) - before, 0.7, 1.3)
            s.Hold(1, Keys.Left)
            Assert.InRange(Yaw(s.Camera.Look) - before, -0.3, 0.3)
            s.Hold(1, Keys.Up)
            Assert.True(s.Camera.Look.Y > 0.01)
            ' One degree a pixel.
            before = Yaw(s.Camera.Look)
            Cursor.Position = Cursor.Position + New Size(10, 0)
            Threading.Thread.Sleep(100)
            ' A turn per pixel does not depend on how long a frame takes, so its tolerance is far
            ' tighter than the one for the arrows.
            Assert.InRange(Yaw(s.Camera.Look) - before, 9.9, 10.1)
        End Using
    End Sub

    <Fact>
    Public Sub The_first_light_follows_the_camera_at_range_20_and_the_keypad_changes_every_range_never_below_0()
        Using s As New Session
            Dim lamp As Light.TZLight = First_Light(CType(s.Field("NMap"), TZMap))
            ' Lights are kept in creation order, so the last index is the light created last.
            Dim sun As Light.TZLight = Light.TZLightManager.GetInstance.GetLight(Light.TZLightManager.GetInstance.Light_Count - 1)
            Assert.Equal(20, lamp.Range)
            s.Hold(0.2, Keys.Z)
            Dim cam As Scene.TZCamera = s.Camera
            ' The camera starts at Z 0, so a nonzero Z shows it has moved and that the lamp moved
            ' with it.
            Assert.True(s.Read(Function() lamp.Position.Equals(cam.Position) AndAlso cam.Position.Z <> 0))
            ' The test expects minus to lower every range by 1 and keep it at 0 or above: the lamp
            ' goes from 0.5 to 0 rather than -0.5, and the sun from 400 to 399. Plus then gives 1
            ' and 400.
            s.Run(Sub() lamp.Range = 0.5F)
            s.Tap(Keys.Subtract)
            Assert.Equal(0, lamp.Range)
            Assert.Equal(399, sun.Range)
            s.Tap(Keys.Add)
            Assert.Equal(1, lamp.Range)
            Assert.Equal(400, sun.Range)
        End Using
    End Sub

    <Fact>
    Public Sub F12_console_takes_typed_keys_and_scroll_keys_while_movement_is_ignored()
        ' The engine is one shared instance, so console state is checked at the start of each
        ' session.
        Dim engine As TZEngine = TZEngine.GetInstance
        Using s As New Session
            Assert.False(engine.Display_Console)
            s.Tap(Keys.F12)
            Assert.True(engine.Display_Console)
            ' While the console is open, Z must not move the camera at all.
            Assert.Equal(New Vector3(0, 0, 0), s.Hold(0.2, Keys.Z))
            s.Hold(0.1, Keys.PageUp)
            Assert.True(engine.Console_ScrollLine > 0)
            s.Hold(0.3, Keys.PageDown)
            ' The Console_ScrollLine setter never lets the value go below 0, so holding PageDown
            ' longer than PageUp ends at exactly 0.
            Assert.Equal(0, engine.Console_ScrollLine)
            ' A typed line joins the console: there is one more line to scroll back over.
            Dim top As Integer = s.Read(Function()
                                            ' Setting a value too large is clamped to mLines.Count
                                            ' + 1 - Console_MaxLine, so reading it back gives the
                                            ' furthest back the console can scroll.
                                            engine.Console_ScrollLine = Integer.MaxValue
                                            Return engine.Console_ScrollLine
                                        End Function)
            s.Run(Sub() s.Form.Type("ok" & vbCr))
            Threading.Thread.Sleep(50)
            ' A carriage return moves the typed line into the console's lines, so that furthest
            ' scroll grows by exactly one.
            Assert.Equal(top + 1, s.Read(Function()
                                             engine.Console_ScrollLine = Integer.MaxValue
                                             Return engine.Console_ScrollLine
                                         End Function))
            s.Tap(Keys.Home)
            ' Lines of 18 pixels fill the viewport, one line kept free.
            Assert.InRange(engine.Console_MaxLine * 18, engine.Viewport_Height - 36, engine.Viewport_Height - 9)
            s.Tap(Keys.End)
            Assert.Equal(8, engine.Console_MaxLine)
            s.Tap(Keys.F12)
            Assert.False(engine.Display_Console)
        End Using
    End Sub

    <Fact>
    Public Sub H_turns_the_glow_pass_off_and_on()
        Using s As New Session
            s.Tap(Keys.H)
            Assert.False(CBool(s.Field("glow_enable")))
            ' Two taps of H must bring glow_enable back to true.
            s.Tap(Keys.H)
            Assert.True(CBool(s.Field("glow_enable")))
        End Using
    End Sub

    <Fact>
    Public Sub X_switches_to_a_borderless_1024x768_screen_and_back()
        Using s As New Session
            s.Tap(Keys.X)
            Assert.Equal(FormBorderStyle.None, s.Read(Function() s.Form.FormBorderStyle))
            Assert.Equal(1024, TZEngine.GetInstance.Viewport_Width)
            Assert.Equal(New Size(1024, 768), s.Read(Function() s.Form.ClientSize))
            s.Tap(Keys.X)
            Assert.Equal(FormBorderStyle.FixedSingle, s.Read(Function() s.Form.FormBorderStyle))
        End Using
    End Sub

    <Fact>
    Public Sub Esc_ends_the_loop_releases_the_engine_and_exits()
        Using s As New Session
            ' BeginInvoke queues the key on the form's thread.
            s.Form.BeginInvoke(Sub() s.Form.Keys_Down({Keys.Escape}))
            Assert.True(s.Ended())
            ' The loop has ended (DoRender is false) and the engine has released its backbuffer,
            ' which makes TestCooperativeLevel false.
            Assert.False(TZEngine.GetInstance.DoRender)
            Assert.False(TZEngine.GetInstance.TestCooperativeLevel)
            Assert.True(s.Form.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub Closing_is_refused_while_the_loop_runs_then_the_loop_ends_and_the_program_exits()
        Using s As New Session
            s.Form.BeginInvoke(Sub() s.Form.Close())
            Assert.True(s.Ended())
            ' The form refuses the close exactly once before the loop ends and the program exits.
            Assert.Equal(1, s.Form.Refused)
            Assert.True(s.Form.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub Color_Fusion_mixes_by_a_percentage_of_the_second_colour()
        Using f As New Form1
            ' With 25% of the second colour: R = 200 × 0.75 + 0 × 0.25 = 150, G = 100 × 0.75 = 75,
            ' and B = 100 × 0.25 = 25. Alpha comes out as 255.
            Assert.Equal(Color.FromArgb(255, 150, 75, 25), f.Color_Fusion(Color.FromArgb(200, 100, 0), Color.FromArgb(0, 0, 100), 25))
        End Using
    End Sub

End Class
