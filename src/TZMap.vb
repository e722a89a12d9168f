' Loads a text map file into an engine scene, then exposes that scene for rendering, physics
' stepping, occlusion checks and camera setup. The constructor reads the whole file, creates the
' scene and passes the text to Load, which scans the lines twice: first for texture headers, then
' for mesh, sub-mesh, spawn and light headers. Each header line is followed by a fixed number of
' "key:value" lines, which are read by their offset from the header's index. The first spawn read
' decides where Init_Cam places the camera, and most other public members forward to the scene or
' to the engine's mesh and texture managers.
Imports Tzu_Engine

Public Class TZMap

    Dim Engine As TZEngine = TZEngine.GetInstance

    ''' <summary>
    ''' Counters that go up as textures, meshes, shaders and lights are read; index_shader also
    ''' numbers the names of newly created shaders, and index_light = 0 marks the first light.
    ''' </summary>
    Dim index_texture, index_mesh, index_shader, index_light As Integer
    Dim mScene As Scene.TZScene
    ''' <summary>
    ''' Set only by the first "Spawns\" header; it stays Nothing when the map has none, and then
    ''' Cam_Position and Cam_Look return Nothing.
    ''' </summary>
    Dim mFirst_Spawn As Scene.TZSpawn
    Friend first_light As Light.TZLight


    Public Sub New(ByVal Filename As String, ByVal Media_Path As String)
        ' charge le ficier map
        Dim objReader As System.IO.StreamReader
        Dim fileTxt As String

        ' The whole file is read into memory at once; a missing file makes the StreamReader
        ' constructor throw before any scene is created.
        objReader = New System.IO.StreamReader(Filename)
        fileTxt = objReader.ReadToEnd()

        objReader.Close()
        objReader.Dispose()
        objReader = Nothing


        'crée et ajoute a la scene
        mScene = New Scene.TZScene("scene01")
        ' The scene must exist before Load runs, because mesh headers add meshes to it through
        ' AddToScene.
        Load(fileTxt, Media_Path)

        '  active l'occlusion
        mScene.Init_Occlusion(128, 64)

    End Sub

    ''' <summary>
    ''' Needs a spawn to have been read, since Cam_Position is Nothing otherwise; the position is
    ''' set before Physic_Cam so the physics camera starts from the spawn point.
    ''' </summary>
    Public Sub Init_Cam(ByRef Cam As Scene.TZCamera)
        Cam.Position = Cam_Position
        Physic_Cam(Cam)
    End Sub

    ''' <summary>
    ''' Dessine la map et les objets
    ''' </summary>
    Public Sub Render()

        ' dessine la scene
        mScene.Render()

    End Sub

    Public ReadOnly Property GetScene() As Scene.TZScene
        Get
            Return mScene
        End Get
    End Property

    ''' <summary>
    ''' Ajoute un objet a la scene
    ''' </summary>
    ''' <param name="Mesh"></param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal Mesh As Mesh.TZMesh)
        mScene.Add_Mesh(Mesh)
    End Sub

    Public ReadOnly Property Nt() As Physic.TZPhysics
        Get
            Return mScene.Physic
        End Get
    End Property

    Public Sub Physics_Update(ByVal timeStep As Single)
        mScene.Physics_Update(timeStep)
    End Sub

    Public Sub Physic_Cam(ByRef cam As Scene.TZCamera)
        ' Hands the camera to the scene's physics with fixed arguments, then forces its height
        ' offset to 0 after the call.
        mScene.Physics_Camera(cam, 1, 1, New Vector3(1, 0, 0), 1)
        cam.Physic_OffsetHeight = 0
    End Sub


    ''' <summary>
    ''' Each of these three occlusion passes forwards to the scene whose occlusion was initialised
    ''' at the end of the constructor.
    ''' </summary>
    Public Sub Occlusion()
        mScene.Check_Occlusion()
    End Sub
    Public Sub Occlusion_query()
        mScene.Check_Occlusion_Query()
    End Sub
    Public Sub Occlusion_hidd()
        mScene.Check_Occlusion_Hidd()
    End Sub

#Region "Load"

    Private Sub Load(ByVal Txt_Map As String, ByVal Media_Path As String)

        ' A Nothing text loads nothing, and the media path is not registered either.
        If Txt_Map Is Nothing Then Exit Sub

        Engine.Add_MediaPath(Media_Path)

        ' Lit le fichier
        Dim line_map() As String
        ' Lines must be separated by CR LF; text with bare LF endings becomes a single element.
        line_map = Split(Txt_Map, vbCrLf)

        ' lit toutes les texture
        For index As Integer = 0 To line_map.Length - 1

            ' Textures are built in a first full pass, so every texture construction happens
            ' before the second pass reaches any mesh texture header and looks a texture up by
            ' name with GetTexture.
            Read_Line_Texture(index, line_map)

        Next



        ' lit toutes les ligne
        For index As Integer = 0 To line_map.Length - 1

            Read_Line(index, line_map)

        Next

    End Sub

    ''' <summary>
    ''' Handles a "Textures\" header: the text after "Textures\" becomes the texture's second
    ''' constructor argument, and the value on the next line becomes the first. For example,
    ''' "Textures\stone" followed by "Path:stone.dds" builds TZTexture("stone.dds", "stone"). A
    ''' header on the last line makes line(index + 1) throw.
    ''' </summary>
    Private Sub Read_Line_Texture(ByVal index As Integer, ByVal line() As String)
        Dim line_value As String

        line_value = line(index)

        If line_value.IndexOf("Textures\") > -1 Then
            Dim line_v_1() As String

            line_v_1 = Split(line_value, "Textures\")

            Dim line_v_2 As String
            Dim tex As Texture.TZTexture

            ' Split(...)(1) keeps only the text between the first and second colon, so a value
            ' that contains ":" is cut there, and a line with no colon throws.
            line_v_2 = Split(line(index + 1), ":")(1)

            tex = New Texture.TZTexture(line_v_2, line_v_1(1))

            index_texture += 1
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Dispatches a line by the header marker it contains and reads the fixed set of lines that
    ''' follow; lines with none of the markers do nothing.
    ''' </summary>
    Private Sub Read_Line(ByVal index As Integer, ByVal Line() As String)
        Dim Line_value As String
        Line_value = Line(index)

        ' mesh
        If Line_value.IndexOf("Meshs\") > -1 Then

            Dim Line_meshs() As String
            ' The number of "\"-separated parts decides what the header describes: 2 for a whole
            ' mesh, 3 for a subset material, and 4 for a subset state or texture.
            Line_meshs = Split(Line_value, "\")

            ' le mesh est en pars 2
            ' meshs\mesh name (mesh ID)
            If Line_meshs.Length = 2 Then

                Dim meshName As String
                Dim meshAngles(), meshPosition(), meshScale(), meshType As String
                Dim Mesh As Mesh.TZMesh

                ' For "Meshs\Crate (3)", meshName is "Crate" and is passed as the file name, while
                ' "Crate (3)" is the name GetMesh uses for subset headers; the mesh header must
                ' therefore come before its subset headers.
                meshName = Split(Line_meshs(1), " (")(0)
                Mesh = Load_Mesh(meshName, Line_meshs(1))

                ' The next four lines hold position, angles and scale as "x|y|z", plus the physics
                ' type. Val reads the leading number of each part and gives 0 for text it cannot
                ' read, so "1|2.5|x" gives (1, 2.5, 0).
                meshPosition = Split(Split(Line(index + 1), ":")(1), "|")

                meshAngles = Split(Split(Line(index + 2), ":")(1), "|")
                meshScale = Split(Split(Line(index + 3), ":")(1), "|")
                meshType = Split(Line(index + 4), ":")(1)

                Mesh.Position = New Vector3(Val(meshPosition(0)), Val(meshPosition(1)), Val(meshPosition(2)))
                Mesh.Angles = New Vector3(Val(meshAngles(0)), Val(meshAngles(1)), Val(meshAngles(2)))
                Mesh.Scale = New Vector3(Val(meshScale(0)), Val(meshScale(1)), Val(meshScale(2)))
                ' CByte throws for a value outside 0 to 255, and the mass is set to 1 whatever the
                ' file holds.
                Mesh.Physic_Type = CByte(Val(meshType))
                Mesh.Physic_Mass = 1

                AddToScene(Mesh)

            'sub mesh
            ' meshs\mesh name (mesh ID)\subset (subset ID)
            ElseIf Line_meshs.Length = 3 Then

                Dim SubMeshDiffuse(), _
                    SubMeshAmbient(), _
                    SubMeshEmissive(), _
                    SubMeshSpecular(), _
                    mat_diffusename, _
                    mat_technique_tmp As String

                Dim submeshid As Integer
                Dim subMesh As Mesh.TZMesh

                Dim spec_pow As Integer

                subMesh = GetMesh(Line_meshs(1))


                ' The subset part must hold an integer after its first underscore; for example,
                ' "Subset_2" selects material 2.
                submeshid = CInt(Split(Line_meshs(2), "_")(1))

                ' The next seven lines give the ambient, diffuse, emissive and specular colours,
                ' the specular power, a shader file and a technique name.
                SubMeshAmbient = Split(Split(Line(index + 1), ":")(1), "|")
                SubMeshDiffuse = Split(Split(Line(index + 2), ":")(1), "|")
                SubMeshEmissive = Split(Split(Line(index + 3), ":")(1), "|")
                SubMeshSpecular = Split(Split(Line(index + 4), ":")(1), "|")
                spec_pow = CInt(Split(Line(index + 5), ":")(1))
                mat_diffusename = Split(Line(index + 6), ":")(1)
                mat_technique_tmp = Split(Line(index + 7), ":")(1)

                ' Each colour has four "|"-separated values, passed to Color.FromArgb as alpha,
                ' red, green and blue, so "255|128|0|0" is opaque dark red.
                subMesh.Material(submeshid).Ambient = Color.FromArgb(Val(SubMeshAmbient(0)), Val(SubMeshAmbient(1)), Val(SubMeshAmbient(2)), Val(SubMeshAmbient(3)))

                subMesh.Material(submeshid).Diffuse = Color.FromArgb(Val(SubMeshDiffuse(0)), Val(SubMeshDiffuse(1)), Val(SubMeshDiffuse(2)), Val(SubMeshDiffuse(3)))

                subMesh.Material(submeshid).Emissive = Color.FromArgb(Val(SubMeshEmissive(0)), Val(SubMeshEmissive(1)), Val(SubMeshEmissive(2)), Val(SubMeshEmissive(3)))

                subMesh.Material(submeshid).Specular = Color.FromArgb(Val(SubMeshSpecular(0)), Val(SubMeshSpecular(1)), Val(SubMeshSpecular(2)), Val(SubMeshSpecular(3)))
                subMesh.Material(submeshid).SpecularSharpness = spec_pow

                spec_pow = 40
                subMesh.Material(submeshid).Specular_Enable = True


                'genere material
                If mat_diffusename <> "" Then

                    'init shader
                    Dim mat_shader As Shader.TZShader = Shader.TZShaderManager.GetInstance.GetShader(mat_diffusename)
                    ' A shader is reused when the manager already knows the full name. Otherwise
                    ' the text from the first "(" onward is dropped and a new shader is made from
                    ' that path, named with the file name and a running number; for example,
                    ' "fx\bump.fx(1)" with index_shader at 0 is named "bump.fx(0)".
                    If mat_shader Is Nothing Then
                        mat_diffusename = Split(mat_diffusename, "(")(0)
                        mat_shader = New Shader.TZShader(mat_diffusename, System.IO.Path.GetFileName(mat_diffusename) & "(" & index_shader & ")")
                        index_shader += 1
                        subMesh.Material(submeshid).Shader = mat_shader
                    Else
                        subMesh.Material(submeshid).Shader = mat_shader
                    End If


                End If

                ' An empty shader name leaves the subset's shader unchanged, but the technique is
                ' set in either case.
                subMesh.Material(submeshid).Technique = mat_technique_tmp

            ' mesh state
            ' meshs\mesh name (mesh ID)\subset (subset ID)\state 
            ElseIf Line_meshs.Length = 4 AndAlso Line_meshs(3).IndexOf("State") > -1 Then

            ' texture mesh
            'meshs\mesh name (mesh ID)\subset (subset ID)\Texture (Texture Type)
            ElseIf Line_meshs.Length = 4 Then
                ' Headers whose fourth part contains "State" stop in the empty branch above, so
                ' only texture headers reach this point; the fourth part, such as "DiffuseMap",
                ' picks the slot, and the next line names the texture.
                Dim submesh As Mesh.TZMesh
                Dim submeshid As Integer
                Dim meshtexture As String

                submesh = GetMesh(Line_meshs(1))
                submeshid = CInt(Split(Line_meshs(2), "_")(1))

                meshtexture = Split(Line(index + 1), ":")(1)

                SetMeshTexture(submesh, submeshid, Line_meshs(3), GetTexture(meshtexture))

            End If

        ' spawn
        ElseIf Line_value.IndexOf("Spawns\") > -1 Then
            Dim spawn_name As String
            Dim spawn_angle(), spawn_position() As String

            ' Only the first spawn is kept; the camera starts there.
            If mFirst_Spawn IsNot Nothing Then Exit Sub

            ' The second "\" part of the header is the spawn's name; the next four lines give
            ' position and angles as "x|y|z", then the destination map and spawn names.
            spawn_name = Split(Line_value, "\")(1)
            mFirst_Spawn = New Scene.TZSpawn(spawn_name)

            spawn_position = Split(Split(Line(index + 1), ":")(1), "|")
            spawn_angle = Split(Split(Line(index + 2), ":")(1), "|")

            mFirst_Spawn.Position = New Vector3(Val(spawn_position(0)), Val(spawn_position(1)), Val(spawn_position(2)))
            mFirst_Spawn.Angles = New Vector3(Val(spawn_angle(0)), Val(spawn_angle(1)), Val(spawn_angle(2)))
            mFirst_Spawn.Destination_Map = Split(Line(index + 3), ":")(1)
            mFirst_Spawn.Destination_Spawn = Split(Line(index + 4), ":")(1)

        ' light
        ElseIf Line_value.IndexOf("Lights\") > -1 Then

            Dim line_light() As String
            Dim light_Name As String
            Dim Light As Light.TZLight

            line_light = Split(Line_value, "\")

            light_Name = line_light(1)
            ' Thirteen value lines follow a light header: attenuations 0 to 2, falloff, inner and
            ' outer cone angles, range, ambient, diffuse and specular colours, position, direction
            ' and type.
            Light = New Light.TZLight(light_Name, False)

            ' inite la 1er lumière
            If index_light = 0 Then first_light = Light


            ' lit la suite
            Dim ambi_ar(), diff_ar(), spec_ar(), pos_ar(), dir_ar() As String
            Dim type As String

            ' Only the attenuation reads are guarded: a missing line or colon here shows a message
            ' box and loading continues, while the same problem further down throws out of the
            ' constructor.
            Try
                Light.Attenuation0 = CSng(Val(Split(Line(index + 1), ":")(1)))
                Light.Attenuation1 = CSng(Val(Split(Line(index + 2), ":")(1)))
                Light.Attenuation2 = CSng(Val(Split(Line(index + 3), ":")(1)))

            Catch ex As Exception
                MsgBox("erreur: " & vbCrLf & ex.Message)
            End Try

            ' Unlike Val, CSng parses with the current culture and throws on text that is not a
            ' number.
            Light.Falloff = CSng(Split(Line(index + 4), ":")(1))

            Light.InnerConeAngle = CSng(Split(Line(index + 5), ":")(1))
            Light.OuterConeAngle = CSng(Split(Line(index + 6), ":")(1))
            Light.Range = CSng(Split(Line(index + 7), ":")(1))

            ambi_ar = Split(Split(Line(index + 8), ":")(1), "|")
            diff_ar = Split(Split(Line(index + 9), ":")(1), "|")
            spec_ar = Split(Split(Line(index + 10), ":")(1), "|")

            Light.Ambient = Color.FromArgb(Val(ambi_ar(0)), Val(ambi_ar(1)), Val(ambi_ar(2)), Val(ambi_ar(3)))
            Light.Diffuse = Color.FromArgb(Val(diff_ar(0)), Val(diff_ar(1)), Val(diff_ar(2)), Val(diff_ar(3)))
            Light.Specular = Color.FromArgb(Val(spec_ar(0)), Val(spec_ar(1)), Val(spec_ar(2)), Val(spec_ar(3)))

            pos_ar = Split(Split(Line(index + 11), ":")(1), "|")
            dir_ar = Split(Split(Line(index + 12), ":")(1), "|")

            Light.Position = New Vector3(Val(pos_ar(0)), Val(pos_ar(1)), Val(pos_ar(2)))
            Light.Direction = New Vector3(Val(dir_ar(0)), Val(dir_ar(1)), Val(dir_ar(2)))

            type = Split(Line(index + 13), ":")(1)

            Light.Type = CByte(Val(type))

            index_light += 1

        End If


    End Sub

#End Region

#Region "Load Manager"

    Public Function Load_Mesh(ByVal FileName As String, ByVal name As String) As Mesh.TZMesh
        Dim loadedMesh As Mesh.TZMesh

        ' Loads through the shared mesh manager, and index_mesh counts each call.
        loadedMesh = Mesh.TZMeshManager.GetInstance.Load(FileName, name)
        index_mesh += 1

        Return loadedMesh

    End Function

    Public Sub AddToScene(ByVal myMesh As Mesh.TZMesh)
        mScene.Add_Mesh(myMesh)
    End Sub

    Public Function GetMesh(ByVal name As String) As Mesh.TZMesh
        Return Mesh.TZMeshManager.GetInstance.GetMesh(name)
    End Function

    ''' <summary>
    ''' Puts the texture into the material slot named by TextureMap, and names other than the four
    ''' cases are ignored. For height maps, a texture whose name lacks "empty" turns parallax on; a
    ''' name containing "cobblestones" also sets offset 0.005 and 12 steps, and other names keep the
    ''' material's current parallax values. Texture must not be Nothing for a height map, because
    ''' its Name is read.
    ''' </summary>
    Public Sub SetMeshTexture(ByVal myMesh As Mesh.TZMesh, ByVal MaterialId As Integer, ByVal TextureMap As String, ByVal Texture As Texture.TZTexture)
        Select Case TextureMap
            Case "DiffuseMap"
                myMesh.Material(MaterialId).DiffuseMap = Texture
            Case "NormalMap"
                myMesh.Material(MaterialId).NormalMap = Texture
            Case "HeightMap"
                myMesh.Material(MaterialId).HeightMap = Texture
                If Texture.Name.IndexOf("empty") = -1 Then
                    'differents valeur de paralax
                    If Texture.Name.IndexOf("cobblestones") > -1 Then
                        myMesh.Material(MaterialId).Parallax_Offset = 0.005
                        myMesh.Material(MaterialId).Parallax_Step = 12
                    ElseIf Texture.Name.IndexOf("HightechWall04") > -1 Then
                    End If

                    myMesh.Material(MaterialId).Parallax_Enable = True
                End If
            Case "GlossMap"
                myMesh.Material(MaterialId).GlossMap = Texture
        End Select
    End Sub

    Public Function GetTexture(ByVal Name As String) As Texture.TZTexture
        Return Texture.TZTextureManager.GetInstance.GetTexture(Name)
    End Function

    Public ReadOnly Property Cam_Position() As Vector3
        Get
            ' Nothing is returned when the map had no spawn header.
            If mFirst_Spawn Is Nothing Then Return Nothing
            Return mFirst_Spawn.Position
        End Get
    End Property

    Public ReadOnly Property Cam_Look() As Vector3
        Get
            If mFirst_Spawn Is Nothing Then Return Nothing
            ' The look direction comes from the spawn's mesh, not from the Angles read from the
            ' file.
            Return mFirst_Spawn.GetMesh.Look
        End Get

    End Property

#End Region

End Class
