' An enemy that, while idle in a sector, links with a hunter in the nearest star system of higher
' level, or else of lower level. Once linked, it holds still facing its partner while a charge
' counter rises each update. Arc particles appear with growing chance as the charge rises; at 160
' a cue plays, and at 200 both hunters are destroyed and a Tether is built between their two
' positions. The link drops when either hunter loses its sector or the partner dies, is disabled
' or is carried. TryCreate returns Nothing when the entity list is full.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class Hunter
    Inherits SpaceObject

    ''' <summary>
    ''' Spin angle in radians, wrapped near 2π and used by DrawSegment.
    ''' </summary>
    Private _spin As Single
    Private _partner As Hunter
    Private _chargeTime As Integer

    Private Sub New(ByVal gameWorld As World, ByVal position As Vector3, ByVal spawn As SpawnInfo)
        Initialize(gameWorld, position, SpawnData.SpawnKind10, spawn)
    End Sub

    Friend Shared Function TryCreate(ByVal gameWorld As World, ByVal position As Vector3, ByVal spawn As SpawnInfo) As Hunter
        If gameWorld.Entities.IsFull() Then
            Return Nothing
        End If
        Return New Hunter(gameWorld, position, spawn)
    End Function

    ''' <summary>
    ''' Links are always two-way. Both sides' charge times are reset.
    ''' </summary>
    Private Sub LinkWith(ByVal other As Hunter)
        _partner = other
        other._partner = Me
        _chargeTime = 0
        other._chargeTime = 0
    End Sub

    ''' <summary>
    ''' Clears the references on both sides but resets only this side's charge; the other side's
    ''' charge is reset on its next LinkWith.
    ''' </summary>
    Private Sub Unlink()
        If _partner IsNot Nothing Then
            _partner._partner = Nothing
            _partner = Nothing
            _chargeTime = 0
        End If
    End Sub

    Protected Overrides Sub UpdateIdleMotion()
        ' At 0.1 per update, a full turn takes about 63 updates.
        _spin += 0.1F
        If _spin > 6.28F Then
            _spin -= 6.28F
        End If
        ' With no sector, the hunter seeks the nearest one and drops any link.
        If GetSector() Is Nothing Then
            SeekNearestSector()
            Unlink()
            Return
        End If

        If _partner Is Nothing Then
            ' Searches only when IsCurrentWorldIndex and CanLink both hold, trying higher levels
            ' (1) before lower ones (-1).
            If IsCurrentWorldIndex() AndAlso CanLink() Then
                Dim other As Hunter = FindPartner(1)
                If other IsNot Nothing Then
                    LinkWith(other)
                Else
                    other = FindPartner(-1)
                    If other IsNot Nothing Then
                        LinkWith(other)
                    End If
                End If
            End If
            ' Unlinked hunters keep within half the sector's minimum size of its center.
            ArriveAt(GetSector().GetPosition(), GetSector().GetMinSize() * 0.5F)
        Else
            If Not _partner.IsAlive() OrElse _partner.CheckDisabled() OrElse _partner.GetCarrier() IsNot Nothing OrElse _partner.GetSector() Is Nothing Then
                Unlink()
                Return
            End If
            SetThrustForward(0.0F)
            Turn(_partner.GetPosition())

            ' The chance is charge/200, so at charge 100 each of the three tries fires with
            ' probability 0.5.
            Dim chance As Single = _chargeTime / 200.0F
            Dim arcLength As Integer = 0
            For index As Integer = 0 To 2
                If World.Random.NextDouble() <= chance Then
                    If arcLength = 0 Then
                        ' The arc length is computed once per update, on the first successful try,
                        ' as the distance / 512 truncated; 2000 units gives 3.
                        arcLength = CInt(Fix(Vector3.Distance(GetPosition(), _partner.GetPosition()) / 512.0F))
                    End If
                    Dim start As Vector3 = BoundingBoxHelper.RandomPointInside(World.Random, GetModelInstance().GetShape().GetWorldBox())
                    World.Particles.EmitWithDrift(start, VectorMath.Direction(GetPosition(), _partner.GetPosition()), 512.0F, ColorHelper.RandomColor(World.Random), True, arcLength)
                End If
            Next

            ' Each linked hunter advances its own counter, and whichever reaches 200 first ends
            ' the pair.
            _chargeTime += 1
            If _chargeTime = 160 Then
                ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016151444), Emitter, New AudioParameter() {})
            End If
            If _chargeTime >= 200 Then
                ' Strength is the combined health over twice this hunter's maximum, and the two
                ' Tether sizes are strength×512+512 and 4−4×strength; for health 30 and 50 with a
                ' maximum of 100, that is 0.4, 716.8 and 2.4.
                Dim strength As Single = CSng(GetHealth() + _partner.GetHealth()) / CSng(GetMaxHealth() * 2)
                Dim newTether As New Tether(GetSector(), GetPosition(), _partner.GetSector(), _partner.GetPosition(), New Color(CByte(World.Random.Next() Mod 256), CByte(World.Random.Next() Mod 256), CByte(World.Random.Next() Mod 256)), strength * 512.0F + 512.0F, 5.0F - (1.0F + strength * 4.0F))
                _partner.SetHealth(0, StringResolver.Lookup(1016151484))
                SetHealth(0, StringResolver.Lookup(1016151484))
                ' Both link references are cleared directly instead of through Unlink, since both
                ' hunters have just been set to zero health.
                _partner._partner = Nothing
                _partner = Nothing
                _chargeTime = 0
            End If
        End If
        MyBase.UpdateIdleMotion()
    End Sub

    ''' <summary>
    ''' Linking needs a sector, no partner, a position within 0.7 of the sector's minimum size from
    ''' its center, a position outside the sector's map field and every component's tether radius,
    ''' and no other linked hunter in the same sector.
    ''' </summary>
    Private Function CanLink() As Boolean
        If GetSector() Is Nothing Then
            Return False
        End If
        If _partner IsNot Nothing Then
            Return False
        End If
        ' Squared distances avoid a square root; the VB ^ operator yields a Double.
        If Vector3.DistanceSquared(GetPosition(), GetSector().GetPosition()) > (GetSector().GetMinSize() * 0.7F) ^ 2 Then
            Return False
        End If
        If GetSector()._mapField IsNot Nothing AndAlso Vector3.DistanceSquared(GetPosition(), GetSector()._mapField.GetPosition()) < GetSector()._mapField.GetRadius() * GetSector()._mapField.GetRadius() Then
            Return False
        End If
        For index As Integer = GetSector()._components.GetFirstIndex() To GetSector()._components.GetLastIndex()
            If GetSector()._components.GetAt(index) IsNot Nothing AndAlso Vector3.DistanceSquared(GetPosition(), GetSector()._components.GetAt(index).GetPosition()) <= GetSector()._components.GetAt(index).GetTether().Radius * GetSector()._components.GetAt(index).GetTether().Radius Then
                Return False
            End If
        Next
        Dim hunters As IList(Of SpaceObject) = GetSector()._occupants.GetOfKind(SpawnData.SpawnKind10)
        For index As Integer = 0 To hunters.Count - 1
            If hunters(index) IsNot Me AndAlso DirectCast(hunters(index), Hunter)._partner IsNot Nothing Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing if a component of this sector already anchors to a level in that direction.
    ''' Otherwise it picks the star system nearest in level in that direction (the first found wins
    ''' a tie) and returns its first hunter that passes CanLink; at level 3 with systems at 5 and 4
    ''' and direction 1, level 4 is chosen.
    ''' </summary>
    Private Function FindPartner(ByVal direction As Integer) As Hunter
        For index As Integer = GetSector()._components.GetFirstIndex() To GetSector()._components.GetLastIndex()
            If GetSector()._components.GetAt(index) IsNot Nothing AndAlso IsInDirection(direction, GetSector()._components.GetAt(index).GetOtherAnchor().GetSite().GetLevel()) Then
                Return Nothing
            End If
        Next

        Dim best As StarSystem = Nothing
        For index As Integer = World.StarSystems.GetFirstIndex() To World.StarSystems.GetLastIndex()
            If World.StarSystems.GetAt(index) IsNot Nothing AndAlso World.StarSystems.GetAt(index) IsNot GetSector() AndAlso IsInDirection(direction, World.StarSystems.GetAt(index).GetLevel()) Then
                If best Is Nothing OrElse Math.Abs(World.StarSystems.GetAt(index).GetLevel() - GetSector().GetLevel()) < Math.Abs(GetSector().GetLevel() - best.GetLevel()) Then
                    best = World.StarSystems.GetAt(index)
                End If
            End If
        Next
        If best Is Nothing Then
            Return Nothing
        End If

        Dim candidates As IList(Of SpaceObject) = best._occupants.GetOfKind(SpawnData.SpawnKind10)
        For index As Integer = 0 To candidates.Count - 1
            Dim candidate As Hunter = DirectCast(candidates(index), Hunter)
            If candidate.CanLink() Then
                Return candidate
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A positive direction means a strictly higher level and anything else a strictly lower one;
    ''' an equal level never qualifies.
    ''' </summary>
    Private Function IsInDirection(ByVal direction As Integer, ByVal level As Integer) As Boolean
        If direction > 0 Then
            Return level > GetSector().GetLevel()
        End If
        Return level < GetSector().GetLevel()
    End Function

    ''' <summary>
    ''' Segment 0 spins about Z in world space, and the other segments spin about Y then Z using the
    ''' draw transform.
    ''' </summary>
    Protected Overrides Sub DrawSegment(ByVal segment As Integer, ByVal culler As FrustumCuller)
        If segment = 0 Then
            DrawPart(0, Matrix.CreateRotationZ(_spin) * GetWorldTransform(), culler)
            Return
        End If
        DrawPart(segment, Matrix.CreateRotationY(_spin) * Matrix.CreateRotationZ(_spin) * GetDrawTransform(), culler)
    End Sub
End Class
