' Stand-in for the Tzu engine's scene, camera and physics, which are not to be had: a scene draws
' each mesh as its name where the camera projects its position, and its physics only moves the
' camera along its direction of travel. See README.md.

Namespace Scene

    Public Enum eCameraMode
        Free
    End Enum

    Public Class TZCamera
        Public Position As Vector3
        ''' <summary>Unit vector the camera looks along.</summary>
        Public Look As New Vector3(0, 0, 1)
        Public Physic_Gravity, Physic_SpeedVel, Physic_OffsetHeight As Single
        ''' <summary>Direction of travel; its length does not matter.</summary>
        Public Physic_Total_Rot As Vector3
        Friend FieldOfView, Aspect, Near, Far As Single

        Public Sub New(ByVal name As String)
        End Sub

        Public Sub Perspective(ByVal fovDegrees As Single, ByVal aspect As Single, ByVal near As Single, ByVal far As Single)
            FieldOfView = fovDegrees
            Me.Aspect = aspect
            Me.Near = near
            Me.Far = far
        End Sub

        ''' <summary>The stand-in has only the free camera.</summary>
        Public Sub Set_Mode(ByVal mode As eCameraMode)
        End Sub

        Public Sub LookAt(ByVal point As Vector3)
            Look = Resize(Minus(point, Position), 1)
        End Sub

        ''' <summary>Turns Look by yaw (positive to the right) and pitch (positive up), in degrees.</summary>
        Public Sub Rotate(ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single)
            Dim y As Double = Math.Atan2(Look.X, Look.Z) + yaw * Math.PI / 180
            Dim p As Double = Math.Max(-1.55, Math.Min(1.55, Math.Asin(Math.Max(-1, Math.Min(1, Look.Y))) + pitch * Math.PI / 180))
            Look = New Vector3(CSng(Math.Cos(p) * Math.Sin(y)), CSng(Math.Sin(p)), CSng(Math.Cos(p) * Math.Cos(y)))
        End Sub
    End Class

    Public Class TZScene
        Private ReadOnly mMeshes As New List(Of Mesh.TZMesh)
        Private mBody As TZCamera
        Public ReadOnly Physic As New Tzu_Engine.Physic.TZPhysics

        Public Sub New(ByVal name As String)
        End Sub

        Public Sub Add_Mesh(ByVal mesh As Mesh.TZMesh)
            mMeshes.Add(mesh)
        End Sub

        Public Sub Physics_Camera(ByVal cam As TZCamera, ByVal radius As Single, ByVal height As Single, ByVal axis As Vector3, ByVal mass As Single)
            mBody = cam
        End Sub

        ''' <summary>Moves the camera by its normalised direction of travel times its speed and the step.</summary>
        Public Sub Physics_Update(ByVal timeStep As Single)
            mBody.Position += Resize(mBody.Physic_Total_Rot, mBody.Physic_SpeedVel * timeStep)
        End Sub

        ''' <summary>Draws each mesh in front of the camera as its name, in the diffuse colour of a
        ''' light whose range reaches it, else dark grey.</summary>
        Public Sub Render()
            Dim cam As TZCamera = TZEngine.GetInstance.Camera
            Dim target As Bitmap = TZEngine.GetInstance.Target
            Dim right As Vector3 = Resize(New Vector3(cam.Look.Z, 0, -cam.Look.X), 1)
            Dim up As New Vector3(cam.Look.Y * right.Z - cam.Look.Z * right.Y, cam.Look.Z * right.X - cam.Look.X * right.Z, cam.Look.X * right.Y - cam.Look.Y * right.X)
            Dim tanHalf As Double = Math.Tan(cam.FieldOfView * Math.PI / 360)
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(target)
                For Each m As Mesh.TZMesh In mMeshes
                    Dim d As Vector3 = Minus(m.Position, cam.Position)
                    Dim depth As Single = Dot(d, cam.Look)
                    If depth < cam.Near OrElse depth > cam.Far Then Continue For
                    Dim x As Double = Dot(d, right) / (depth * tanHalf * cam.Aspect)
                    Dim y As Double = Dot(d, up) / (depth * tanHalf)
                    Dim colour As Color = Color.DimGray
                    For Each l As Light.TZLight In Light.TZLightManager.GetInstance.Lights
                        If Math.Sqrt(Dot(Minus(m.Position, l.Position), Minus(m.Position, l.Position))) <= l.Range Then
                            colour = l.Diffuse
                            Exit For
                        End If
                    Next
                    Using brush As New SolidBrush(colour)
                        g.DrawString(m.Name, Control.DefaultFont, brush, CSng((x + 1) / 2 * target.Width), CSng((1 - y) / 2 * target.Height))
                    End Using
                Next
            End Using
        End Sub

        ''' <summary>The stand-in draws every mesh: it has no occlusion culling.</summary>
        Public Sub Init_Occlusion(ByVal width As Integer, ByVal height As Integer)
        End Sub

        Public Sub Check_Occlusion()
        End Sub

        Public Sub Check_Occlusion_Query()
        End Sub

        Public Sub Check_Occlusion_Hidd()
        End Sub
    End Class

    ''' <summary>A place where a map starts the player.</summary>
    Public Class TZSpawn
        Public Position, Angles As Vector3
        Public Destination_Map, Destination_Spawn As String
        Private ReadOnly mName As String

        Public Sub New(ByVal name As String)
            mName = name
        End Sub

        ''' <summary>A mesh at the spawn, turned by its angles.</summary>
        Public ReadOnly Property GetMesh As Mesh.TZMesh
            Get
                Return New Mesh.TZMesh(mName) With {.Position = Position, .Angles = Angles}
            End Get
        End Property
    End Class

End Namespace

Namespace Physic

    ''' <summary>The scene's physics world; the stand-in's scene moves its camera itself.</summary>
    Public Class TZPhysics
    End Class

End Namespace
