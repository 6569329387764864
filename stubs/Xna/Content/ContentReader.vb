' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ContentReader, which reads back what the
' stand-in's ContentWriter wrote. ReadObject reads a Boolean "not Nothing" flag and then the object: the few XNA types the
' project's readers ask for in the layout ContentWriter writes them, and a project type through the reader the content
' names (else the project's own ContentTypeReader(Of T), or its New(ContentReader) constructor).
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework.Content

    Public NotInheritable Class ContentReader
        Inherits IO.BinaryReader

        Private ReadOnly _manager As ContentManager
        Private ReadOnly _assetName As String

        Friend Sub New(manager As ContentManager, stream As IO.Stream, assetName As String)
            MyBase.New(stream)
            _manager = manager
            _assetName = assetName
        End Sub

        Public ReadOnly Property ContentManager As ContentManager
            Get
                Return _manager
            End Get
        End Property

        Friend ReadOnly Property AssetName As String
            Get
                Return _assetName
            End Get
        End Property

        ''' <summary>The device of the content manager (Nothing when there is none).</summary>
        Private ReadOnly Property Device As GraphicsDevice
            Get
                If _manager Is Nothing Then Return Nothing
                Return _manager.Device
            End Get
        End Property

        Public Function ReadObject(Of T)() As T
            Dim value As Object = ReadObjectOf(GetType(T))
            If value Is Nothing Then Return Nothing
            Return DirectCast(value, T)
        End Function

        ''' <summary>Reads the resource where it stands (ContentWriter writes shared resources in place, as WriteObject
        ''' does) and hands it to fixup, unless it is Nothing.</summary>
        Public Sub ReadSharedResource(Of T)(fixup As Action(Of T))
            If fixup Is Nothing Then Throw New ArgumentNullException("fixup")
            Dim value As Object = ReadObjectOf(GetType(T))
            If value IsNot Nothing Then fixup(DirectCast(value, T))
        End Sub

        Private Function ReadObjectOf(type As Type) As Object
            If Not ReadBoolean() Then Return Nothing
            Return ReadValue(type)
        End Function

        ''' <summary>
        ''' Reads one value of the type (without the flag). Layouts: Vector3 as 3 Singles; VertexElement as Int16 stream,
        ''' Int16 offset, Int32 format, Int32 method, Int32 usage, Byte usage index; an array as an Int32 count and then
        ''' each element (value types bare, others flagged); VertexDeclaration as its VertexElement array; VertexBuffer as
        ''' an Int32 byte count and the bytes; IndexBuffer as an Int32 count and one Int32 per index (kept as 16-bit indices
        ''' when all fit); an Effect (a material) as its effect file name, an Int32 texture count and per texture two
        ''' strings, read and then stood for by a blank effect; String, Integer, Single, Boolean, Matrix, TimeSpan, List,
        ''' Dictionary and Model as ContentWriter writes them. Any other type is a project type (ReadProjectValue).
        ''' </summary>
        Friend Function ReadValue(type As Type) As Object
            If type Is GetType(Vector3) Then
                Return New Vector3(ReadSingle(), ReadSingle(), ReadSingle())
            ElseIf type Is GetType(String) Then
                Return ReadString()
            ElseIf type Is GetType(Integer) Then
                Return ReadInt32()
            ElseIf type Is GetType(Single) Then
                Return ReadSingle()
            ElseIf type Is GetType(Boolean) Then
                Return ReadBoolean()
            ElseIf type Is GetType(Matrix) Then
                Return ReadMatrix()
            ElseIf type Is GetType(TimeSpan) Then
                Return New TimeSpan(ReadInt64())
            ElseIf type.IsGenericType AndAlso type.GetGenericTypeDefinition() Is GetType(List(Of )) Then
                Dim items As IList = DirectCast(Activator.CreateInstance(type), IList)
                For i As Integer = 1 To ReadCount()
                    items.Add(ReadItem(type.GetGenericArguments()(0)))
                Next
                Return items
            ElseIf type.IsGenericType AndAlso type.GetGenericTypeDefinition() Is GetType(Dictionary(Of ,)) Then
                Dim entries As IDictionary = DirectCast(Activator.CreateInstance(type), IDictionary)
                For i As Integer = 1 To ReadCount()
                    entries.Add(ReadItem(type.GetGenericArguments()(0)), ReadItem(type.GetGenericArguments()(1)))
                Next
                Return entries
            ElseIf type Is GetType(Model) Then
                Return ReadModel()
            ElseIf type Is GetType(VertexElement) Then
                Return New VertexElement(ReadInt16(), ReadInt16(), CType(ReadInt32(), VertexElementFormat), CType(ReadInt32(), VertexElementMethod), CType(ReadInt32(), VertexElementUsage), ReadByte())
            ElseIf type.IsArray Then
                Return ReadArray(type.GetElementType())
            ElseIf type Is GetType(VertexDeclaration) Then
                Return New VertexDeclaration(Device, DirectCast(ReadArray(GetType(VertexElement)), VertexElement()))
            ElseIf type Is GetType(VertexBuffer) Then
                Return ReadVertexBuffer()
            ElseIf type Is GetType(IndexBuffer) Then
                Return ReadIndexBuffer()
            ElseIf type Is GetType(Effect) Then
                ReadString()
                For i As Integer = 1 To ReadCount()
                    ReadString()
                    ReadString()
                Next
                Return New Effect(Device)
            End If
            Return ReadProjectValue(type)
        End Function

        Private Function ReadCount() As Integer
            Dim count As Integer = ReadInt32()
            If count < 0 Then Throw New IO.InvalidDataException("Negative count in " & _assetName & ".")
            Return count
        End Function

        Private Function ReadArray(elementType As Type) As Array
            Dim count As Integer = ReadCount()
            Dim items As Array = Array.CreateInstance(elementType, count)
            For i As Integer = 0 To count - 1
                items.SetValue(ReadItem(elementType), i)
            Next
            Return items
        End Function

        ''' <summary>An item of an array, list or dictionary: a value type bare, anything else flagged.</summary>
        Private Function ReadItem(itemType As Type) As Object
            Return If(itemType.IsValueType, ReadValue(itemType), ReadObjectOf(itemType))
        End Function

        Private Function ReadMatrix() As Matrix
            Return New Matrix(ReadSingle(), ReadSingle(), ReadSingle(), ReadSingle(), ReadSingle(), ReadSingle(), ReadSingle(), ReadSingle(),
                              ReadSingle(), ReadSingle(), ReadSingle(), ReadSingle(), ReadSingle(), ReadSingle(), ReadSingle(), ReadSingle())
        End Function

        ''' <summary>A model in the layout ModelContent.Write writes (bones, meshes with their parts, then the Tag).</summary>
        Private Function ReadModel() As Model
            Dim bones As New List(Of ModelBone)
            For i As Integer = 0 To ReadCount() - 1
                Dim name As String = ReadString()
                Dim parent As Integer = ReadInt32()
                bones.Add(New ModelBone(name, i, ReadMatrix(), If(parent < 0, Nothing, bones(parent))))
            Next
            Dim meshes As New List(Of ModelMesh)
            For i As Integer = 1 To ReadCount()
                Dim name As String = ReadString()
                Dim bone As ModelBone = bones(ReadInt32())
                Dim sphere As New BoundingSphere(DirectCast(ReadValue(GetType(Vector3)), Vector3), ReadSingle())
                Dim vertices As VertexBuffer = ReadObject(Of VertexBuffer)()
                Dim indices As IndexBuffer = ReadObject(Of IndexBuffer)()
                Dim parts As New List(Of ModelMeshPart)
                For j As Integer = 1 To ReadCount()
                    Dim streamOffset As Integer = ReadInt32(), baseVertex As Integer = ReadInt32(), vertexCount As Integer = ReadInt32()
                    Dim startIndex As Integer = ReadInt32(), triangleCount As Integer = ReadInt32(), stride As Integer = ReadInt32()
                    Dim declaration As New VertexDeclaration(Device, ReadObject(Of VertexElement())())
                    parts.Add(New ModelMeshPart(streamOffset, baseVertex, vertexCount, startIndex, triangleCount, stride, declaration, ReadObject(Of Effect)()))
                Next
                meshes.Add(New ModelMesh(name, bone, sphere, vertices, indices, parts))
            Next
            Dim model As New Model(bones, meshes)
            model.Tag = ReadObject(Of Object)()
            Return model
        End Function

        Private Function ReadVertexBuffer() As VertexBuffer
            Dim count As Integer = ReadCount()
            Dim data As Byte() = ReadBytes(count)
            If data.Length < count Then Throw New IO.EndOfStreamException()
            Dim buffer As New VertexBuffer(Device, count, BufferUsage.None)
            buffer.SetData(data)
            Return buffer
        End Function

        Private Function ReadIndexBuffer() As IndexBuffer
            Dim count As Integer = ReadCount()
            Dim indices(count - 1) As Integer
            Dim sixteenBits As Boolean = True
            For i As Integer = 0 To count - 1
                indices(i) = ReadInt32()
                If indices(i) < 0 OrElse indices(i) > UShort.MaxValue Then sixteenBits = False
            Next
            If sixteenBits Then
                Dim buffer As New IndexBuffer(Device, GetType(UShort), count, BufferUsage.None)
                buffer.SetData(Array.ConvertAll(indices, Function(index) CUShort(index)))
                Return buffer
            End If
            Dim wide As New IndexBuffer(Device, GetType(Integer), count, BufferUsage.None)
            wide.SetData(indices)
            Return wide
        End Function

        ''' <summary>
        ''' A project type. The content first names how to read it (ContentWriter writes the name its writer's
        ''' GetRuntimeReader gives, or the type's own name for an object written field by field): the named reader, or the
        ''' named type's fields in turn. A name that names no class (the game's hidden strings read as tokens here) leaves
        ''' the type's own ContentTypeReader, else its New(ContentReader) constructor.
        ''' </summary>
        Private Function ReadProjectValue(type As Type) As Object
            Dim named As Type = ProjectTypes.ClassNamed(ReadString())
            If named IsNot Nothing AndAlso GetType(ContentTypeReader).IsAssignableFrom(named) Then
                Return DirectCast(Activator.CreateInstance(named, nonPublic:=True), ContentTypeReader).ReadValue(Me, Nothing)
            ElseIf named IsNot Nothing AndAlso type.IsAssignableFrom(named) Then
                Dim value As Object = Activator.CreateInstance(named, nonPublic:=True)
                For Each field As FieldInfo In ProjectTypes.SerializedFields(named)
                    field.SetValue(value, ReadObjectOf(field.FieldType))
                Next
                Return value
            End If
            Dim reader As ContentTypeReader = ContentTypeReader.FindReader(type)
            If reader IsNot Nothing Then Return reader.ReadValue(Me, Nothing)
            Dim constructor As ConstructorInfo = type.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, {GetType(ContentReader)}, Nothing)
            If constructor Is Nothing Then
                Throw New NotSupportedException("The stand-in ContentReader has no way to read " & type.FullName & " (no ContentTypeReader and no New(ContentReader)).")
            End If
            Try
                Return constructor.Invoke(New Object() {Me})
            Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Throw
            End Try
        End Function
    End Class

End Namespace
