Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio

''' <summary>
''' Keeps a world centre, a box of full extents _size centred on it inside _spatialNode, and an
''' audio emitter. SetPosition keeps all three in step.
''' </summary>
Friend Class SpatialObject

#Region "Vars"

    ''' <summary>
    ''' Only SetPosition writes this, so the node's translation and the emitter position always
    ''' match it.
    ''' </summary>
    Private center As Vector3
    Protected _size As Vector3
    Protected _spatialNode As BoundsTransform
    Protected _emitter As AudioEmitter = New AudioEmitter

#End Region

#Region "Init"

    Friend Sub New(ByVal v As Vector3, ByVal t As Vector3)
        ' The box is centred on the local origin with full extents t. SetPosition supplies the
        ' world offset.
        _spatialNode = BoundsTransform.CreateFromShape(New OrientedBox(New Vector3(t.X * -0.5F, t.Y * -0.5F, t.Z * -0.5F), New Vector3(t.X * 0.5F, t.Y * 0.5F, t.Z * 0.5F)))
        ' This must come after _spatialNode is built, because SetPosition calls SetTransform on
        ' it. The emitter already exists from its field initializer.
        SetPosition(v)
        '*
        _size = t
    End Sub

    '* New
    Friend Sub New(ByVal v As Vector3, ByVal p As Integer)
        ' Builds a cube. With p = 4 the extents are (4, 4, 4), so the box spans v ± 2 on each
        ' axis.
        Me.New(v, New Vector3(p, p, p))
    End Sub

#End Region

#Region "Get & Sets"

    '* GetPosition
    Friend Function GetPosition() As Vector3
        Return center
    End Function

    '* SetPosition
    Friend Sub SetPosition(v As Vector3)
        '*
        center = v
        '*
        _spatialNode.SetTransform(Matrix.CreateTranslation(center))
        '*
        _emitter.Position = GetPosition()
    End Sub

    '* IsInView
    Friend Function IsInView(f As BoundingFrustum) As Boolean
        '*
        If f.Intersects(New BoundingBox(GetNode().GetShape().GetWorldMin(), GetNode().GetShape().GetWorldMax())) Then Return True
        ' When the box test misses, the node's bounds are tried as a sphere, then both world
        ' corners and the centre by containment. The first hit returns True.
        If f.Intersects(GetNode().GetBounds().ToBoundingSphere()) Then Return True
        If f.Contains(GetNode().GetShape().GetWorldMin()) <> ContainmentType.Disjoint Then Return True
        If f.Contains(GetNode().GetShape().GetWorldMax()) <> ContainmentType.Disjoint Then Return True
        If f.Contains(GetPosition()) <> ContainmentType.Disjoint Then Return True
        ' Reached only when all five tests miss the frustum.
        Return False
    End Function

    '* GetNode
    Friend Function GetNode() As BoundsTransform
        Return _spatialNode
    End Function

    '* GetSize
    Friend Function GetSize() As Vector3
        ' Holds the full extents given to the constructor, not the half extents the box is built
        ' from.
        Return _size
    End Function

    '* ContainsPoint
    Friend Function ContainsPoint(ByVal V As Vector3) As Boolean
        ' All faces are inclusive, so points on the boundary count as inside.
        Return GetNode().GetShape().GetWorldMin().X <= V.X AndAlso GetNode().GetShape().GetWorldMax().X >= V.X AndAlso
            GetNode().GetShape().GetWorldMin().Y <= V.Y AndAlso GetNode().GetShape().GetWorldMax().Y >= V.Y AndAlso
            GetNode().GetShape().GetWorldMin().Z <= V.Z AndAlso GetNode().GetShape().GetWorldMax().Z >= V.Z
    End Function

#End Region

End Class
