' Collects model instances with their world matrices and optional colour and alpha overrides, then
' draws them grouped by model so that each mesh part's buffers and effect setup are shared across
' the group. AddInstance appends into a growable array whose entry objects are reused after Reset.
' DrawAll sorts, draws and then resets, so entries must be added again for every frame. The name
' of the last bound texture is kept across calls to skip redundant texture binds.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Alneren.XNA.Graphics

Friend NotInheritable Class ModelBatch2
    Private _count As Integer
    ''' <summary>
    ''' Starts at 128 slots. Entries past _count are stale but are kept for reuse.
    ''' </summary>
    Private _entries As BatchEntry() = New BatchEntry(127) {}
    Private _lastTextureName As String = String.Empty

    Public Sub New()
    End Sub

    Public Function Draw(ByVal camera As Camera2) As Integer
        Return DrawAll(camera)
    End Function

    Public Function DrawAll(ByVal camera As Camera2) As Integer
        If _count = 0 Then
            Return 0
        End If
        ' The comparer orders by model hash code so that equal models become adjacent. The third
        ' argument is a length, so the range sorted is the first _count - 1 entries.
        Array.Sort(Of BatchEntry)(_entries, 0, _count - 1, New BatchEntry.EntryComparer())
        Dim device As GraphicsDevice = camera.Host().GraphicsDevice
        Dim current As BatchEntry = Nothing
        Dim groupStart As Integer = 0
        Dim drawn As Integer = 0
        ' Runs one step past the last entry so the final group is flushed at i = _count. Example
        ' with models A, A, B: at i = 2 the model changes, so entries 0 to 1 are drawn with A and
        ' groupStart becomes 2; at i = 3, entry 2 is drawn with B, giving drawn = 3.
        For i As Integer = 0 To _count
            If i = _count OrElse (current IsNot Nothing AndAlso current._model IsNot _entries(i)._model) Then
                For meshIndex As Integer = 0 To current._model.GetMeshes().Count - 1
                    Dim mesh As ModelMesh = current._model.GetMeshes()(meshIndex)
                    device.Indices = mesh.IndexBuffer
                    For partIndex As Integer = 0 To mesh.MeshParts.Count - 1
                        Dim part As ModelMeshPart = mesh.MeshParts(partIndex)
                        Dim effect As BasicEffect = CType(part.Effect, BasicEffect)
                        effect.Projection = camera.Projection()
                        effect.View = camera.View()
                        device.VertexDeclaration = part.VertexDeclaration
                        device.Vertices(0).SetSource(mesh.VertexBuffer, part.StreamOffset, part.VertexStride)
                        ' Texture binding is skipped whenever the name matches the previous one,
                        ' even across different groups and calls.
                        If Not String.Equals(_lastTextureName, effect.Texture.Name) Then
                            device.Textures(0) = effect.Texture
                            _lastTextureName = effect.Texture.Name
                        End If
                        For entryIndex As Integer = groupStart To i - 1
                            effect.World = _entries(entryIndex)._world
                            ' Overrides are only written when present, so an entry without one
                            ' inherits whatever the effect held from the previous entry.
                            If _entries(entryIndex)._diffuseColor.HasValue Then
                                effect.DiffuseColor = _entries(entryIndex)._diffuseColor.Value.ToVector3()
                            End If
                            If _entries(entryIndex)._alphaValue.HasValue Then
                                effect.Alpha = _entries(entryIndex)._alphaValue.Value
                            End If
                            effect.Begin(SaveStateMode.None)
                            For passIndex As Integer = 0 To effect.CurrentTechnique.Passes.Count - 1
                                Dim pass As EffectPass = effect.CurrentTechnique.Passes(passIndex)
                                pass.Begin()
                                device.DrawIndexedPrimitives(PrimitiveType.TriangleList, part.BaseVertex, 0, part.NumVertices, part.StartIndex, part.PrimitiveCount)
                                pass.End()
                            Next
                            effect.End()
                        Next
                    Next
                Next
                drawn += i - groupStart
                groupStart = i
            End If
            If i < _entries.Length Then
                current = _entries(i)
            End If
        Next
        Reset()
        Return drawn
    End Function

    Public Sub Add(ByVal model As CModel, ByVal world As Matrix)
        AddInstance(model, world, Nothing, Nothing)
    End Sub

    Public Sub AddInstance(ByVal model As CModel, ByVal world As Matrix, ByVal diffuseColor As Color?, ByVal alphaValue As Single?)
        ' Grows by doubling when full: at _count = 128 the upper bound is 127, so the array
        ' becomes 256 slots with the old entries copied to the front.
        If _count > _entries.GetUpperBound(0) Then
            Dim oldEntries As BatchEntry() = CType(_entries.Clone(), BatchEntry())
            _entries = New BatchEntry(oldEntries.Length * 2 - 1) {}
            oldEntries.CopyTo(_entries, 0)
        End If
        ' Slots left from before a Reset are overwritten in place rather than reallocated.
        If _entries(_count) Is Nothing Then
            _entries(_count) = New BatchEntry(model, world, diffuseColor, alphaValue)
        Else
            _entries(_count)._model = model
            _entries(_count)._world = world
            _entries(_count)._diffuseColor = diffuseColor
            _entries(_count)._alphaValue = alphaValue
        End If
        _count += 1
    End Sub

    Public Sub Reset()
        _count = 0
    End Sub

    Public NotInheritable Class BatchEntry
        Public _model As CModel
        Public _world As Matrix
        Public _diffuseColor As Color?
        Public _alphaValue As Single?

        Public Sub New(ByVal model As CModel, ByVal world As Matrix, ByVal diffuseColor As Color?, ByVal alphaValue As Single?)
            _model = model
            _world = world
            _diffuseColor = diffuseColor
            _alphaValue = alphaValue
        End Sub

        Public NotInheritable Class EntryComparer
            Implements IComparer(Of BatchEntry)

            Public Sub New()
            End Sub

            Private Function Compare(ByVal x As BatchEntry, ByVal y As BatchEntry) As Integer Implements IComparer(Of BatchEntry).Compare
                If x Is Nothing AndAlso y Is Nothing Then
                    Return 0
                End If
                ' Null entries sort after all non-null ones.
                If x Is Nothing AndAlso y IsNot Nothing Then
                    Return 1
                End If
                If x IsNot Nothing And y Is Nothing Then
                    Return -1
                End If
                Return x._model.GetHashCode().CompareTo(y._model.GetHashCode())
            End Function
        End Class
    End Class
End Class
