' Stand-in for the Tzu engine's meshes, textures, shaders and lights, which are not to be had. No
' mesh, texture or shader file is read: each is kept by name, and the console tells what was made.
' See README.md.

Namespace Mesh

    Public Class TZMaterial
        Public Ambient, Diffuse, Emissive, Specular As Color
        Public SpecularSharpness As Integer
        Public Specular_Enable, Parallax_Enable As Boolean
        Public Shader As Tzu_Engine.Shader.TZShader
        Public Technique As String
        Public DiffuseMap, NormalMap, HeightMap, GlossMap As Texture.TZTexture
        Public Parallax_Offset As Single
        Public Parallax_Step As Integer
    End Class

    Public Class TZMesh
        Friend ReadOnly Name As String
        Public Position, Angles, Scale As Vector3
        Public Physic_Type As Byte
        Public Physic_Mass As Single
        Private ReadOnly mMaterials As New Dictionary(Of Integer, TZMaterial)

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        ''' <summary>The material of a subset, made when first asked for.</summary>
        Public ReadOnly Property Material(ByVal subset As Integer) As TZMaterial
            Get
                If Not mMaterials.ContainsKey(subset) Then mMaterials(subset) = New TZMaterial
                Return mMaterials(subset)
            End Get
        End Property

        Public ReadOnly Property Look As Vector3
            Get
                Return Vector3.Rotate(New Vector3(0, 0, 1), Angles)
            End Get
        End Property
    End Class

    Public Class TZMeshManager
        Public Shared ReadOnly GetInstance As New TZMeshManager
        Private ReadOnly mMeshes As New Dictionary(Of String, TZMesh)

        Public Function Load(ByVal file As String, ByVal name As String) As TZMesh
            mMeshes(name) = New TZMesh(name)
            TZEngine.GetInstance.Write_Line("mesh " & name & " from " & file)
            Return mMeshes(name)
        End Function

        ''' <summary>Nothing when no mesh has that name.</summary>
        Public Function GetMesh(ByVal name As String) As TZMesh
            Return Find(mMeshes, name)
        End Function
    End Class

End Namespace

Namespace Texture

    Public Enum eTexFormat
        A8R8G8B8
    End Enum

    Public Class TZTexture
        Public ReadOnly Name As String
        ''' <summary>What a render target draws into; Nothing for a texture from a file.</summary>
        Friend Bitmap As Bitmap

        Public Sub New(ByVal file As String, ByVal name As String)
            Me.Name = name
            TZTextureManager.GetInstance.Textures(name) = Me
            TZEngine.GetInstance.Write_Line("texture " & name & " from " & file)
        End Sub
    End Class

    Public Class TZTextureManager
        Public Shared ReadOnly GetInstance As New TZTextureManager
        Friend ReadOnly Textures As New Dictionary(Of String, TZTexture)

        ''' <summary>Nothing when no texture has that name.</summary>
        Public Function GetTexture(ByVal name As String) As TZTexture
            Return Find(Textures, name)
        End Function

        Public Function Create_TextureTarget(ByVal width As Integer, ByVal height As Integer, ByVal name As String, ByVal format As eTexFormat) As TZTexture
            Return New TZTexture("", name) With {.Bitmap = New Bitmap(width, height)}
        End Function
    End Class

    ''' <summary>Sends drawing to a render target's bitmap between Render_Begin and Render_End.</summary>
    Public Class TZRenderToTexture
        Private ReadOnly mTexture As TZTexture

        Public Sub New(ByVal texture As TZTexture)
            mTexture = texture
        End Sub

        Public Sub Render_Begin(ByVal clear As Color)
            TZEngine.GetInstance.Target = mTexture.Bitmap
            TZEngine.GetInstance.Render_Clear(clear)
        End Sub

        Public Sub Render_End()
            TZEngine.GetInstance.Render_Begin()
        End Sub

        Public Sub Dispose()
            mTexture.Bitmap.Dispose()
        End Sub
    End Class

End Namespace

Namespace Shader

    Public Class TZShader
        Public Sub New(ByVal file As String, ByVal name As String)
            TZShaderManager.GetInstance.Shaders(name) = Me
            TZEngine.GetInstance.Write_Line("shader " & name & " from " & file)
        End Sub
    End Class

    Public Class TZShaderManager
        Public Shared ReadOnly GetInstance As New TZShaderManager
        Friend ReadOnly Shaders As New Dictionary(Of String, TZShader)

        ''' <summary>Nothing when no shader has that name.</summary>
        Public Function GetShader(ByVal name As String) As TZShader
            Return Find(Shaders, name)
        End Function
    End Class

End Namespace

Namespace Light

    Public Class TZLight
        Public Attenuation0, Attenuation1, Attenuation2, Falloff, InnerConeAngle, OuterConeAngle, Range As Single
        Public Ambient, Diffuse, Specular As Color
        Public Position, Direction As Vector3
        Public Type As Byte

        Public Sub New(ByVal name As String, ByVal flag As Boolean)
            TZLightManager.GetInstance.Lights.Add(Me)
            TZEngine.GetInstance.Write_Line("light " & name)
        End Sub
    End Class

    Public Class TZLightManager
        Public Shared ReadOnly GetInstance As New TZLightManager
        ''' <summary>In creation order.</summary>
        Friend ReadOnly Lights As New List(Of TZLight)
        Public Property Lightning As Boolean

        Public ReadOnly Property Light_Count As Integer
            Get
                Return Lights.Count
            End Get
        End Property

        Public Function GetLight(ByVal index As Integer) As TZLight
            Return Lights(index)
        End Function
    End Class

End Namespace
