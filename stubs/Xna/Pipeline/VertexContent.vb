' Part of the stand-in for the XNA Framework 3.1 (which does not run here): VertexContent, the vertices of a geometry
' batch: a position index per vertex plus named data channels, and the packing of them into a vertex buffer.
Imports Microsoft.Xna.Framework.Content.Pipeline.Processors
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework.Content.Pipeline.Graphics

    Public NotInheritable Class VertexContent
        Private ReadOnly _geometry As GeometryContent
        Private ReadOnly _positionIndices As New VertexChannel(Of Integer)("PositionIndices")
        Private ReadOnly _channels As VertexChannelCollection

        Friend Sub New(geometry As GeometryContent)
            _geometry = geometry
            _channels = New VertexChannelCollection(Me)
        End Sub

        ''' <summary>For each vertex, the index of its position in the mesh's Positions.</summary>
        Public ReadOnly Property PositionIndices As VertexChannel(Of Integer)
            Get
                Return _positionIndices
            End Get
        End Property

        Public ReadOnly Property Channels As VertexChannelCollection
            Get
                Return _channels
            End Get
        End Property

        Public ReadOnly Property VertexCount As Integer
            Get
                Return _positionIndices.Count
            End Get
        End Property

        ''' <summary>Adds a vertex at the given mesh position; its channel values start at their defaults.</summary>
        Public Function Add(positionIndex As Integer) As Integer
            _positionIndices.AddValue(positionIndex)
            For Each channel As VertexChannel In _channels.All
                channel.AddDefault()
            Next
            Return _positionIndices.Count - 1
        End Function

        ''' <summary>
        ''' Packs the vertices into bytes: the position (Vector3) first, then each channel in order whose name is a
        ''' vertex usage (Normal, TextureCoordinate, Color, Binormal, Tangent, each with its index) and whose values
        ''' are Single, Vector2, Vector3, Vector4 or Color; other channels (such as Weights) stay out of the buffer.
        ''' </summary>
        Public Sub CreateVertexBuffer(<Global.System.Runtime.InteropServices.Out> ByRef vertexBuffer As VertexBufferContent, <Global.System.Runtime.InteropServices.Out> ByRef vertexElements As VertexElement(), targetPlatform As TargetPlatform)
            Dim mesh As MeshContent = _geometry.Parent
            If mesh Is Nothing Then Throw New InvalidOperationException("The geometry does not belong to a mesh, so it has no positions.")

            Dim elements As New List(Of VertexElement)
            Dim packed As New List(Of VertexChannel)
            Dim offset As Integer = 0
            elements.Add(New VertexElement(0, 0, VertexElementFormat.Vector3, VertexElementMethod.Default, VertexElementUsage.Position, 0))
            offset = 12
            For Each channel As VertexChannel In _channels.All
                Dim usage As VertexElementUsage
                Dim usageIndex As Integer
                If Not VertexChannelNames.TryGetUsage(channel.Name, usage, usageIndex) Then Continue For
                Dim format As VertexElementFormat
                Dim size As Integer
                If Not VertexChannel.TryGetFormat(channel.ElementType, format, size) Then
                    Throw New InvalidContentException(String.Format("Vertex channel {0} holds {1}, which cannot go into a vertex buffer.", channel.Name, channel.ElementType.Name))
                End If
                elements.Add(New VertexElement(0, CShort(offset), format, VertexElementMethod.Default, usage, CByte(usageIndex)))
                packed.Add(channel)
                offset += size
            Next

            Using stream As New IO.MemoryStream(offset * VertexCount)
                Using writer As New IO.BinaryWriter(stream)
                    For i As Integer = 0 To VertexCount - 1
                        Dim position As Vector3 = mesh.Positions(_positionIndices(i))
                        writer.Write(position.X)
                        writer.Write(position.Y)
                        writer.Write(position.Z)
                        For Each channel As VertexChannel In packed
                            channel.WriteValue(writer, i)
                        Next
                    Next
                End Using
                vertexBuffer = New VertexBufferContent(stream.ToArray())
            End Using
            vertexElements = elements.ToArray()
        End Sub
    End Class

    ''' <summary>The named channels of a VertexContent, each holding one value per vertex.</summary>
    Public NotInheritable Class VertexChannelCollection
        Private ReadOnly _vertices As VertexContent
        Private ReadOnly _channels As New List(Of VertexChannel)

        Friend Sub New(vertices As VertexContent)
            _vertices = vertices
        End Sub

        Friend ReadOnly Property All As IEnumerable(Of VertexChannel)
            Get
                Return _channels
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return _channels.Exists(Function(c) c.Name = name)
        End Function

        ''' <summary>Adds a channel with one value per vertex (all defaults when channelData is Nothing).</summary>
        Public Function Add(Of T)(name As String, channelData As IEnumerable(Of T)) As VertexChannel(Of T)
            If name Is Nothing Then Throw New ArgumentNullException(NameOf(name))
            If Contains(name) Then Throw New ArgumentException("A channel named " & name & " already exists.", NameOf(name))
            Dim channel As New VertexChannel(Of T)(name)
            If channelData Is Nothing Then
                For i As Integer = 1 To _vertices.VertexCount
                    channel.AddDefault()
                Next
            Else
                For Each value As T In channelData
                    channel.AddValue(value)
                Next
                If channel.Count <> _vertices.VertexCount Then
                    Throw New ArgumentException(String.Format("The channel has {0} values for {1} vertices.", channel.Count, _vertices.VertexCount), NameOf(channelData))
                End If
            End If
            _channels.Add(channel)
            Return channel
        End Function
    End Class

    ''' <summary>One named value per vertex.</summary>
    Public MustInherit Class VertexChannel
        Private ReadOnly _name As String

        Friend Sub New(name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public MustOverride ReadOnly Property Count As Integer

        Friend MustOverride ReadOnly Property ElementType As Type
        Friend MustOverride Sub AddDefault()
        Friend MustOverride Sub WriteValue(writer As IO.BinaryWriter, index As Integer)

        ''' <summary>The vertex format and byte size of a channel's value type, if it can go into a vertex buffer.</summary>
        Friend Shared Function TryGetFormat(type As Type, ByRef format As VertexElementFormat, ByRef size As Integer) As Boolean
            ' Only Single, Vector2, Vector3, Vector4 and Color map to a vertex format in this
            ' stub. XNA also packs channels holding packed vector types such as Byte4 or Short2.
            ' Here any such channel with a usage name makes CreateVertexBuffer throw
            ' InvalidContentException.
            If type Is GetType(Single) Then
                format = VertexElementFormat.Single : size = 4
            ElseIf type Is GetType(Vector2) Then
                format = VertexElementFormat.Vector2 : size = 8
            ElseIf type Is GetType(Vector3) Then
                format = VertexElementFormat.Vector3 : size = 12
            ElseIf type Is GetType(Vector4) Then
                format = VertexElementFormat.Vector4 : size = 16
            ElseIf type Is GetType(Color) Then
                format = VertexElementFormat.Color : size = 4
            Else
                Return False
            End If
            Return True
        End Function
    End Class

    Public NotInheritable Class VertexChannel(Of T)
        Inherits VertexChannel

        Private ReadOnly _values As New List(Of T)

        Friend Sub New(name As String)
            MyBase.New(name)
        End Sub

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _values.Count
            End Get
        End Property

        Default Public Property Item(index As Integer) As T
            Get
                Return _values(index)
            End Get
            Set(value As T)
                _values(index) = value
            End Set
        End Property

        Friend Overrides ReadOnly Property ElementType As Type
            Get
                Return GetType(T)
            End Get
        End Property

        Friend Sub AddValue(value As T)
            _values.Add(value)
        End Sub

        Friend Overrides Sub AddDefault()
            _values.Add(Nothing)
        End Sub

        Friend Overrides Sub WriteValue(writer As IO.BinaryWriter, index As Integer)
            Dim value As Object = _values(index)
            If TypeOf value Is Single Then
                writer.Write(CSng(value))
            ElseIf TypeOf value Is Vector2 Then
                Dim v As Vector2 = CType(value, Vector2)
                writer.Write(v.X) : writer.Write(v.Y)
            ElseIf TypeOf value Is Vector3 Then
                Dim v As Vector3 = CType(value, Vector3)
                writer.Write(v.X) : writer.Write(v.Y) : writer.Write(v.Z)
            ElseIf TypeOf value Is Vector4 Then
                Dim v As Vector4 = CType(value, Vector4)
                writer.Write(v.X) : writer.Write(v.Y) : writer.Write(v.Z) : writer.Write(v.W)
            ElseIf TypeOf value Is Color Then
                Dim c As Color = CType(value, Color)
                writer.Write(c.R) : writer.Write(c.G) : writer.Write(c.B) : writer.Write(c.A)
            End If
        End Sub
    End Class

    ''' <summary>The standard channel names: a usage name followed by its index, e.g. TextureCoordinate0.</summary>
    Public NotInheritable Class VertexChannelNames
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Only these five base names are decoded here, so a channel named such as BlendWeight0 or
        ''' BlendIndices0 counts as having no usage: CreateVertexBuffer skips it and it never
        ''' reaches the vertex buffer. XNA's VertexChannelNames also decodes those names as their
        ''' BlendWeight and BlendIndices usages.
        ''' </summary>
        Private Shared ReadOnly Usages As String() = {"Normal", "TextureCoordinate", "Color", "Binormal", "Tangent"}

        Public Shared Function TextureCoordinate(usageIndex As Integer) As String
            Return "TextureCoordinate" & usageIndex.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The skinning weights channel, Weights0.</summary>
        Public Shared Function Weights() As String
            Return "Weights0"
        End Function

        Friend Shared Function Normal(usageIndex As Integer) As String
            Return "Normal" & usageIndex.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Splits a channel name such as Normal0 into a vertex usage and its index.</summary>
        Friend Shared Function TryGetUsage(name As String, ByRef usage As VertexElementUsage, ByRef usageIndex As Integer) As Boolean
            For Each baseName As String In Usages
                If name.Length > baseName.Length AndAlso name.StartsWith(baseName, StringComparison.Ordinal) AndAlso
                   Integer.TryParse(name.Substring(baseName.Length), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, usageIndex) Then
                    Select Case baseName
                        Case "Normal" : usage = VertexElementUsage.Normal
                        Case "TextureCoordinate" : usage = VertexElementUsage.TextureCoordinate
                        Case "Color" : usage = VertexElementUsage.Color
                        Case "Binormal" : usage = VertexElementUsage.Binormal
                        Case Else : usage = VertexElementUsage.Tangent
                    End Select
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

End Namespace
