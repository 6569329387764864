' Part of the stand-in for the XNA Framework 3.1 (which does not run here): RenderState, SamplerState(+Collection)
' and TextureCollection. They only keep what they are given and hand it back; nothing is drawn with them.
Namespace Microsoft.Xna.Framework.Graphics

    Public NotInheritable Class RenderState
        Friend Sub New()
        End Sub

        Public Property AlphaBlendEnable As Boolean
        Public Property SourceBlend As Blend = Blend.One
        Public Property DestinationBlend As Blend = Blend.Zero
        Public Property AlphaBlendOperation As BlendFunction = BlendFunction.Add
        Public Property SeparateAlphaBlendEnabled As Boolean
        Public Property AlphaSourceBlend As Blend = Blend.One
        Public Property AlphaDestinationBlend As Blend = Blend.Zero
        Public Property AlphaTestEnable As Boolean
        ''' <summary>
        ''' AlphaFunction starts at 0, which is no named member here, whereas XNA starts it at
        ''' CompareFunction.Always.
        ''' </summary>
        Public Property AlphaFunction As CompareFunction
        Public Property ReferenceAlpha As Integer
        Public Property DepthBufferEnable As Boolean = True
        Public Property DepthBufferWriteEnable As Boolean = True
        Public Property CullMode As CullMode = CullMode.CullCounterClockwiseFace
        Public Property PointSpriteEnable As Boolean
        Public Property PointSize As Single = 1.0F
    End Class

    Public NotInheritable Class SamplerState
        Friend Sub New()
        End Sub

        Public Property AddressU As TextureAddressMode = TextureAddressMode.Wrap
        Public Property AddressV As TextureAddressMode = TextureAddressMode.Wrap
        ''' <summary>
        ''' MagFilter and MinFilter start at 0 (no filtering) here, while Direct3D 9, under XNA,
        ''' starts both at point filtering.
        ''' </summary>
        Public Property MagFilter As TextureFilter
        Public Property MinFilter As TextureFilter
        Public Property MipFilter As TextureFilter
        Public Property MaxMipLevel As Integer
        Public Property MaxAnisotropy As Integer = 1
        Public Property MipMapLevelOfDetailBias As Single
    End Class

    Public NotInheritable Class SamplerStateCollection
        Private ReadOnly _states As New Dictionary(Of Integer, SamplerState)

        Friend Sub New()
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As SamplerState
            Get
                Dim state As SamplerState = Nothing
                If Not _states.TryGetValue(index, state) Then
                    state = New SamplerState()
                    _states(index) = state
                End If
                Return state
            End Get
        End Property
    End Class

    Public NotInheritable Class TextureCollection
        Private ReadOnly _textures As New Dictionary(Of Integer, Texture)

        Friend Sub New()
        End Sub

        Default Public Property Item(index As Integer) As Texture
            Get
                Dim t As Texture = Nothing
                _textures.TryGetValue(index, t)
                Return t
            End Get
            Set(value As Texture)
                _textures(index) = value
            End Set
        End Property
    End Class

End Namespace
