' Keeps short-lived faded copies of space objects' models. AddEntities snapshots bounds, transform
' and tint per model into pooled entries, Advance ages them and releases each once its age passes
' 1, and Draw renders survivors faded by age after frustum culling. DrawAndClear releases every
' entry and empties the queue.
Imports Coniclysm.Graphics
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class FadingModelQueue

    Private NotInheritable Class FadingModelEntry : Inherits PoolableObject

        Friend _bounds As BoundingBox
        Friend _world As Matrix
        Friend _model As CEntityModel
        Friend _tint As Color
        ''' <summary>
        ''' Starts at 0 and is passed to DrawFaded as the fade amount; the entry is dropped once it
        ''' exceeds 1.
        ''' </summary>
        Friend _age As Single

        Friend _ageStep As Single

        Public Sub New()
            MyBase.New()
        End Sub

    End Class

    Private _particles As New List(Of FadingModelEntry)

    Friend Sub AddEntities(entity As SpaceObject)

        For i As Int32 = 0 To entity.GetDefinitionData()._models.Count - 1

            Dim p As FadingModelEntry = PoolableObject.Create(Of FadingModelEntry)(New Object() {})
            p._bounds = entity.GetModelInstance().GetShape().GetWorldBox()
            p._world = entity.GetWorldTransform()
            p._model = entity.GetDefinitionData()._models(i)
            p._tint = entity.GetTintColor()
            p._age = 0
            ' Projectiles age 0.25 per Advance, so they go on the fifth call (1.25), and are
            ' scaled by half in model space; others step 0.02 and last about 50 calls.
            If TypeOf entity Is Projectile Then
                p._ageStep = 0.25F
                p._world = Matrix.CreateScale(0.5F) * p._world
            Else
                p._ageStep = 0.02F
            End If

            _particles.Add(p)
        Next
    End Sub

    Public Sub New()
        MyBase.New()

    End Sub

    Friend Sub DrawAndClear()

        For i As Int32 = 0 To _particles.Count - 1
            _particles(i).Release()
        Next
        _particles.Clear()
    End Sub

    Friend Sub Advance()
        ' Walks backward so RemoveAt does not shift entries still to be visited.
        For i As Int32 = _particles.Count - 1 To 0 Step -1
            _particles(i)._age += _particles(i)._ageStep
            If _particles(i)._age > 1.0F Then
                _particles(i).Release()
                _particles.RemoveAt(i)
            End If
        Next
    End Sub

    Friend Sub Draw(cam As Camera2)
        Dim bf As BoundingFrustum = cam.GetFrustum()
        For i As Int32 = 0 To _particles.Count - 1
            If bf.Contains(_particles(i)._bounds) <> ContainmentType.Disjoint Then
                _particles(i)._model.DrawFaded(_particles(i)._tint, _particles(i)._age, _particles(i)._world, cam)
            End If
        Next
    End Sub


End Class
