' Queues model instances during a frame and draws them grouped by model. Add and AddWithColor
' store a model, transform and optional tint in a reusable array of BatchItem slots that doubles
' when full. Flush sorts the queued slots and gathers each run of the same model into parallel
' transform and color lists. It issues one Draw per run with the camera matrices and the current
' depth, then resets the queue. RenderWithDepth sets that depth before flushing, and the depth
' stays for later Flush calls.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' Collects model instances during a frame and draws them in batches, one draw per model.
''' </summary>
Friend NotInheritable Class InstanceBatcher

#Region "Fields"

    Public _depth As Single
    Private _count As Integer
    ''' <summary>
    ''' Slots past _count keep their old BatchItem objects so AddWithColor can overwrite them
    ''' instead of allocating new ones.
    ''' </summary>
    Private _items(127) As BatchItem
    ''' <summary>
    ''' Scratch lists cleared after every Draw, so they hold only one model's run at a time.
    ''' </summary>
    Private _transforms As New List(Of Matrix)(128)
    Private _colors As New List(Of Vector4)(128)

#End Region

    Public Function RenderWithDepth(ByVal camera As Camera2, ByVal depth As Single) As Integer
        _depth = depth
        Return Flush(camera)
    End Function

    ''' <summary>
    ''' Draws all queued instances, grouped by model, and returns the number drawn.
    ''' </summary>
    Public Function Flush(ByVal camera As Camera2) As Integer
        If _count = 0 Then
            Return 0
        End If

        ' Only the first _count slots are sorted, so stale items beyond the queue stay out of the
        ' draw.
        Array.Sort(_items, 0, _count, New BatchItem.BatchItemComparer())

        Dim drawn As Integer = 0
        ' Runs to _count inclusive: the extra pass, i = _count, flushes the final run.
        For i As Integer = 0 To _count
            ' On the first pass the lists are empty, so AndAlso never reads _items(-1). With
            ' sorted models A, A, B, passes 0 and 1 collect A. Pass 2 draws two A instances and
            ' collects B, and pass 3 draws B and returns 3.
            If i = _count OrElse _transforms.Count > 0 AndAlso _items(i - 1)._model IsNot _items(i)._model Then
                _items(i - 1)._model.Draw(_transforms, _colors, _depth, camera.View(), camera.Projection())
                drawn += _transforms.Count
                _transforms.Clear()
                _colors.Clear()
                If i = _count Then
                    Exit For
                End If
            End If

            _transforms.Add(_items(i)._transform)
            ' Items without a tint get Vector4.One, full white.
            If Not _items(i)._tint.HasValue Then
                _colors.Add(Vector4.One)
            Else
                _colors.Add(_items(i)._tint.Value.ToVector4())
            End If
        Next

        Reset()
        Return drawn
    End Function

    Public Sub Add(ByVal model As InstancedMeshSet, ByVal transform As Matrix)
        AddWithColor(model, transform, Nothing)
    End Sub

    Public Sub AddWithColor(ByVal model As InstancedMeshSet, ByVal transform As Matrix, ByVal tint As Color?)
        'Grow the list when it is full
        If _count > _items.GetUpperBound(0) Then
            Dim oldItems As BatchItem() = CType(_items.Clone(), BatchItem())
            _items = New BatchItem(oldItems.Length * 2 - 1) {}
            oldItems.CopyTo(_items, 0)
        End If

        If _items(_count) Is Nothing Then
            _items(_count) = New BatchItem(model, transform, tint)
        Else
            _items(_count)._model = model
            _items(_count)._transform = transform
            _items(_count)._tint = tint
        End If
        _count += 1
    End Sub

    Public Sub Reset()
        _count = 0
    End Sub

    Public NotInheritable Class BatchItem
        Public _model As InstancedMeshSet
        Public _transform As Matrix
        Public _tint As Color?
        Public _alphaOverride As Single?

        Public Sub New(ByVal model As InstancedMeshSet, ByVal transform As Matrix, ByVal tint As Color?)
            _model = model
            _transform = transform
            _tint = tint
        End Sub

        ''' <summary>
        ''' Orders items by model, then by tint, with empty items last.
        ''' </summary>
        Public NotInheritable Class BatchItemComparer
            Implements IComparer(Of BatchItem)

            Private Function Compare(ByVal x As BatchItem, ByVal y As BatchItem) As Integer Implements IComparer(Of BatchItem).Compare
                ' Nothing slots sort after every item, so empty slots land past the filled ones.
                If x Is Nothing AndAlso y Is Nothing Then
                    Return 0
                End If
                If x Is Nothing AndAlso y IsNot Nothing Then
                    Return 1
                End If
                If Not (x Is Nothing) And y Is Nothing Then
                    Return -1
                End If

                Dim hashX As Integer = x._model.GetHashCode()
                Dim result As Integer = hashX.CompareTo(y._model.GetHashCode())
                If result = 0 Then
                    ' Items sharing a model hash are then ordered by tint hash; an absent tint
                    ' hashes to 0.
                    Return x._tint.GetHashCode().CompareTo(y._tint.GetHashCode())
                End If
                Return result
            End Function
        End Class
    End Class

End Class
