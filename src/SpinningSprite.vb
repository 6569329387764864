' A FadingObject of kind SpawnKind28 that tumbles about all three axes; its spin angle advances
' only in OnTargetLost and is read by DrawSegment.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class SpinningSprite
    Inherits FadingObject

    Private aVar_angle As Single

    Private Sub New(ByVal aiQuantityMax As Integer, ByVal aShip As Ship, ByVal aiIndex As Integer, ByVal aSpawnInfo As SpawnInfo)
        MyBase.New(SpawnData.SpawnKind28, aiQuantityMax, aShip, aiIndex, aSpawnInfo)

    End Sub

    Public Overloads Shared Function Create(ByVal aiQuantityMax As Integer, ByVal aShip As Ship, ByVal aiIndex As Integer, ByVal aSpawnInfo As SpawnInfo) As SpinningSprite
        Return New SpinningSprite(aiQuantityMax, aShip, aiIndex, aSpawnInfo)
    End Function

    Protected Overrides Sub UpdateIdleMotion()
        MyBase.UpdateIdleMotion()

    End Sub

    Protected Overrides Sub OnTargetLost()
        ' Advances 0.05 per call and wraps by subtracting 6.28, so the angle stays under about one
        ' turn.
        aVar_angle += 0.05F
        If aVar_angle > 6.28F Then aVar_angle -= 6.28F

        ' With no target it calls SeekNearestSector; otherwise it calls SeekWithLead with the
        ' target's position and _offset, and the base handling runs after either.
        If _target Is Nothing Then
            SeekNearestSector()
        Else
            SeekWithLead(_target.GetPosition(), _offset)
        End If

        MyBase.OnTargetLost()

    End Sub

    Protected Overloads Overrides Sub DrawSegment(ByVal aiIndex As Integer, ByVal aCuller As FrustumCuller)
        ' One angle drives yaw, pitch and roll, and the spin is multiplied before
        ' GetDrawTransform, so the model turns about its own origin.
        aCuller.QueueSphere(ModelInstance.GetBounds().ToBoundingSphere(), Definition._models(aiIndex).GetModel().InstancingEffect, Matrix.CreateFromYawPitchRoll(aVar_angle, aVar_angle, aVar_angle) * GetDrawTransform(), GetTintColor(), False, HasPath())

    End Sub

End Class
