' Draws an array of point-sprite vertices with one of two loaded effects that share one texture.
' The caller fills Vertices and calls Draw with a camera. Draw switches the device to point
' sprites, destination blend One and no depth writes, then runs every pass of the chosen effect
' over the array. Afterwards it writes part of the render state back. Changing the vertex count
' reallocates the array, and PointVertex gives the layout that the vertex declaration describes to
' the device.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Public NotInheritable Class PointSpriteBatch
    Private _vertexDeclaration As Graphics.VertexDeclaration
    ''' <summary>
    ''' Public so callers write positions, tints and sizes directly. Its length equals the particle
    ''' count given to the constructor or to SetVertexCount.
    ''' </summary>
    Public Vertices() As PointVertex

    Private _texture As Graphics.Texture2D
    Private _useSecondaryEffect As Boolean
    Private _pointSize As Single = 64

    Private _primaryEffect, _secondaryEffect As Graphics.Effect
    Private _particleCount As Integer
    Private _content As Content.ContentManager
    Private _graphicsManager As GraphicsDeviceManager
    Private _device As GraphicsDevice
    Private _game As DebugDrawGame

    Public Sub New(ByVal graphics_ As DebugDrawGame, ByVal tex_ As Graphics.Texture2D, ByVal numparticles_ As Integer, ByVal depthswitch_ As Boolean)
        _game = graphics_
        _content = graphics_.Content
        _graphicsManager = graphics_.Graphics
        _particleCount = numparticles_
        _texture = tex_
        _useSecondaryEffect = depthswitch_

        _device = _graphicsManager.GraphicsDevice
        ' Built once from PointVertex.Elements on the graphics manager's device. Draw assigns it
        ' to the device before drawing.
        _vertexDeclaration = New Graphics.VertexDeclaration(_device, PointVertex.Elements)

        'load effect
        _primaryEffect = _content.Load(Of Graphics.Effect)(StringResolver.Lookup(1016147593))
        _secondaryEffect = _content.Load(Of Graphics.Effect)(StringResolver.Lookup(1016147624))

        ' Any failure while setting the texture on either effect is swallowed, so construction
        ' still goes on to allocate the vertices.
        Try
            _primaryEffect.Parameters(StringResolver.Lookup(1016147525)).SetValue(_texture)
            _secondaryEffect.Parameters(StringResolver.Lookup(1016147525)).SetValue(_texture)
        Catch

        End Try

        AllocateVertices()
    End Sub


    Public Function GetUseSecondaryEffect() As Boolean
        Return _useSecondaryEffect
    End Function
    Public Sub SetUseSecondaryEffect(ByVal value_ As Boolean)
        _useSecondaryEffect = value_
    End Sub

    Public Function GetVertexCount() As Integer
        Return Vertices.Length
    End Function
    ''' <summary>
    ''' Reallocating discards every existing vertex and refills the array with defaults.
    ''' </summary>
    Public Sub SetVertexCount(ByVal value_ As Integer)
        _particleCount = value_
        AllocateVertices()
    End Sub

    Private Sub AllocateVertices()
        ' ReDim sizes the array to exactly _particleCount elements. A count of zero gives an empty
        ' array.
        ReDim Vertices(_particleCount - 1)
        For i As Integer = 0 To Vertices.Length - 1
            ' Each default vertex sits at the origin, is white, and has all four Extra components
            ' at 512, which is what the sprite size reads.
            Vertices(i) = New PointVertex(Vector3.Zero, Color.White, 512)
        Next
    End Sub

    Public Sub Draw(ByVal camera_ As Camera2)
        ' Point-sprite, point-size, blend, alpha-test and depth-write states are captured first.
        ' The reset section writes back point-sprite enable, point size, alpha-blend enable,
        ' destination blend and depth write.
        Dim pss As Boolean = _device.RenderState.PointSpriteEnable
        Dim sp As Single = _device.RenderState.PointSize

        Dim ABE_ As Boolean = _device.RenderState.AlphaBlendEnable
        Dim ABO_ As Graphics.BlendFunction = _device.RenderState.AlphaBlendOperation
        Dim OSB As Graphics.Blend = _device.RenderState.SourceBlend
        Dim ODB As Graphics.Blend = _device.RenderState.DestinationBlend
        Dim SeparateAlphaBlend As Boolean = _device.RenderState.SeparateAlphaBlendEnabled

        Dim ATE As Boolean = _device.RenderState.AlphaTestEnable
        Dim AF As Graphics.CompareFunction = _device.RenderState.AlphaFunction
        Dim RA As Integer = _device.RenderState.ReferenceAlpha

        Dim DBWE As Boolean = _device.RenderState.DepthBufferWriteEnable

        '========================================================================
        '| Render State
        '========================================================================
        If (_device.RenderState.PointSpriteEnable = False) Then
            _device.RenderState.PointSpriteEnable = True
        End If

        ' enable alpha blending
        _device.RenderState.AlphaBlendEnable = True
        ' A destination factor of One adds each sprite onto what is already drawn. The source
        ' factor is left as the device had it.
        _device.RenderState.DestinationBlend = Graphics.Blend.One

        ' disable z-buffer write
        _device.RenderState.DepthBufferWriteEnable = False

        '========================================================================
        '| Begin Drawing
        '========================================================================
        _device.VertexDeclaration = _vertexDeclaration

        ' View times projection, in that order, takes world positions to clip space. Both effects
        ' receive this product below.
        Dim v_ As Matrix = camera_.View * camera_.Projection

        Dim effect_ As Graphics.Effect = Nothing

        ' Only the secondary effect also gets the projection alone and the viewport height, on top
        ' of the combined matrix.
        If (_useSecondaryEffect) Then
            effect_ = _secondaryEffect

            effect_.Parameters(StringResolver.Lookup(1016147567)).SetValue(camera_.Projection)
            effect_.Parameters(StringResolver.Lookup(1016147580)).SetValue(camera_.Viewport.Height)
        Else
            effect_ = _primaryEffect
        End If

        effect_.Parameters(StringResolver.Lookup(1016147465)).SetValue(v_)

        effect_.Begin()

        ' Every pass of the current technique draws the whole vertex array once.
        For i As Integer = 0 To effect_.CurrentTechnique.Passes.Count - 1
            effect_.CurrentTechnique.Passes(i).Begin()

            ' At 15000 vertices or more, drawing is split into three calls of about Length \ 3. Example:
            ' 15000 gives 5000 each, starting at 0, 5000 and 10000. (2 * Length) \ 3 is evaluated
            ' left to right.
            If (Me.Vertices.Length >= 15000) Then
                _device.DrawUserPrimitives(Of PointVertex) _
                    (Graphics.PrimitiveType.PointList, Vertices, 0, Vertices.Length \ 3)
                _device.DrawUserPrimitives(Of PointVertex) _
                    (Graphics.PrimitiveType.PointList, Vertices, Vertices.Length \ 3, 2 * Vertices.Length \ 3 - Vertices.Length \ 3)
                ' The last call takes whatever is left, so any remainder lands there. For example,
                ' 15001 vertices give counts of 5000, 5000 and 5001.
                _device.DrawUserPrimitives(Of PointVertex) _
                    (Graphics.PrimitiveType.PointList, Vertices, 2 * Vertices.Length \ 3, Vertices.Length - 2 * Vertices.Length \ 3)
            Else
                _device.DrawUserPrimitives(Of PointVertex) _
                    (Graphics.PrimitiveType.PointList, Me.Vertices, 0, Me.Vertices.Length)
            End If

            effect_.CurrentTechnique.Passes(i).End()
        Next

        effect_.End()

        '========================================================================
        '| Reset State
        '========================================================================
        _device.RenderState.PointSpriteEnable = pss
        _device.RenderState.PointSize = sp

        _device.RenderState.AlphaBlendEnable = ABE_

        _device.RenderState.DestinationBlend = ODB

        _device.RenderState.DepthBufferWriteEnable = DBWE
    End Sub

    ''' <summary>
    ''' Only Position (offset 0), Tint (offset 12) and Extra (offset 16) are declared to the device.
    ''' GetStride returns 44.
    ''' </summary>
    Public Structure PointVertex
        Public Position As Vector3
        Public Tint As Color
        Public Extra As Vector4
        Public Flags As Integer
        Public Direction As Vector3

        Public Sub New(ByVal position_ As Vector3, ByVal color_ As Color, ByVal timealive_ As Single)
            Position = position_
            Tint = color_
            ' Extra is set to 512 on all four components whatever is passed in. SetSpriteSize
            ' changes it afterwards.
            Extra = New Vector4(512, 512, 512, 512)
            Flags = 0
            Direction = Vector3.Right
        End Sub

        ''' <summary>
        ''' Position is a 12-byte Vector3, so Tint starts at 12. Tint is a 4-byte packed Color, so
        ''' Extra starts at 16. Extra reaches the shader as texture coordinate 0.
        ''' </summary>
        Public Shared ReadOnly Elements() As Graphics.VertexElement = _
            New Graphics.VertexElement() { _
                New Graphics.VertexElement(0, 0, Graphics.VertexElementFormat.Vector3, _
                                           Graphics.VertexElementMethod.Default, _
                                           Graphics.VertexElementUsage.Position, 0), _
                New Graphics.VertexElement(0, 12, Graphics.VertexElementFormat.Color, _
                                           Graphics.VertexElementMethod.Default, _
                                           Graphics.VertexElementUsage.Color, 0), _
                New Graphics.VertexElement(0, 16, _
                                           Graphics.VertexElementFormat.Vector4, _
                                           Graphics.VertexElementMethod.Default, _
                                           Graphics.VertexElementUsage.TextureCoordinate, 0) _
            }

        ''' <summary>
        ''' Reads only Extra.X. SetSpriteSize keeps all four components equal, so after it any of
        ''' them gives the same value.
        ''' </summary>
        Public Function GetSpriteSize() As Single
            Return Extra.X
        End Function
        Public Sub SetSpriteSize(ByVal value_ As Single)
            Extra.X = value_
            Extra.Y = value_
            Extra.Z = value_
            Extra.W = value_
        End Sub

        Public Shared Function GetStride() As Integer
            Return 44
        End Function

        ''' <summary>
        ''' Equality compares Position, Tint and Extra. Flags and
        ''' Direction take no part.
        ''' </summary>
        Public Shared Operator <>(ByVal a As PointVertex, ByVal b As PointVertex) As Boolean
            Return Not (a = b)
        End Operator
        Public Shared Operator =(ByVal a As PointVertex, ByVal b As PointVertex) As Boolean
            Return a.Position = b.Position AndAlso a.Tint = b.Tint AndAlso a.Extra = b.Extra
        End Operator
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is PointVertex AndAlso Me = DirectCast(obj, PointVertex)
        End Function
        Public Overrides Function GetHashCode() As Integer
            ' Only fields that equality compares feed the hash, so equal vertices always hash
            ' alike.
            Return Position.GetHashCode Or Tint.GetHashCode Or GetSpriteSize.GetHashCode() Or Extra.GetHashCode
        End Function
        Public Overrides Function ToString() As String
            Return Position.ToString
        End Function
    End Structure
End Class
