''' <summary>TZMap reading the shipped map, and its public calls.</summary>
Public Class TZMapTests

    ''' <summary>
    ''' The media folder beside the test binaries holds the map file and the textures it names.
    ''' </summary>
    Private Shared ReadOnly Media As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "media")
    ''' <summary>
    ''' One shared map serves every test, so meshes loaded here need distinct names, such as "box
    ''' (7)" and "box (8)".
    ''' </summary>
    Private Shared ReadOnly Map As New TZMap(IO.Path.Combine(Media, "map", "cross_tube4.ema"), Media)

    <Fact>
    Public Sub The_map_loads_meshes_materials_texture_maps_spawns_and_lights_keeping_the_first_of_each()
        ' Meshes are found by their file name followed by an index in brackets.
        Dim tube As Mesh.TZMesh = Map.GetMesh("cross_tube.x (0)")
        Assert.Equal(New Vector3(10, 0, -10), tube.Position)
        Assert.Equal(New Vector3(0, 45, 0), tube.Angles)
        Assert.Equal(New Vector3(0.5, 0.5, 0.5), Map.GetMesh("crate.x (2)").Scale)
        Assert.Equal(CByte(2), Map.GetMesh("pillar.x (1)").Physic_Type)
        Assert.Equal(1, tube.Physic_Mass)
        ' Only the first material of the tube is checked field by field.
        Dim m As Mesh.TZMaterial = tube.Material(0)
        Assert.Equal(Color.FromArgb(255, 64, 64, 64), m.Ambient)
        Assert.Equal(Color.FromArgb(255, 200, 180, 160), m.Diffuse)
        Assert.Equal(Color.FromArgb(255, 0, 0, 0), m.Emissive)
        Assert.Equal(Color.FromArgb(255, 255, 255, 255), m.Specular)
        Assert.Equal(40, m.SpecularSharpness)
        Assert.True(m.Specular_Enable)
        Assert.Equal("Parallax", m.Technique)
        ' Assert.Same checks that the material holds the very texture objects the map stores under
        ' those names, not copies.
        Assert.Same(Map.GetTexture("stone"), m.DiffuseMap)
        Assert.Same(Map.GetTexture("stone_normal"), m.NormalMap)
        Assert.Same(Map.GetTexture("metal_gloss"), m.GlossMap)
        ' The map holds two spawns, and the camera starts at the first.
        Assert.Equal(New Vector3(0, 5, 0), Map.Cam_Position)
        Dim lamp As Light.TZLight = First_Light(Map)
        Assert.Equal(50, lamp.Range)
        Assert.Equal(0.05F, lamp.Attenuation1)
        Assert.Equal(60, lamp.OuterConeAngle)
        Assert.Equal(Color.FromArgb(255, 255, 240, 200), lamp.Diffuse)
        Assert.Equal(New Vector3(0, -1, 0), lamp.Direction)
        Assert.Equal(CByte(1), lamp.Type)
    End Sub

    <Fact>
    Public Sub A_shader_is_made_once_and_found_again_by_name_and_a_blank_one_leaves_none()
        Dim tube As Mesh.TZMesh = Map.GetMesh("cross_tube.x (0)")
        Assert.NotNull(tube.Material(0).Shader)
        ' Both materials of the tube hold the same shader object.
        Assert.Same(tube.Material(0).Shader, tube.Material(1).Shader)
        ' The shader is found again by the name "bump.fx(0)" in the manager's single instance.
        Assert.Same(Shader.TZShaderManager.GetInstance.GetShader("bump.fx(0)"), tube.Material(0).Shader)
        ' A material with a blank shader has Nothing.
        Assert.Null(Map.GetMesh("pillar.x (1)").Material(0).Shader)
    End Sub

    <Fact>
    Public Sub Height_maps_turn_parallax_on_unless_empty_cobblestones_with_their_own_values_and_other_kinds_are_ignored()
        Dim tube As Mesh.TZMesh = Map.GetMesh("cross_tube.x (0)")
        ' A loaded height map turns parallax on and takes the offset and step given in the map
        ' file.
        Assert.True(tube.Material(0).Parallax_Enable)
        Assert.Equal(0.005F, tube.Material(0).Parallax_Offset)
        Assert.Equal(12, tube.Material(0).Parallax_Step)
        Assert.Same(Map.GetTexture("empty_height"), tube.Material(1).HeightMap)
        ' A height map named "empty_height" is stored but leaves parallax off.
        Assert.False(tube.Material(1).Parallax_Enable)
        Dim box As Mesh.TZMesh = Map.Load_Mesh("box.x", "box (8)")
        Map.SetMeshTexture(box, 0, "HeightMap", Map.GetTexture("stone"))
        Assert.True(box.Material(0).Parallax_Enable)
        ' Setting a height map in code turns parallax on, but the step stays 0 instead of the
        ' map's 12.
        Assert.Equal(0, box.Material(0).Parallax_Step)
        ' The "SpecularMap" kind changes neither the diffuse map nor the height map.
        Map.SetMeshTexture(box, 1, "SpecularMap", Map.GetTexture("stone"))
        Assert.Null(box.Material(1).DiffuseMap)
        Assert.Null(box.Material(1).HeightMap)
    End Sub

    <Fact>
    Public Sub A_map_with_bare_LF_line_endings_is_one_line_and_fails_before_loading_anything()
        Dim file As String = IO.Path.GetTempFileName
        ' Without a CR, the whole text reads as one line.
        IO.File.WriteAllText(file, "Textures\lf_only" & vbLf & "File:lf.dds" & vbLf)
        ' The test expects an IndexOutOfRangeException when the constructor reads this single
        ' line.
        Assert.Throws(Of IndexOutOfRangeException)(Function() New TZMap(file, Media))
        Assert.Null(Map.GetTexture("lf_only"))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Public_calls_load_and_find_meshes_and_textures_give_the_spawn_and_move_the_camera()
        Dim box As Mesh.TZMesh = Map.Load_Mesh("box.x", "box (7)")
        Assert.Same(box, Map.GetMesh("box (7)"))
        Assert.Null(Map.GetTexture("no such texture"))
        ' Add, AddToScene and Occlusion are checked only for running without an exception.
        Map.Add(box)
        Map.AddToScene(box)
        Map.Occlusion()
        Assert.Same(Map.GetScene.Physic, Map.Nt)
        ' The spawn's angles 0|-45|0 turn its look half way to the left.
        Assert.InRange(Map.Cam_Look.X, -0.71, -0.7)
        Assert.InRange(Map.Cam_Look.Z, 0.7, 0.71)
        Dim cam As New Scene.TZCamera("test")
        Map.Init_Cam(cam)
        cam.Physic_Total_Rot = New Vector3(0, 0, 2)
        cam.Physic_SpeedVel = 30
        Map.Physics_Update(0.5)
        ' Starting at the spawn (0,5,0), a speed of 30 over 0.5 seconds moves the camera 15 along
        ' Z.
        Assert.Equal(New Vector3(0, 5, 15), cam.Position)
    End Sub

End Class
