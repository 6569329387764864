' Keeps a part attached to one face of a star system's box, stretched so that it covers that face.
' A part is made by one of the two factories. Each update, UpdateIdleMotion moves it through three
' stages: travel to the system's sector, claim a free face, then move onto that face. Once there
' it turns toward the system centre and eases its scale toward the size of the face. OnPostUpdate
' can ease the scale back to One. GetBaseColor and Draw then change the part's colour once it is
' aligned.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Partial Friend NotInheritable Class AnchoredPart
    Inherits SpaceObject
    Private _system As StarSystem
    ''' <summary>
    ''' The face this part has claimed. It is Nothing until one is assigned, and GetTargetPosition,
    ''' IsAligned and UpdateIdleMotion all branch on it.
    ''' </summary>
    Private _face As AnchorFace? = Nothing
    ''' <summary>
    ''' The scale that stretches the model across the claimed face. It stays One until SetAnchorFace
    ''' computes it.
    ''' </summary>
    Private _targetScale As Vector3 = Vector3.One
    ''' <summary>
    ''' The numbers are the slot indices: ToByte returns them and StarSystem._freeSlots is indexed
    ''' by them.
    ''' </summary>
    Friend Enum AnchorFace
        Top = 0
        Bottom = 1
        Left = 2
        Right = 3
        Front = 4
        Back = 5
    End Enum
    Private Sub New(ByVal Host As StarSystem, ByVal Location As Vector3, ByVal Spawn As SpawnInfo)
        ' The factories check this same owner's entity list for room before calling this
        ' constructor.
        Initialize(Host.GetOwner(), Location, SpawnData.SpawnKind07, Spawn)
        _system = Host
    End Sub
    Friend Shared Function CreateAt(ByVal Host As StarSystem, ByVal Location As Vector3, ByVal Spawn As SpawnInfo) As AnchoredPart
        ' Returns Nothing when the owner's entity list is full. The part starts with no face, so
        ' UpdateIdleMotion later tries to claim one once the part reaches the system.
        If Host.GetOwner().Entities.IsFull() Then Return Nothing
        Return New AnchoredPart(Host, Location, Spawn)
    End Function
    Friend Shared Function CreateOnFace(ByVal Host As StarSystem, ByVal Spawn As SpawnInfo) As AnchoredPart
        If Host.GetOwner().Entities.IsFull() Then Return Nothing
        Dim Face As AnchorFace? = Host.FindFreeSlot()
        ' When every slot is taken, the part is placed at a random position of the system with no
        ' face, rather than not being made.
        If Not Face.HasValue Then Return CreateAt(Host, Host.GetRandomPosition(), Spawn)
        Dim Location As Vector3 = GetFacePosition(Host, Face.Value)
        Dim Part As New AnchoredPart(Host, Location, Spawn)
        ' The part starts exactly on its face position, but its scale still starts at One and only
        ' grows through ApproachScale.
        Part.SetAnchorFace(Face.Value)
        Return Part
    End Function
#Region "Build"
    Protected Overrides Sub OnPostUpdate()
        If Not HasLeash() Then
            ' With no leash, the scale eases back toward One when any of these holds: disabled,
            ' able to retreat, idle, or off the face position.
            If CheckDisabled() OrElse CanRetreat() OrElse IsIdle() OrElse GetPosition() <> GetTargetPosition() Then ApproachScale(Vector3.One)
        End If

        MyBase.OnPostUpdate()
    End Sub
    Protected Overrides Sub UpdateIdleMotion()
        ' Adopts the world's first star system when the part has none. A destroyed system is
        ' dropped so that a later update can adopt another.
        If _system Is Nothing Then
            If World.StarSystems.Count() > 0 Then
                _system = World.StarSystems.GetFirst()
            End If
        ElseIf _system.IsDestroyed() Then
            _system = Nothing
        End If

        If _system IsNot Nothing Then
            If GetSector() IsNot _system Then
                MoveToward(_system.GetPosition())
            ElseIf Not GetAnchorFace().HasValue Then
                ' Only the current world index claims a slot. If FindFreeSlot returns Nothing, the
                ' face stays unset and the claim is tried again on later updates.
                If IsCurrentWorldIndex() Then SetAnchorFace(_system.FindFreeSlot())
            Else
                Dim Target As Vector3 = GetTargetPosition()
                If GetPosition() <> Target Then
                    If GetCarrier() Is Nothing Then CanWarpTo(Target)
                    MoveToward(Target)
                Else
                    ' The part points from its own position toward the system centre before it
                    ' grows.
                    Dim Rotation As Quaternion = RotationHelper.RotationToward(VectorMath.Direction(GetPosition(), _system.GetPosition()))
                    If Rotation <> GetOrientation() Then
                        SetOrientation(Rotation)
                    End If
                    ApproachScale(GetTargetScale())
                End If
            End If
        End If

        MyBase.UpdateIdleMotion()
    End Sub
    Private Sub ApproachScale(ByVal Scale As Vector3)
        If GetScale() <> Scale Then
            ' Snaps to the goal once the squared distance is under 0.01, which is a distance under
            ' 0.1. Otherwise it moves 2.5% of the remaining gap per call. For example, an X of 1
            ' heading for 5 becomes 1.1 after one call.
            If Vector3.DistanceSquared(GetScale(), Scale) < 0.01 Then
                SetScale(Scale)
                Return
            End If
            SetScale(Vector3.Lerp(GetScale(), Scale, 0.025F))
        End If
    End Sub
#End Region
    Friend Function GetTargetPosition() As Vector3
        If _system IsNot Nothing Then
            Dim Face As AnchorFace? = GetAnchorFace()
            If Face.HasValue Then Return GetFacePosition(_system, GetAnchorFace().Value)
        End If
        ' Returned when there is no system or no face.
        Return Vector3.Zero
    End Function
    Friend Function GetAnchorFace() As AnchorFace?
        Return _face
    End Function
    Friend Sub SetAnchorFace(ByVal Face As AnchorFace?)
        _face = Face
        Dim Min As Vector3 = Definition._models(0).GetBoundingBox().Min
        Dim Max As Vector3 = Definition._models(0).GetBoundingBox().Max
        ' The reciprocal of the model's box extents turns a world length into a scale factor.
        Dim Inverse As New Vector3(1.0F / (Max.X - Min.X), 1.0F / (Max.Y - Min.Y), 1.0F / (Max.Z - Min.Z))
        ' Example: a box 2 wide and 4 high on a system of size (10, 20, 30), Top face: X = 10/2 =
        ' 5 and Y = 30/4 = 7.5. When _face is Nothing, no case matches and X and Y keep their
        ' earlier values.
        Select Case _face
            Case AnchorFace.Top, AnchorFace.Bottom
                _targetScale = New Vector3(Inverse.X * _system.GetSize().X, Inverse.Y * _system.GetSize().Z, 1.0F)
            Case AnchorFace.Left, AnchorFace.Right
                _targetScale = New Vector3(Inverse.X * _system.GetSize().Z, Inverse.Y * _system.GetSize().Y, 1.0F)
            Case AnchorFace.Front, AnchorFace.Back
                _targetScale = New Vector3(Inverse.X * _system.GetSize().X, Inverse.Y * _system.GetSize().Y, 1.0F)
        End Select
        ' Depth is the mean of the two face scales, so the example above gets Z = 6.25.
        _targetScale.Z = (_targetScale.X + _targetScale.Y) * 0.5F
    End Sub
    Friend Function IsAligned() As Boolean
        If Not GetAnchorFace().HasValue Then Return False
        If GetPosition() <> GetTargetPosition() Then Return False
        ' Exact equality, so this is True only after ApproachScale has snapped the scale.
        Return GetScale() = GetTargetScale()
    End Function
    Friend Function GetTargetScale() As Vector3
        Return _targetScale
    End Function
    Friend Shared Function GetFacePosition(ByVal Host As StarSystem, ByVal Face As AnchorFace) As Vector3
        Select Case Face
            ' Each face sits half the system size out from the centre along one axis. A system at
            ' the origin with size (10, 20, 30) puts Top at (0, 10, 0) and Front at (0, 0, -15).
            Case AnchorFace.Top : Return Host.GetPosition() + New Vector3(0.0F, Host.GetSize().Y / 2.0F, 0.0F)
            Case AnchorFace.Bottom : Return Host.GetPosition() - New Vector3(0.0F, Host.GetSize().Y / 2.0F, 0.0F)
            Case AnchorFace.Left : Return Host.GetPosition() - New Vector3(Host.GetSize().X / 2.0F, 0.0F, 0.0F)
            Case AnchorFace.Right : Return Host.GetPosition() + New Vector3(Host.GetSize().X / 2.0F, 0.0F, 0.0F)
            Case AnchorFace.Front : Return Host.GetPosition() - New Vector3(0.0F, 0.0F, Host.GetSize().Z / 2.0F)
            Case AnchorFace.Back : Return Host.GetPosition() + New Vector3(0.0F, 0.0F, Host.GetSize().Z / 2.0F)
            Case Else : Return Host.GetPosition()
        End Select
    End Function
    Friend Function GetAnchor() As StarSystem
        Return _system
    End Function
    Protected Overrides Function GetBaseColor() As Color
        If IsAligned() Then
            ' While aligned, the region's colour takes precedence over the anchor's tint.
            If GetCurrentRegion().HasColor() Then Return GetCurrentRegion().GetColor()
            Return GetAnchor().GetTint()
        End If
        Return MyBase.GetBaseColor()
    End Function
    Friend Shared Function ToByte(ByVal Face As AnchorFace) As Byte
        Select Case Face
            Case AnchorFace.Top : Return 0
            Case AnchorFace.Bottom : Return 1
            Case AnchorFace.Left : Return 2
            Case AnchorFace.Right : Return 3
            Case AnchorFace.Front : Return 4
            Case AnchorFace.Back : Return 5
            ' Any value outside the six faces maps to 0, the Top slot.
            Case Else : Return 0
        End Select
    End Function
    Friend Overrides Sub Draw(ByVal Culler As FrustumCuller)
        ' Two passes share the same bounds, transform and tint. Model 0 is queued with False and
        ' model 1 with True in the fifth argument.
        Culler.QueueSphere(ModelInstance.GetBounds().ToBoundingSphere(), GetDefinitionData()._models(0).GetModel().InstancingEffect, GetWorldTransform(), GetTintColor(), False, HasPath())
        Culler.QueueSphere(ModelInstance.GetBounds().ToBoundingSphere(), GetDefinitionData()._models(1).GetModel().InstancingEffect, GetWorldTransform(), GetTintColor(), True, HasPath())
    End Sub
End Class
