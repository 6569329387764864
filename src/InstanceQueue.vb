' Collects draw requests (material, world matrix, optional tint) in a growable array, then draws
' them in enqueue order. DrawQueued gathers each run of consecutive entries with the same material
' into parallel transform and tint lists and hands the run to that material's DrawBatch. It then
' resets the count, so the queue refills from empty for the next frame.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Partial Public NotInheritable Class InstanceQueue

    Private _count As Integer
    ''' <summary>
    ''' Starts with 128 slots. Only the first _count are live, and later slots may still hold
    ''' entries from an earlier frame.
    ''' </summary>
    Private _instances As QueuedInstance() = New QueuedInstance(127) {}
    Private _transforms As New List(Of Matrix)(128)
    Private _tints As New List(Of Vector4)(128)

    Public Function DrawQueued(ByVal camera As Camera2, ByVal factor As Single) As Integer
        If _count = 0 Then
            Return 0
        End If

        Dim device As GraphicsDevice = camera.Host().GraphicsDevice
        Dim drawn As Integer = 0
        Dim batches As Integer = 0
        Dim drawCalls As Integer = 0

        ' Runs one step past the last entry so the final run is flushed at i = _count. Example:
        ' materials A, A, B flush two transforms for A at i = 2 and one for B at i = 3, and the
        ' method returns 3. At i = 0 the transform list is empty, so _instances(i - 1) is never
        ' read.
        For i As Integer = 0 To _count
            If i = _count OrElse (_transforms.Count > 0 AndAlso _instances(i - 1).Material IsNot _instances(i).Material) Then
                _instances(i - 1).Material.DrawBatch(_transforms, _tints, factor, camera.View(), camera.Projection(), drawCalls)
                drawn += _transforms.Count
                batches += 1
                _transforms.Clear()
                _tints.Clear()
                If i = _count Then
                    Exit For
                End If
            End If

            _transforms.Add(_instances(i).Transform)
            ' An entry without a tint gets Vector4.One, so every transform has a tint at the same
            ' list position.
            If Not _instances(i).Tint.HasValue Then
                _tints.Add(Vector4.One)
            Else
                _tints.Add(_instances(i).Tint.Value.ToVector4())
            End If
        Next

        Clear()
        Return drawn
    End Function

    Public Sub Enqueue(ByVal material As InstancingBatch, ByVal transform As Matrix)
        Enqueue(material, transform, Nothing)
    End Sub

    ''' <summary>
    ''' The array doubles when full. A slot's old entry is replaced, and the new one has no depth.
    ''' </summary>
    Public Sub Enqueue(ByVal material As InstancingBatch, ByVal transform As Matrix, ByVal tint As Color?)
        ' Example: the 129th call finds all 128 slots full and grows the array to 256.
        If _count = _instances.Length Then Array.Resize(_instances, _instances.Length * 2)
        _instances(_count) = New QueuedInstance(material, transform, tint, Nothing)
        _count += 1
    End Sub

    Public Sub Clear()
        _count = 0
    End Sub

    Public NotInheritable Class QueuedInstance

        Public Material As InstancingBatch
        Public Transform As Matrix
        Public Tint As Color?
        Public Depth As Single?

        Public Sub New(ByVal batch As InstancingBatch, ByVal world As Matrix, ByVal tintColor As Color?, ByVal depthValue As Single?)
            Material = batch
            Transform = world
            Tint = tintColor
            Depth = depthValue
        End Sub

        Public NotInheritable Class QueuedInstanceComparer
            Implements IComparer(Of QueuedInstance)

            ''' <summary>
            ''' Orders entries by material hash code and puts null entries after all others, so a
            ''' sort with it places entries whose materials share a hash code next to each other.
            ''' </summary>
            Private Function Compare(ByVal x As QueuedInstance, ByVal y As QueuedInstance) As Integer Implements IComparer(Of QueuedInstance).Compare
                If x Is Nothing AndAlso y Is Nothing Then
                    Return 0
                End If
                If x Is Nothing AndAlso y IsNot Nothing Then
                    Return 1
                End If
                If Not x Is Nothing And y Is Nothing Then
                    Return -1
                End If
                Return x.Material.GetHashCode().CompareTo(y.Material.GetHashCode())
            End Function

        End Class

    End Class

End Class
