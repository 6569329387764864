' Draws a flat grid of vertices with the "Cables" effect, placed by a scale, a rotation and a
' translation. The constructor loads the effect and its diffuse texture. BuildMesh must run before
' Draw, because it creates the vertex buffer, index buffer and vertex declaration from the current
' grid size. The setters only store fields: a new grid size takes effect at the next BuildMesh,
' and every other value at the next Draw, which pushes all of them to the effect each frame. Each
' Get/Set pair feeds one effect parameter with a different name; for example, SetSpecularLevel
' feeds HeightCutoffHigh.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class WaterSurface

    ''' <summary>
    ''' Supplies the ContentManager and GraphicsDevice used for loading, creating buffers and
    ''' drawing.
    ''' </summary>
    Dim host_game As DebugDrawGame

    ' -- Rendering Constructs -- '
    Dim vertex_declaration As VertexDeclaration
    ''' <summary>
    ''' Nothing until BuildMesh has run; BuildMesh disposes the previous buffer before creating a
    ''' new one.
    ''' </summary>
    Dim vertex_buffer As VertexBuffer
    Dim index_buffer As IndexBuffer

    ''' <summary>
    ''' Field order and sizes must match VertexElements and VertexStride: 3 + 3 + 2 + 3 + 3 floats
    ''' at byte offsets 0, 12, 24, 32 and 44.
    ''' </summary>
    Structure WaterVertex
        Public _position As Vector3
        Public _normal As Vector3
        Public _textureCoordinate As Vector2
        Public _tangent As Vector3
        Public _binormal As Vector3

        ''' <summary>
        ''' 14 floats × 4 bytes = 56. The value sizes the vertex buffer and is also the stream
        ''' stride in Draw.
        ''' </summary>
        Public Shared VertexStride As Integer = 56

        Public Shared VertexElements() As VertexElement = _
            New VertexElement() {New VertexElement(0, 0, VertexElementFormat.Vector3, _
                                                   VertexElementMethod.[Default], VertexElementUsage.Position, 0), _
            New VertexElement(0, 12, VertexElementFormat.Vector3, VertexElementMethod.[Default], _
                              VertexElementUsage.Normal, 0), _
            New VertexElement(0, 24, VertexElementFormat.Vector2, VertexElementMethod.[Default], _
                              VertexElementUsage.TextureCoordinate, 0), _
            New VertexElement(0, 32, VertexElementFormat.Vector3, VertexElementMethod.[Default], _
                              VertexElementUsage.Tangent, 0), _
            New VertexElement(0, 44, VertexElementFormat.Vector3, VertexElementMethod.[Default], _
                              VertexElementUsage.Binormal, 0)}
    End Structure

    ' -- World Construct -- '
    Dim mi_width As Integer = 128
    ''' <summary>
    ''' The constructor replaces both 128 values with MAX_WIDTH and MAX_LENGTH.
    ''' </summary>
    Dim mi_length As Integer = 128

    ' World's Information.
    Dim vertices() As WaterVertex
    Dim av3_translation As Vector3
    Dim av3_size As Vector3
    ''' <summary>
    ''' Set to identity in the constructor. No setter exists, so Draw always applies this value
    ''' unchanged.
    ''' </summary>
    Dim av3_rotation As Quaternion

    ' Rendering Constructs
    Dim effect_cables As Effect
    Dim cables_filename As String

    ' -- Cable reactivity constructs -- '
    Dim mf_height As Single = 0.5F
    Dim mv2_texture_factor As Vector2 = New Vector2(4, 4)
    Dim mv2_scroll_speed As Vector2 = New Vector2(0, 0.05F)
    Dim mf_rate_of_growth As Single = 0.025F
    Dim mf_disp_control_mask_modifier As Single = 1.0F
    Dim mf_elevation_mask_modifier As Single = 1.0F

    ' Trivex
    Dim m_outside As Color = Color.Black
    Dim m_inside As Color = Color.SkyBlue
    Dim m_reactor_line As Color = Color.White

    ' Heat-related components.
    Dim mf_cutoff_high As Single = 0.5F
    ''' <summary>
    ''' It has no initializer, so it starts at 0.0, the same value ResetToDefaults gives it.
    ''' </summary>
    Dim mf_factor_high As Single
    Dim mf_cutoff_low As Single = 0.5F
    Dim mf_factor_low As Single = 0.1F

    ' --------- World Constants -------- '
    Const MAX_WIDTH As Integer = 256
    ''' <summary>
    ''' Only the constructor reads these; SetGridWidth and SetGridHeight accept any value.
    ''' </summary>
    Const MAX_LENGTH As Integer = 256


    ' ------------------------------------------------ '
    ' ------------- Constructor / Destructor --------- '
    ' ------------------------------------------------ '
    Public Sub New(ByVal game As DebugDrawGame, ByVal filename As String)
        host_game = game

        ' The grid starts at MAX_WIDTH × MAX_LENGTH. BuildMesh is not called here, so no buffers
        ' exist yet.
        mi_width = MAX_WIDTH
        mi_length = MAX_LENGTH

        av3_translation = New Vector3(0, 0, 0)
        av3_size = Vector3.One
        ' (0, 0, 0, 1) is the identity quaternion, so there is no rotation.
        av3_rotation = New Quaternion(0, 0, 0, 1)
        cables_filename = filename

        ' 1. Load necessary effect for terrain.
        InitializeEffect()
    End Sub
    ' -------- Constructor -------- '

    ' ------------------------------------------------ '
    ' -------------------- Access Calls -------------- '
    ' ------------------------------------------------ '
    ' -------- Translation -------- '
    Public Function GetPosition() As Vector3
        Return av3_translation
    End Function
    Public Sub SetPosition(ByVal vector As Vector3)
        av3_translation = vector
    End Sub
    ' -------- Height -------- '
    Public Function GetHeight() As Single
        ' Height is only the Y of the translation, so SetPosition and SetHeight overwrite each
        ' other's Y.
        Return av3_translation.Y
    End Function
    Public Sub SetHeight(ByVal height As Single)
        ' X and Z are kept, and only Y is replaced.
        av3_translation = New Vector3(av3_translation.X, height, av3_translation.Z)
    End Sub

    ' -------- Wave Height -------- '
    Public Function GetWaveHeight() As Single
        ' Sent to the effect as "CamPosition" in Draw.
        Return mf_height
    End Function
    Public Sub SetWaveHeight(ByVal value As Single)
        mf_height = value
    End Sub

    ' -------- UV Coordinates -------- '
    Public Function GetWaveScale() As Vector2
        ' Sent to the effect as "S_range".
        Return mv2_texture_factor
    End Function
    Public Sub SetWaveScale(ByVal factor_vector As Vector2)
        mv2_texture_factor = factor_vector
    End Sub

    ' -------- Scroll Speed -------- '
    Public Function GetWaveSpeed() As Vector2
        Return mv2_scroll_speed
    End Function
    Public Sub SetWaveSpeed(ByVal vector As Vector2)
        mv2_scroll_speed = vector
    End Sub

    ' -------- Rate of Growth -------- '
    Public Function GetNormalScale() As Single
        ' Sent to the effect as "GrowthRate".
        Return mf_rate_of_growth
    End Function
    Public Sub SetNormalScale(ByVal value As Single)
        mf_rate_of_growth = value
    End Sub

    ' -------- Display Control Map Modfication -------- '
    Public Function GetReflectivity() As Single
        ' Sent to the effect as "DispControlMask"; the transparency pair below feeds
        ' "ElevationMask".
        Return mf_disp_control_mask_modifier
    End Function
    Public Sub SetReflectivity(ByVal value As Single)
        mf_disp_control_mask_modifier = value
    End Sub

    ' -------- Elevation Map Modification -------- '
    Public Function GetTransparency() As Single
        Return mf_elevation_mask_modifier
    End Function
    Public Sub SetTransparency(ByVal value As Single)
        mf_elevation_mask_modifier = value
    End Sub

    ' -------- Outside Color -------- '
    Public Function GetDeepColor() As Color
        ' The three colors feed "Outside", "Inside" and "FeedLine" in that order.
        Return m_outside
    End Function
    Public Sub SetDeepColor(ByVal clr As Color)
        m_outside = clr
    End Sub

    ' -------- Inside Color -------- '
    Public Function GetShallowColor() As Color
        Return m_inside
    End Function
    Public Sub SetShallowColor(ByVal clr As Color)
        m_inside = clr
    End Sub

    ' -------- Reactor Color Separation -------- '
    Public Function GetFoamColor() As Color
        Return m_reactor_line
    End Function
    Public Sub SetFoamColor(ByVal clr As Color)
        m_reactor_line = clr
    End Sub

    ' -------- Cutoff High -------- '
    Public Function GetSpecularLevel() As Single
        ' The four height values feed HeightCutoffHigh, HeightFactorHigh, HeightCutoffLow and
        ' HeightFactorLow.
        Return mf_cutoff_high
    End Function
    Public Sub SetSpecularLevel(ByVal value As Single)
        mf_cutoff_high = value
    End Sub
    ' -------- Factor High -------- '
    Public Function GetDepthOffset() As Single
        Return mf_factor_high
    End Function
    Public Sub SetDepthOffset(ByVal value As Single)
        mf_factor_high = value
    End Sub
    ' -------- Cutoff Low -------- '
    Public Function GetRefractionStrength() As Single
        Return mf_cutoff_low
    End Function
    Public Sub SetRefractionStrength(ByVal value As Single)
        mf_cutoff_low = value
    End Sub
    ' -------- Factor Low -------- '
    Public Function GetEdgeFade() As Single
        Return mf_factor_low
    End Function
    Public Sub SetEdgeFade(ByVal value As Single)
        mf_factor_low = value
    End Sub

    ' -------- Length (Higher function) -------- '
    Public Function GetGridHeight() As Integer
        Return mi_length
    End Function
    Public Sub SetGridHeight(ByVal _length As Integer)
        ' Call BuildMesh after this and before the next Draw: Draw takes its vertex and triangle
        ' counts from mi_length, while the buffers still hold the old grid.
        mi_length = _length
    End Sub ' Does not modify terrain model itself.
    ' -------- Width (Higher function) -------- '
    Public Function GetGridWidth() As Integer
        Return mi_width
    End Function
    Public Sub SetGridWidth(ByVal _width As Integer)
        mi_width = _width
    End Sub ' Does not modify terrain model itself.

    ' -------- Size -------- '
    Public Function GetScale() As Vector3
        ' Applied first in the world matrix, before rotation and translation.
        Return av3_size
    End Function
    Public Sub SetScale(ByVal vector As Vector3)
        av3_size = vector
    End Sub


    ''' <summary>
    ''' Restores only the shading parameters to their field initializer values; position, scale,
    ''' rotation and grid size keep their current values.
    ''' </summary>
    Public Sub ResetToDefaults()
        mf_height = 0.5F
        mv2_texture_factor = New Vector2(4, 4)
        mv2_scroll_speed = New Vector2(0, 0.05F)
        mf_rate_of_growth = 0.025F
        mf_disp_control_mask_modifier = 1.0F
        mf_elevation_mask_modifier = 1
        m_outside = Color.Black
        m_inside = Color.SkyBlue
        m_reactor_line = Color.White
        mf_cutoff_high = 0.5F
        mf_factor_high = 0.0F
        mf_cutoff_low = 0.5F
        mf_factor_low = 0.1F
    End Sub

    ' ------------------------------------------------ ' 
    ' -------------------- Initialization ------------ ' 
    ' ------------------------------------------------ ' 
    Private Sub InitializeEffect()
        ' Initial Load of the effect file.
        effect_cables = host_game.Content.Load(Of Effect)("Cables")
        ' Load the cables and set the basic texture
        effect_cables.Parameters("DiffuseMap").SetValue(host_game.Content.Load(Of Texture2D)("Vec Cables"))
    End Sub

    ' -------- Generate World -------- '
    Public Sub BuildMesh()
        ' One vertex per grid point. ReDim without Preserve discards the previous array.
        ReDim vertices(mi_width * mi_length - 1)

        Dim cursor_x, cursor_y As Integer ' Loop through x to width, then y to length
        ' Vertex (x, y) is stored at index x + y × width with position (y, 0, x), so the x counter
        ' runs along world Z and the y counter along world X, one unit per step before scaling.
        For cursor_x = 0 To mi_width - 1

            For cursor_y = 0 To mi_length - 1

                ' This starts at the back point and sets a plane
                vertices(cursor_x + cursor_y * mi_width)._position = New Vector3(cursor_y, 0, cursor_x)
                ' Straight down is normal.
                vertices(cursor_x + cursor_y * mi_width)._normal = New Vector3(0.0F, -1.0F, 0.0F)
                ' Set the default map settings.
                vertices(cursor_x + cursor_y * mi_width)._textureCoordinate.X = CSng(cursor_x) / CSng(mi_width)
                ' Coordinates run from 0 to (n - 1) / n and never reach 1; with 128 columns, the
                ' last is 127/128 ≈ 0.992.
                vertices(cursor_x + cursor_y * mi_width)._textureCoordinate.Y = CSng(cursor_y) / CSng(mi_length)
            Next
        Next
        ' This generates the tangents. Here instead of in brackets above because of location.
        Dim i, j As Integer
        ' Width and length must each be at least 2, because every vertex reads a neighbour on both
        ' axes.
        For i = 0 To mi_width - 1
            For j = 0 To mi_length - 1
                If i <> 0 AndAlso i < mi_width - 1 Then
                    ' An interior tangent is the left neighbour minus the right, which is (0, 0,
                    ' -2) on this flat grid. The two edge cases use the one neighbour they have
                    ' and give (0, 0, -1). The vectors are not normalized.
                    vertices(i + j * mi_width)._tangent = vertices(i - 1 + j * mi_width)._position - vertices( _
                    i + 1 + j * mi_width)._position
                ElseIf i = 0 Then
                    vertices(i + j * mi_width)._tangent = vertices(i + j * mi_width)._position - vertices(i _
                                                        + 1 + j * mi_width)._position
                Else
                    vertices(i + j * mi_width)._tangent = vertices(i - 1 + j * mi_width)._position - vertices(i _
                                                                    + j * mi_width)._position
                End If

                If j <> 0 AndAlso j < mi_length - 1 Then
                    ' The same difference is taken along the y counter, giving (-2, 0, 0) inside
                    ' and (-1, 0, 0) on the first and last rows.
                    vertices(i + j * mi_width)._binormal = vertices(i + (j - 1) * mi_width)._position - _
                    vertices(i + (j + 1) * mi_width)._position
                ElseIf j = 0 Then
                    vertices(i + j * mi_width)._binormal = vertices(i + j * mi_width)._position - vertices(i + (j + 1) * mi_width)._position
                Else
                    vertices(i + j * mi_width)._binormal = vertices(i + (j - 1) * mi_width)._position - _
                                                                    vertices(i + j * mi_width)._position
                End If
            Next j
        Next i



        ' -------- Create the Vertex Array -------- '
        If vertex_buffer IsNot Nothing Then vertex_buffer.Dispose()
        ' The size is in bytes, 56 × width × length; 128 × 128 gives 917504.
        vertex_buffer = New VertexBuffer(host_game.GraphicsDevice, _
            WaterVertex.VertexStride * mi_width * mi_length, _
            BufferUsage.WriteOnly)
        ' Uploads the whole array, so the buffer must be rebuilt whenever the vertices change.
        vertex_buffer.SetData(vertices)

        ' -------- Create the association of indices for the triangle list -------- '
        Dim indexer((mi_width - 1) * (mi_length - 1) * 6 - 1) As Short
        ' (x IS RIGHT, z IS FOOT)
        For i = 0 To mi_width - 1 - 1
            ' One cell per (i, j), with i below width - 1 and j below length - 1. Cell (i, j)
            ' writes six indices starting at (i + j × (width - 1)) × 6.
            For j = 0 To mi_length - 1 - 1 'i = right, j = foot
                '0 0                                          ' 1 1
                '| \                                          '| \
                '-----  - then                                '-----
                '0 0                                          ' 1 1
                ' (bottom tri first, top tri second)
                indexer((i + j * (mi_width - 1)) * 6) = CShort(i + 1 + (j + 1) * mi_width)
                ' Let a = i + j × width be the cell's corner, with b = a + 1, c = a + width and d
                ' = c + 1. The two triangles are (d, b, a) and (d, a, c), sharing the diagonal
                ' from a to d.
                indexer((i + j * (mi_width - 1)) * 6 + 1) = CShort(i + 1 + j * mi_width)
                indexer((i + j * (mi_width - 1)) * 6 + 2) = CShort(i + j * mi_width)
                ' CShort throws OverflowException above 32767, so these writes succeed only while
                ' width × length ≤ 32768; 128 × 128 = 16384 fits.
                indexer((i + j * (mi_width - 1)) * 6 + 3) = CShort(i + 1 + (j + 1) * mi_width)
                indexer((i + j * (mi_width - 1)) * 6 + 4) = CShort(i + j * mi_width)
                indexer((i + j * (mi_width - 1)) * 6 + 5) = CShort(i + (j + 1) * mi_width)
            Next
        Next

        ' -------- Create Index Buffer -------- '
        If index_buffer IsNot Nothing Then index_buffer.Dispose()
        ' This is an element count, not bytes, and it matches the indexer's length of (width - 1)
        ' × (length - 1) × 6.
        index_buffer = New IndexBuffer(host_game.GraphicsDevice, GetType(Short), (mi_width - 1) * (mi_length - 1) _
                                       * 6, BufferUsage.WriteOnly)
        index_buffer.SetData(indexer)

        ' -------- Create Vertex Declaration -------- '
        If vertex_declaration IsNot Nothing Then vertex_declaration.Dispose()
        ' Built from the same element list as WaterVertex, so this layout agrees with the stride
        ' Draw uses.
        vertex_declaration = New VertexDeclaration(host_game.GraphicsDevice, _
                                                       WaterVertex.VertexElements)

    End Sub


    ' ------------------------------------------------ ' 
    ' -------------------- Rendering ----------------- ' 
    ' ------------------------------------------------ ' 

    ' Renders the terrain effect.
    Public Sub Draw(ByVal gt As GameTime, ByVal camera As Camera2)

        ' Sets the effect's time.
        UpdateTime(gt)

        ' Matrix calculations to be applied to the terrain.
        Dim world_matrix As Matrix = Matrix.CreateScale(av3_size) * Matrix.CreateFromQuaternion(av3_rotation) _
                                    * Matrix.CreateTranslation(av3_translation)


        ' XNA multiplies row vectors, so world comes first and projection last.
        Dim model_view_projection_matrix As Matrix = world_matrix * camera.View() * camera.Projection()
        Dim world_view_matrix As Matrix = world_matrix * camera.View()
        ' The inverse of the view is the camera's own world transform.
        Dim inverse_view_matrix As Matrix = Matrix.Invert(camera.View())

        ' These parameters set the shader constants so the color per vertex.
        effect_cables.Parameters("ModelViewProjectionMatrix").SetValue(model_view_projection_matrix)
        effect_cables.Parameters("ModelToWorldMap").SetValue(world_matrix)
        effect_cables.Parameters("ModelToViewMapCentric").SetValue(world_view_matrix)
        effect_cables.Parameters("WorldCentricToViewMap").SetValue(inverse_view_matrix)


        ' Each name must exist in the Cables effect; otherwise Parameters returns Nothing and the
        ' SetValue call fails.
        effect_cables.Parameters("CamPosition").SetValue(mf_height)
        effect_cables.Parameters("S_range").SetValue(mv2_texture_factor)
        effect_cables.Parameters("S_scroll").SetValue(mv2_scroll_speed)
        effect_cables.Parameters("GrowthRate").SetValue(mf_rate_of_growth)
        effect_cables.Parameters("DispControlMask").SetValue(mf_disp_control_mask_modifier)
        effect_cables.Parameters("ElevationMask").SetValue(mf_elevation_mask_modifier)
        ' Colors are passed as RGBA vectors with components from 0 to 1.
        effect_cables.Parameters("Outside").SetValue(m_outside.ToVector4)
        effect_cables.Parameters("Inside").SetValue(m_inside.ToVector4)
        effect_cables.Parameters("FeedLine").SetValue(m_reactor_line.ToVector4)
        effect_cables.Parameters("HeightCutoffHigh").SetValue(mf_cutoff_high)
        effect_cables.Parameters("HeightFactorHigh").SetValue(mf_factor_high)
        effect_cables.Parameters("HeightCutoffLow").SetValue(mf_cutoff_low)
        effect_cables.Parameters("HeightFactorLow").SetValue(mf_factor_low)

        ' Set device changes.
        host_game.GraphicsDevice.VertexDeclaration = vertex_declaration
        ' Stream 0 matches the stream index in every VertexElement, and the stride matches
        ' WaterVertex's 56 bytes.
        host_game.GraphicsDevice.Vertices(0).SetSource(vertex_buffer, 0, _
                                         WaterVertex.VertexStride)
        host_game.GraphicsDevice.Indices = index_buffer

        ' Iterates through the technique passes.
        effect_cables.Begin(SaveStateMode.SaveState)

        Dim cursor_pass As Integer
        For cursor_pass = 0 To effect_cables.CurrentTechnique.Passes.Count - 1
            ' Each pass draws the whole grid: width × length vertices and 2 triangles per cell. A
            ' 128 × 128 grid gives 16384 vertices and 32258 triangles.
            effect_cables.CurrentTechnique.Passes(cursor_pass).Begin()

            ' Draws the effect. 
            host_game.GraphicsDevice.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, mi_width * mi_length, _
                                                             0, (mi_width - 1) * (mi_length - 1) * 2)

            effect_cables.CurrentTechnique.Passes(cursor_pass).End()
        Next

        ' Ends the effect and restores the device state that Begin saved with
        ' SaveStateMode.SaveState.
        effect_cables.End()
    End Sub

    ' Sets the game's time to the render effect.
    Public Sub UpdateTime(ByVal gt As GameTime)
        ' TotalRealTime is wall-clock time since the game started. Draw calls this itself, so a
        ' separate call is needed only to update the time without drawing.
        effect_cables.Parameters("Time").SetValue(CType(gt.TotalRealTime.TotalSeconds, Single))
    End Sub

End Class ' WaterSurface
