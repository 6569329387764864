' A spawned object that can only be built through Create, which fixes its spawn kind. When it
' loses its target it steers toward that target's position before the base handling runs, and it
' draws itself as one frustum-culled model draw.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class CulledSprite
    Inherits FadingObject

    Private heat As Single

    Private Sub New(index As Integer, owner As Ship, count As Integer, info As SpawnInfo)
        MyBase.New(SpawnData.SpawnKind25, index, owner, count, info)
    End Sub

    Friend Shared Function Create(index As Integer, owner As Ship, count As Integer, info As SpawnInfo) As CulledSprite
        Return New CulledSprite(index, owner, count, info)
    End Function

    ''' <summary>
    ''' With no target this only runs the base handling; otherwise the move happens first.
    ''' </summary>
    Protected Overrides Sub OnTargetLost()
        If _target IsNot Nothing Then
            MoveToward(_target.GetPosition())
        End If
        MyBase.OnTargetLost()
    End Sub

    Protected Overrides Sub DrawSegment(layer As Integer, culler As FrustumCuller)
        ' The model spins by -heat on all three axes before the world transform. HasPath() is the
        ' alpha-test flag, so the culler queues it at detail 1 or 0.25 depending on its
        ' preserveOrder mode.
        culler.QueueSphere(ModelInstance.GetBounds().ToBoundingSphere(), Definition._models(0).GetModel().InstancingEffect, Matrix.CreateFromYawPitchRoll(-heat, -heat, -heat) * GetWorldTransform(), GetTintColor(), False, HasPath())
    End Sub
End Class
