Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' Pooled hazard that pulls in and drains nearby objects. It grows inside bounds and decays
''' outside, and a strength of zero marks it spent.
''' </summary>
Friend NotInheritable Class Vortex
    Inherits PoolableObject

    Private man As World
    Private Aloc As Vector3
    Private apow As Integer
    Private ShieldTimer As Integer
    Private ShakesToShot As Integer
    Private apow_ratio As Integer
    Private Emitter As AudioEmitter
    Private Attacker As SpaceObject

    Shared Function Spawn(ByVal mgr As World, _
                          ByVal loc As Vector3, _
                          ByVal pow As Integer, _
                          ByVal powratio As Integer, _
                          ByVal att As SpaceObject) As Vortex
        ' Returns Nothing when mgr.fhy.ffv() is 10 or more, so callers must allow for no vortex.
        If mgr.Vortices.Count() >= 10 Then Return Nothing
        Dim vt As Vortex = PoolableObject.Create(Of Vortex)(New Object() {})
        vt.man = mgr
        vt.Aloc = loc
        vt.apow = pow
        vt.apow_ratio = powratio
        vt.Emitter = New AudioEmitter
        vt.Emitter.Position = loc
        ExceptionReporter.Game.Audio.PlayCueAt("vortex", vt.Emitter, New AudioParameter() {})
        vt.Attacker = att
        mgr.Vortices.Add(vt)
        Return vt
    End Function

    Friend Function IsInsideBounds() As Boolean
        Return man.Core.ContainsPoint(GetPosition())
    End Function

    Friend Function IsActive() As Boolean
        Return apow > 0
    End Function

    Friend Function GetDrainAmount(ByVal p As SpaceObject) As Integer
        If p.GetShields() > 0 Then
            Return 0
        End If
        Return Math.Min(apow_ratio, p.GetHealth())
    End Function

    Friend Function GetFeedAmount(ByVal m As SpaceObject) As Integer
        If m.GetShields() > 0 Then
            Return Math.Min(apow_ratio, m.GetShields())
        End If
        Return 0
    End Function

    Friend Function GetStrength() As Integer
        Return apow
    End Function

    Friend Sub SetStrength(ByVal p As Integer)
        apow = p
        ' Outside bounds strength is capped at 24000; the cap is lifted only inside bounds.
        If apow > 24000 AndAlso Not IsInsideBounds() Then apow = 24000
        ' Every call that leaves strength at or below zero repeats this effect and the fgc call,
        ' including SetStrength(0) on a vortex that is already spent.
        If apow <= 0 Then
            apow = 0
            man.Particles.EmitMany(32, Aloc, 256.0F, New Color(VectorMath.RandomVector(man.Random, 0.0F, 1.0F)), True, 40)
            man.Vortices.Remove(Me)
        End If
    End Sub

    Friend Function GetPosition() As Vector3
        Return Aloc
    End Function

    Friend Function GetAttractionForce(ByVal dis As Single) As Single
        ' dis is passed in squared. With apow 1000 and dis 1,000,000, the result is 700000 / 6000
        ' + 50, about 166.7.
        Return (((apow * 700.0F) / (dis * 0.006F)) + 50)
    End Function

    Friend Function GetRadius() As Single
        Dim dis As Single = ComputeRadius(apow, apow_ratio)
        If dis > 35000.0F AndAlso Not IsInsideBounds() Then
            Return 35000.0F
        End If
        Return dis
    End Function

    Friend Shared Function ComputeRadius(ByVal patpow As Integer, ByVal patlevel As Integer) As Single
        ' patpow 10000 and patlevel 4 give 1000 + 10000 * 0.5 = 6000.
        Return 1000.0F + (patpow * ((patlevel + 1) * 0.1F))
    End Function

    Friend Sub Update()
        If apow > 0 Then
            If ShakesToShot <= 0 Then
                Shoot(Nothing)
                ShakesToShot = 0
            Else
                ShakesToShot -= 1
            End If
            If man.Random.NextDouble < 0.025 Then
                ExceptionReporter.Game.Audio.PlayCueAt("vortex", Emitter, New AudioParameter() {})
            End If
            ' Inside bounds strength rises 1000 per update. Outside it falls 10, and SetStrength
            ' clamps or retires the vortex.
            If IsInsideBounds() Then
                SetStrength(GetStrength() + 1000)
            Else
                SetStrength(GetStrength() - 10)
            End If
        End If
    End Sub

    Private Sub Shoot(ByVal target As SpaceObject)
        Dim X2 As Color = New Color(VectorMath.RandomVector(man.Random, 0.0F, 1.0F))
        Dim len As Single = GetRadius()
        Dim blen As Single = len / 5.0F
        For i As Integer = 0 To 2
            Dim loc As Vector3
            If target Is Nothing Then
                loc = GetPosition() + Vector3.Multiply(VectorMath.RandomDirection(man.Random), len)
                man.Particles.EmitDirected(loc, VectorMath.Direction(loc, GetPosition()), blen, X2, True, CInt(Fix(len / blen)))
            Else
                loc = BoundingBoxHelper.RandomPointInside(man.Random, target.GetModelInstance().GetShape().GetWorldBox())
                man.Particles.EmitDirected(loc, VectorMath.Direction(loc, GetPosition()), blen, target.GetTintColor(), False, _
                            CInt(Fix(Vector3.Distance(loc, GetPosition()) / blen)))
            End If
        Next i
    End Sub

    Friend Sub ApplyToTarget(ByVal e As SpaceObject)
        ' dis is the squared distance. It is used that way for the pull, and the radius test
        ' squares GetRadius to match.
        Dim dis As Single = Vector3.DistanceSquared(Aloc, e.GetPosition())
        Dim enbdis As Single = GetAttractionForce(dis)
        If dis <= (GetRadius() * GetRadius()) Then
            If TypeOf e Is FadingObject Then
                Dim o As FadingObject = CType(e, FadingObject)
                If Not o.IsFading() Then
                    ' Fading objects are left untouched while apow_ratio is below 5.
                    If apow_ratio < 5 Then
                        Return
                    End If
                    If TypeOf Attacker Is PlayerShip AndAlso Not o.GetSector() Is Nothing Then
                        o.GetSector().DestroyByAttacker(CType(Attacker, PlayerShip))
                    End If
                End If
            ElseIf TypeOf e Is ChaseBehavior Then
                ' 5% chance to collapse the vortex. Otherwise the vortex loses the target's health
                ' as strength and kills it. Neither branch pulls.
                If man.Random.NextDouble < 0.05000000074505806 Then
                    SetStrength(0)
                Else
                    SetStrength(GetStrength() - e.GetHealth())
                    e.SetHealth(0, "overcontact")
                End If
                Return
            End If
            ' Beyond the pull distance the object moves enbdis along ccu and is shot. Within it,
            ' the object snaps to the centre.
            If dis >= enbdis * enbdis Then
                e.SetPosition(e.GetPosition() + Vector3.Multiply(VectorMath.Direction(e.GetPosition(), Aloc), enbdis))
                Shoot(e)
                Return
            End If
            e.SetPosition(GetPosition())
            ' The feed is taken before shields drop and the drain after. So when shields reach
            ' zero in this call, health is drained in the same call. Both are capped at
            ' apow_ratio.
            If apow_ratio >= 5 Then
                Dim strength As Integer = GetFeedAmount(e)
                e.SetShields(e.GetShields() - strength)
                Dim I As Integer = GetDrainAmount(e)
                e.AdjustHealth(-I, "shook")
                SetStrength(GetStrength() + I)
                ' Credit applies only when the attacker's definition is SpawnKind02, and the cast
                ' requires that attacker to be a PlayerShip.
                If Not e.IsAlive() AndAlso Not Attacker Is Nothing AndAlso Attacker.IsAlive() _
                    AndAlso Attacker.GetDefinitionData() Is SpawnData.SpawnKind02 Then
                    CType(Attacker, PlayerShip).Record.AddEntitiesDestroyedByVortexes(e.GetDefinitionData().GetTypeIndex())
                End If
            End If
        End If
    End Sub

    Friend Sub DrawIndicator(ByVal d As Camera2, ByVal addq As DistortionRenderer)
        ' Throttles ripples to one per 9 calls: ShieldTimer counts down from 8.
        If ShieldTimer <> 0 Then
            ShieldTimer -= 1
            Return
        End If
        Dim Loc As Vector3 = d.Project(Aloc)
        ' Skips when off screen or beyond the far plane (projected Z above 1).
        If (Loc.X < 0 OrElse Loc.Y < 0 OrElse Loc.X > d.Viewport().Width OrElse Loc.Y > d.Viewport().Height) _
            OrElse Loc.Z > 1 Then Return
        Loc.X /= d.Viewport().Width
        Loc.Y /= d.Viewport().Height
        Dim sh As DistortionRenderer.Ripple = New DistortionRenderer.Ripple(New Vector2(Loc.X, Loc.Y))
        sh.Speed = 0.8F
        Dim dist As Single = Vector3.DistanceSquared(d.Forward(), Aloc)
        ' Shrinks with squared distance and reaches the 0.1 floor near 24000 units. A distance of
        ' 12000 gives 1 - 0.25 = 0.75.
        sh.Scale = 1.0F - (dist / (24000.0F * 24000.0F))
        If sh.Scale < 0.1F Then sh.Scale = 0.1F
        addq.AddRipple(sh) : ShieldTimer = 8
    End Sub
End Class
