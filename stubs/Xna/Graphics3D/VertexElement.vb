' Part of the stand-in for the XNA Framework 3.1 (which does not run here): VertexElement and its enums (XNA's numbers).
Namespace Microsoft.Xna.Framework.Graphics

    Public Enum VertexElementFormat
        [Single] = 0
        Vector2 = 1
        Vector3 = 2
        Vector4 = 3
        Color = 4
    End Enum

    Public Enum VertexElementMethod
        [Default] = 0
    End Enum

    Public Enum VertexElementUsage
        Position = 0
        Normal = 3
        TextureCoordinate = 5
        Tangent = 6
        Binormal = 7
        Color = 10
    End Enum

    ''' <summary>One field of a vertex: which stream, where in the vertex, its format and meaning.</summary>
    Public Structure VertexElement
        Private ReadOnly _stream As Short
        Private ReadOnly _offset As Short
        Private ReadOnly _format As VertexElementFormat
        Private ReadOnly _method As VertexElementMethod
        Private ReadOnly _usage As VertexElementUsage
        Private ReadOnly _usageIndex As Byte

        Public Sub New(stream As Short, offset As Short, elementFormat As VertexElementFormat, elementMethod As VertexElementMethod, elementUsage As VertexElementUsage, usageIndex As Byte)
            _stream = stream
            _offset = offset
            _format = elementFormat
            _method = elementMethod
            _usage = elementUsage
            _usageIndex = usageIndex
        End Sub

        ''' <summary>
        ''' These properties are Friend and read-only here, while XNA 3.1's VertexElement offers
        ''' Stream, Offset, format, method, usage and UsageIndex as public properties that can also
        ''' be set.
        ''' </summary>
        Friend ReadOnly Property Stream As Short
            Get
                Return _stream
            End Get
        End Property

        Friend ReadOnly Property Offset As Short
            Get
                Return _offset
            End Get
        End Property

        Friend ReadOnly Property VertexElementFormat As VertexElementFormat
            Get
                Return _format
            End Get
        End Property

        Friend ReadOnly Property VertexElementMethod As VertexElementMethod
            Get
                Return _method
            End Get
        End Property

        Friend ReadOnly Property VertexElementUsage As VertexElementUsage
            Get
                Return _usage
            End Get
        End Property

        Friend ReadOnly Property UsageIndex As Byte
            Get
                Return _usageIndex
            End Get
        End Property

        ''' <summary>Bytes the element takes in the vertex.</summary>
        Friend ReadOnly Property SizeInBytes As Integer
            Get
                Select Case _format
                    Case Global.Microsoft.Xna.Framework.Graphics.VertexElementFormat.Single, Global.Microsoft.Xna.Framework.Graphics.VertexElementFormat.Color
                        Return 4
                    Case Global.Microsoft.Xna.Framework.Graphics.VertexElementFormat.Vector2
                        Return 8
                    Case Global.Microsoft.Xna.Framework.Graphics.VertexElementFormat.Vector3
                        Return 12
                    Case Else
                        Return 16
                End Select
            End Get
        End Property
    End Structure

End Namespace
