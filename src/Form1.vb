' Runs a windowed 3D viewer that loads a map, moves a free camera from the keyboard and mouse, and
' draws each frame through a render-to-texture and optional glow pass. Form1_Load sets up the
' engine, camera, map and render target, then calls Render3D, whose loop keeps running inside the
' Load handler until the engine stops rendering. Each loop pass reads input, updates the camera
' and physics, renders the map into a texture, and composites that texture, plus glow, onto the
' back buffer. Cleanup runs only after the loop exits, and FormClosing defers to that path.
Imports Tzu_Engine
Imports Tzu_Engine.Scene
Imports Tzu_Engine.Graphics
Imports Tzu_Engine.Texture
Imports Tzu_Engine.Mesh
Imports Tzu_Engine.RenderState
Imports Tzu_Engine.Light

Public Class Form1

    ''' <summary>
    ''' Engine, input, mesh, texture, render-state and light managers are shared singletons fetched
    ''' once; the rest of the form reads them through these fields or through GetInstance again.
    ''' </summary>
    Private Engine As TZEngine = TZEngine.GetInstance
    Private Input As TZInput = TZInput.GetInstance
    Private Sprite As TZSprite
    Private Text2d As TZText
    Private MeshManag As TZMeshManager = TZMeshManager.GetInstance
    Private TexManag As TZTextureManager = TZTextureManager.GetInstance
    Private rd As TZRenderState = TZRenderState.GetInstance
    Private Cam As TZCamera
    ''' <summary>
    ''' Current movement speed, recomputed every input pass from speed_camDef; it stays 0 until
    ''' Check_input first runs.
    ''' </summary>
    Private speed_cam As Integer
    Private speed_camDef As Integer = 10000
    Private speed_rot As Integer = 1
    Private windowmod As Boolean
    Private lightManag As TZLightManager = TZLightManager.GetInstance
    Private NMap As TZMap
    Private Glow As TZBlur
    Private glow_enable As Boolean

    ''' <summary>
    ''' Time waiting to be fed to the physics loop; any remainder below the threshold carries into
    ''' the next frame.
    ''' </summary>
    Private accumulatedTime As Single
    Private mRunning As Boolean
    Private onepass As Boolean
    'Render Texture Var
    Private rtt As TZRenderToTexture
    ''' <summary>
    ''' The 1024x768 target the map is drawn into each frame, then shown full-screen by rtt_sprite.
    ''' </summary>
    Private rtt_tex As TZTexture
    Private rtt_sprite As TZSprite

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.windowmod = True
        Me.glow_enable = True
        ' Initialize the Engine
        Engine.Init(Me.Handle, False, eAA.None)
        Engine.Display_FPS = True
        Engine.Console_MaxLine = 1
        Engine.Thread_Max = 4
        lightManag.Lightning = True

        Me.Cam = New TZCamera("player")
        Me.Text2d = New TZText("arial", 12, FontStyle.Regular)
        Me.Sprite = New TZSprite
        Me.Glow = New TZBlur(256, 256)
        Me.Cam.Perspective(75.0F, (800 / 600), 0.1F, 1000.0F)
        Me.Cam.Set_Mode(eCameraMode.Free)
        Me.Cam.Physic_Gravity = 0
        Me.NMap = New TZMap(My.Application.Info.DirectoryPath & "\media\map\cross_tube4.ema", My.Application.Info.DirectoryPath & "\media")
        Me.Cam.LookAt(New Vector3(1, 0, -1))

        ' The render target must exist before Render3D starts, since every frame draws into it.
        Me.rtt_tex = TZTextureManager.GetInstance.Create_TextureTarget(1024, 768, "myrtt_tex", eTexFormat.A8R8G8B8)
        Me.rtt = New TZRenderToTexture(Me.rtt_tex)
        Me.rtt_sprite = New TZSprite

        ' Render3D only returns after the engine stops rendering, so Load does not finish until
        ' the program is exiting.
        Me.Render3D()

    End Sub


    Private Sub Render3D()
        ' Main loop
        Engine.WaitLoad()
        ' The camera is placed only after WaitLoad, once the map has finished loading.
        Me.NMap.Init_Cam(Me.Cam)


        Me.NMap.first_light.Range = 20
        Engine.Console_Normal()
        Engine.Console_MaxLine = 8
        Do While Engine.DoRender
            Application.DoEvents()
            ' Frames are skipped while the device is unavailable; Application.DoEvents still runs
            ' so the form keeps handling messages.
            If Engine.TestCooperativeLevel Then
                'Update Camera Mouvement!

                Me.Check_input()
                Engine.Camera_Update(Me.Cam, True)
                Me.DoPhysic(Engine.FramePerSecond)
                Me.NMap.Occlusion_query()
                Me.NMap.Occlusion_hidd()
                Me.NMap.first_light.Position = Me.Cam.Position
                ' The map is drawn into rtt_tex instead of the screen so the same image can feed
                ' both the glow pass and the final composite.
                Me.rtt.Render_Begin(Color.Black)
                Me.NMap.Render()
                Me.rtt.Render_End()
                ' The glow pass receives the full-screen rtt_tex image and must finish before
                ' Engine.Render_Begin, because its output is drawn in the main pass.
                If Me.glow_enable = True Then
                    Me.Glow.Render_Begin()
                    Me.rtt_sprite.Render_Screen(Me.rtt_tex, New Vector2(Engine.Viewport_Width, Engine.Viewport_Height), Get_Color(1, 1, 1, 1).ToArgb)
                    Me.Glow.Render_End(Get_Color(1, 1, 1, 1.0), -1)
                End If

                Engine.Render_Begin()
                Engine.Render_Clear(Color.Black)

                Me.rtt_sprite.Render_Screen(Me.rtt_tex, New Vector2(Engine.Viewport_Width, Engine.Viewport_Height), Get_Color(1, 1, 1, 1).ToArgb)

                If Me.glow_enable = True Then
                    ' One/One additive blending adds the glow at 0.3 strength on top of the scene
                    ' already drawn; the earlier blend state is restored right after.
                    TZRenderState.GetInstance.Set_AlphaBlend(True, eBlend_Operation.Add, eBlend_Mode.One, eBlend_Mode.One, True)
                    Me.Glow.Render_Screen(Get_Color(0.3, 0.3, 0.3, 1.0), 1)
                    TZRenderState.GetInstance.Resore_AlphaBlend()
                End If

                ' Draws a strip 20 pixels high across the full viewport width at the top of the
                ' screen, after the scene and glow.
                Me.rtt_sprite.Render_Begin(eSpriteFlags.None)
                Me.rtt_sprite.Draw2D(New Vector2(0, 0), New Vector2(Engine.Viewport_Width, 20), 0)
                Me.rtt_sprite.Render_End()

                Engine.Render_End()
            End If
        Loop

        ' Resources are released only after the loop ends; Application.Exit follows because the
        ' Load handler is still on the stack.
        Me.Glow.Dispose()
        Me.rtt.Dispose()
        Me.rtt_sprite.Dispose()

        Engine.Dispose()
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Each call adds five times the frame time, then runs 1/30 physics steps, subtracting one
    ''' frame time per step while at least 1/120 remains. With DeltaTime 0.01 that is 0.05
    ''' accumulated, giving about five steps.
    ''' </summary>
    Private Sub DoPhysic(ByVal fps As Integer)

        ' Add to the accumulated time.
        accumulatedTime += Engine.DeltaTime * 5

        ' Loop that will call our timestep code.
        Do While (accumulatedTime >= 1 / 120)
            ' Do our fixed timestep.
            Me.NMap.Physics_Update(1 / 30)
            ' Subtract the time that we've handled
            ' from the accumulated time.
            accumulatedTime -= Engine.DeltaTime
        Loop

    End Sub

    ''' <summary>
    ''' Mixes two colours by Value as a percentage of Color2, always fully opaque. With R values 200
    ''' and 100 and Value 25: (75*200 + 25*100)/100 = 175. Values outside 0–100 can give channels
    ''' outside 0–255, which Color.FromArgb rejects.
    ''' </summary>
    Public Function Color_Fusion(ByVal Color1 As Color, ByVal Color2 As Color, ByVal Value As Single) As Color
        Return Color.FromArgb(255, (((100 - Value) * Color1.R) + (Color2.R * Value)) / 100, (((100 - Value) * Color1.G) + (Color2.G * Value)) / 100, (((100 - Value) * Color1.B) + (Color2.B * Value)) / 100)
    End Function

    ''' <summary>
    ''' Called once per frame before Camera_Update, so the velocity and direction set here are used
    ''' in the same frame.
    ''' </summary>
    Private Sub Check_input()

        If Input.Key_Pressed(eKeyboard.Key_F12) Then
            Engine.Display_Console = Not Engine.Display_Console
        End If
        If Input.Key_Pressed(eKeyboard.Key_Esc) Then Engine.Quit()

        ' Verify the user's input
        If Input.Key(eKeyboard.Key_PageDown) Then
            Engine.Console_ScrollLine -= 1
        End If
        If Input.Key(eKeyboard.Key_PageUp) Then
            Engine.Console_ScrollLine += 1
        End If

        If Input.Key(eKeyboard.Key_Home) Then
            ' Fits the console to the screen at 18 pixels per line after an 18-pixel margin; a
            ' 768-pixel viewport gives (768-18)/18, about 41.7.
            Engine.Console_MaxLine = (Engine.Viewport_Height - 18) / 18
        End If
        If Input.Key(eKeyboard.Key_End) Then
            Engine.Console_MaxLine = 8
        End If


        ' While the console is shown, keystrokes go to the console and the camera and light
        ' controls are ignored.
        If Engine.Display_Console Then
            Engine.Console_Write = Input.Key_Pressed()
        Else


            If Input.Key_Pressed(eKeyboard.Key_Add) Then
                ' Every light's range goes up by 1 on each press; the minus branch below lowers it
                ' but stops at 0.
                For cur_light As Integer = 0 To (TZLightManager.GetInstance.Light_Count - 1)
                    TZLightManager.GetInstance.GetLight(cur_light).Range = TZLightManager.GetInstance.GetLight(cur_light).Range + 1
                Next
            ElseIf Input.Key_Pressed(eKeyboard.Key_Minus) Then
                For cur_light As Integer = 0 To (TZLightManager.GetInstance.Light_Count - 1)
                    TZLightManager.GetInstance.GetLight(cur_light).Range = TZLightManager.GetInstance.GetLight(cur_light).Range - 1
                    If TZLightManager.GetInstance.GetLight(cur_light).Range < 0 Then TZLightManager.GetInstance.GetLight(cur_light).Range = 0
                Next
            End If


            ' Verify the user's input
            Dim mouse_mvt As Vector3 = Input.Get_MouseState

            ' Each press resets the device and switches windowmod; a borderless form and hidden
            ' cursor go with windowmod False, a fixed border and visible cursor with True.
            If Input.Key_Pressed(eKeyboard.Key_X) Then
                Engine.Init_Reset(Me.Handle, Not Me.windowmod, 1024, 768, False, eBits.Bit32, eAA.x4)
                Me.windowmod = Not Me.windowmod
                If Me.windowmod = False Then
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                    System.Windows.Forms.Cursor.Hide()
                Else
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
                    System.Windows.Forms.Cursor.Show()
                End If
            End If
            If Input.Key_Pressed(eKeyboard.Key_H) Then
                Me.glow_enable = Not Me.glow_enable
            End If

            ' Direction and speed are cleared each frame, so the camera stops as soon as no
            ' movement key is held.
            Cam.Physic_SpeedVel = 0
            Cam.Physic_Total_Rot = New Vector3(0, 0, 0)


            ' Strafing turns the horizontal part of the look vector 90° about Y, right for D and
            ' left for Q; the Z/S direction is added to it, so diagonal moves sum both vectors.
            If Input.Key(eKeyboard.Key_D) Then
                Cam.Physic_Total_Rot += Vector3.Rotate(New Vector3(Cam.Look.X, 0, Cam.Look.Z), New Vector3(0, 90, 0))
                Cam.Physic_SpeedVel = Me.speed_cam * Engine.DeltaTime
            ElseIf Input.Key(eKeyboard.Key_Q) Then
                Cam.Physic_Total_Rot += Vector3.Rotate(New Vector3(Cam.Look.X, 0, Cam.Look.Z), New Vector3(0, -90, 0))
                Cam.Physic_SpeedVel = Me.speed_cam * Engine.DeltaTime
            End If

            If Input.Key(eKeyboard.Key_Z) Then
                Cam.Physic_Total_Rot += Cam.Look
                Cam.Physic_SpeedVel = Me.speed_cam * Engine.DeltaTime
            ElseIf Input.Key(eKeyboard.Key_S) Then
                Cam.Physic_Total_Rot += New Vector3(-Cam.Look.X, -Cam.Look.Y, -Cam.Look.Z)
                Cam.Physic_SpeedVel = Me.speed_cam * Engine.DeltaTime
            End If

            ' Speed chosen here takes effect on the next frame, because the velocities above
            ' already used the current speed_cam. Running gives 2x while strafing and 2.5x
            ' otherwise, and holding S disables it.
            If Input.Key(eKeyboard.Key_LeftShift) And Input.Key(eKeyboard.Key_S) = False Then
                mRunning = True
                If Input.Key(eKeyboard.Key_Q) Or Input.Key(eKeyboard.Key_D) Then
                    Me.speed_cam = Me.speed_camDef * 2
                Else
                    Me.speed_cam = Me.speed_camDef * 2.5
                End If

            Else
                mRunning = False
                Me.speed_cam = Me.speed_camDef
            End If


            If Input.Key(eKeyboard.Key_RightArrow) Then
                Cam.Rotate((Me.speed_rot) * Engine.DeltaTime, 0, 0)
            End If
            If Input.Key(eKeyboard.Key_LeftArrow) Then
                Cam.Rotate((-Me.speed_rot) * Engine.DeltaTime, 0, 0)
            End If
            If Input.Key(eKeyboard.Key_UpArrow) Then
                Cam.Rotate(0, Me.speed_rot * Engine.DeltaTime, 0)
            End If
            If Input.Key(eKeyboard.Key_DownArrow) Then
                Cam.Rotate(0, (-Me.speed_rot) * Engine.DeltaTime, 0)
            End If

            ' Mouse movement turns the camera every frame and, unlike the arrow keys, is not
            ' scaled by DeltaTime.
            Cam.Rotate((mouse_mvt.X * Me.speed_rot), (mouse_mvt.Y * Me.speed_rot), 0)

            ' The base speed changes by 1 for every frame the key is held and never drops below 1.
            If Input.Key(eKeyboard.Key_OEM_M2) Then
                Me.speed_camDef -= 1
                If Me.speed_camDef < 1 Then Me.speed_camDef = 1
            End If

            If Input.Key(eKeyboard.Key_OEM_PERIOD) Then
                Me.speed_camDef += 1
            End If

        End If
    End Sub

    ''' <summary>
    ''' While the loop is running, closing is cancelled and the engine is told to quit, so Render3D
    ''' exits its loop and disposes before the program ends.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Engine.DoRender Then
            e.Cancel = True
            Engine.Quit()
        End If
    End Sub
End Class
