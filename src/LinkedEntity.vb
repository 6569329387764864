''' <summary>
''' Holds one linked SpaceObject. LinkEntity marks this object invulnerable before storing the
''' entity, and SetLinkedEntity runs non-null entities through ValidateTarget first.
''' </summary>
Friend Class LinkedEntity
    Inherits SpaceObject
    Protected _linkedEntity As SpaceObject

    Public Sub New()
    End Sub

    Friend Function GetLinkedEntity() As SpaceObject
        Return _linkedEntity
    End Function

    Friend Sub SetLinkedEntity(ByVal Entity As SpaceObject)
        If Entity IsNot Nothing Then
            ValidateTarget(Entity)
            If Entity Is Nothing Then Return
        End If
        _linkedEntity = Entity
    End Sub

    Friend Sub LinkEntity(ByVal Entity As SpaceObject)
        IsInvulnerable = True
        SetLinkedEntity(Entity)
    End Sub
End Class
