' Collects model/transform pairs and draws them as instanced batches, with one model Draw call per
' run of consecutive items that share a model. Add appends into a growable array of reusable
' DrawItem objects. Draw orders the items, flushes each run's transforms with the camera's view
' and projection, and then resets the queue. The public lighting fields apply to every batch, and
' DrawScene overwrites the intensity before it draws.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class DrawBatcher
    ''' <summary>
    ''' The array starts with room for 128 items, and its DrawItem objects outlive Reset so that
    ''' later Adds overwrite them.
    ''' </summary>
    Private objectsToDraw(127) As DrawItem
    Private amountToDraw As Integer
    ''' <summary>
    ''' Scratch list holding the current run's transforms; it is passed to the model and cleared
    ''' after each flush.
    ''' </summary>
    Private hwInstanceCache As New List(Of Matrix)(128)

    Public _lightIntensity As Single = 1
    Public _lightDirection As Vector3 = Vector3.Down
    Public _ambient As Single = 0.25
    Public _diffuse As Single = 1

    Public Function DrawScene(ByVal camera As Camera2, ByVal intensity As Single) As Integer
        _lightIntensity = intensity
        Return Draw(camera)
    End Function

    Public Function Draw(ByVal camera As Camera2) As Integer
        ' The early exit also keeps the loop below from reading objectsToDraw(-1).
        If amountToDraw = 0 Then Return 0

        ' DepthComparer orders items by model hash and then by tint hash, so the run detection
        ' below sees equal models as neighbours.
        Array.Sort(objectsToDraw, 0, amountToDraw - 1, New DrawItem.DepthComparer)

        Dim device As GraphicsDevice = camera.Host().GraphicsDevice
        Dim drawn As Integer = 0
        Dim i As Integer = 0
        ' i runs one past the last item so that the final run is flushed. For example, with models
        ' A, A, B, the model changes at i=2 and A is drawn with two transforms; at i=3, B is drawn
        ' with one, and the method returns 3.
        Do While i <= amountToDraw
            ' The Count > 0 test keeps the first pass from comparing against item -1.
            If i = amountToDraw OrElse (hwInstanceCache.Count > 0 AndAlso objectsToDraw(i - 1)._model IsNot objectsToDraw(i)._model) Then
                objectsToDraw(i - 1)._model.Draw(hwInstanceCache, camera.View(), camera.Projection(), _lightIntensity, _lightDirection, _ambient, _diffuse)
                drawn += hwInstanceCache.Count
                hwInstanceCache.Clear()
                If i = amountToDraw Then Exit Do
            End If
            hwInstanceCache.Add(objectsToDraw(i)._transform)

            i += 1
        Loop

        ' Draw consumes the queue, so items must be added again before each later Draw.
        Reset()
        Return drawn
    End Function

    Public Sub Add(ByVal model As InstancedModel3, ByVal transform As Matrix)
        Add(model, transform, Nothing)
    End Sub

    Public Sub Add(ByVal model As InstancedModel3, ByVal transform As Matrix, ByVal tint As System.Nullable(Of Color))
        ' The array is full once amountToDraw passes its upper bound, and its capacity then
        ' doubles (for example, 128 to 256) with the existing items copied over.
        If amountToDraw > objectsToDraw.GetUpperBound(0) Then
            Dim previous() As DrawItem = CType(objectsToDraw.Clone, DrawItem())
            ReDim objectsToDraw(previous.Length * 2 - 1)
            previous.CopyTo(objectsToDraw, 0)
        End If

        ' Slots beyond the current count may still hold DrawItem objects from earlier rounds;
        ' these are reused instead of allocated again.
        If objectsToDraw(amountToDraw) Is Nothing Then
            objectsToDraw(amountToDraw) = New DrawItem(model, transform, tint)
        Else
            objectsToDraw(amountToDraw)._model = model
            objectsToDraw(amountToDraw)._transform = transform
            objectsToDraw(amountToDraw)._tint = tint
        End If

        amountToDraw += 1
    End Sub

    Public Sub Reset()
        amountToDraw = 0
    End Sub

    Private NotInheritable Class DrawItem
        Public _model As InstancedModel3
        Public _transform As Matrix
        Public _tint As System.Nullable(Of Color)

        Public Sub New(ByVal model As InstancedModel3, ByVal transform As Matrix, ByVal tint As System.Nullable(Of Color))
            _model = model
            _transform = transform
            _tint = tint
        End Sub

        Public NotInheritable Class DepthComparer : Implements IComparer(Of DrawItem)
            Private Function IComparer_Compare(ByVal x As DrawItem, ByVal y As DrawItem) As Integer Implements System.Collections.Generic.IComparer(Of DrawItem).Compare
                ' Nothing entries rank after non-Nothing ones.
                If x Is Nothing AndAlso y Is Nothing Then Return 0
                If x Is Nothing AndAlso y IsNot Nothing Then Return 1
                If x IsNot Nothing And y Is Nothing Then Return -1

                Dim hashX As Integer = x._model.GetHashCode
                Dim result As Integer = hashX.CompareTo(y._model.GetHashCode)
                If result = 0 Then
                    Return x._tint.GetHashCode.CompareTo(y._tint.GetHashCode)
                Else
                    Return result
                End If
            End Function
        End Class
    End Class
End Class
