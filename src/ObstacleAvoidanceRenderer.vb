' Draws circle obstacles as indexed geometry through a loaded effect and answers 2D queries
' against lists of CircleObstacle: which lie near a point, the smallest clearance, and where a
' straight move stops or slides. LoadContent must run before Draw, since it loads the effect,
' caches its parameters and builds the shared mesh of 60 vertices and 28 triangles. Draw binds
' that mesh once, then sets per-obstacle transform, center, angle, radius and tint and issues one
' draw call per obstacle. ComputeSlidePath uses GetMinClearance and repeated bisection to place
' stops just before an obstacle's radius plus margin.
Imports System.Runtime.InteropServices
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics

Public NotInheritable Class ObstacleAvoidanceRenderer
    Private gd As GraphicsDevice

    Private _effect As Effect
    Private _worldViewProjectionParam As EffectParameter
    Private _timeParam As EffectParameter
    Private _centerParam As EffectParameter
    Private _angleParam As EffectParameter
    Private _radiusParam As EffectParameter
    Private _tintParam As EffectParameter

    Private VertexBufferSprite As VertexBuffer
    Private indexBufferSprite As IndexBuffer
    Private vertexSpriteDeclaration As VertexDeclaration
    ''' <summary>
    ''' 60 vertices: 8 for two quads plus 13 center/rim pairs in each of two half-disc fans.
    ''' </summary>
    Private _i_NumberOfVertices As Int32
    Private _i_NumberOfIndices As Int32
    ''' <summary>
    ''' 28 triangles: 2 per quad plus 12 per fan; indices are three per triangle, 84 in all.
    ''' </summary>
    Private _i_faceCountSprite As Int32
    Private _i_SizeOfVertex As Int32

    ''' <summary>
    ''' Counts draw calls across all Draw invocations; nothing here resets it.
    ''' </summary>
    Public _drawCount As Int32

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub LoadContent(graphicsDevice As GraphicsDevice, contentManager As ContentManager)

        Me.gd = graphicsDevice

        Me._effect = contentManager.Load(Of Effect)(StringResolver.Lookup(1016173316))

        Me._worldViewProjectionParam = Me._effect.Parameters(StringResolver.Lookup(1016173344))
        Me._timeParam = Me._effect.Parameters(StringResolver.Lookup(1016161934))
        Me._centerParam = Me._effect.Parameters(StringResolver.Lookup(1016172748))
        Me._angleParam = Me._effect.Parameters(StringResolver.Lookup(1016172737))
        Me._radiusParam = Me._effect.Parameters(StringResolver.Lookup(1016172752))
        Me._tintParam = Me._effect.Parameters(StringResolver.Lookup(1016172773))

        Me.InitializeVertexIndexData()
    End Sub

    Private Sub InitializeVertexIndexData()
        Me._i_NumberOfVertices = 60
        Me._i_faceCountSprite = 28
        Me._i_NumberOfIndices = 3 * Me._i_faceCountSprite
        Dim tmpIndices As Int16() = New Int16(Me._i_NumberOfIndices - 1) {}
        Me._i_SizeOfVertex = VertexPositionNormalTexture.SizeInBytes

        Dim vertexSpriteData(Me._i_NumberOfVertices - 1) As VertexPositionNormalTexture

        ' Vertices 0 to 7 form two quads whose positions collapse onto x = 0, from y = -1 to 0 and
        ' from 0 to 1. Pairs differ only in texture coordinate, and the normal slot carries data:
        ' X is 0 or 1, and Y is an angle of 3π/2 or π/2.
        vertexSpriteData(0) = New VertexPositionNormalTexture(New Vector3(0, -1, 0), New Vector3(1, 4.712389F, 0), New Vector2(0, 0))
        vertexSpriteData(1) = New VertexPositionNormalTexture(New Vector3(0, -1, 0), New Vector3(1, 4.712389F, 0), New Vector2(0, 1))

        vertexSpriteData(2) = New VertexPositionNormalTexture(New Vector3(0, 0, 0), New Vector3(0, 4.712389F, 0), New Vector2(0, 1))
        vertexSpriteData(3) = New VertexPositionNormalTexture(New Vector3(0, 0, 0), New Vector3(0, 4.712389F, 0), New Vector2(0, 0))

        vertexSpriteData(4) = New VertexPositionNormalTexture(New Vector3(0, 0, 0), New Vector3(0, 1.5707964F, 0), New Vector2(0, 1))
        vertexSpriteData(5) = New VertexPositionNormalTexture(New Vector3(0, 0, 0), New Vector3(0, 1.5707964F, 0), New Vector2(0, 0))

        vertexSpriteData(6) = New VertexPositionNormalTexture(New Vector3(0, 1, 0), New Vector3(1, 1.5707964F, 0), New Vector2(0, 1))
        vertexSpriteData(7) = New VertexPositionNormalTexture(New Vector3(0, 1, 0), New Vector3(1, 1.5707964F, 0), New Vector2(0, 0))

        ' Triangles 0-1-2 and 2-3-0 cover the lower quad; 4-6-5 and 6-7-5 cover the upper one.
        tmpIndices(0) = 0
        tmpIndices(1) = 1
        tmpIndices(2) = 2
        tmpIndices(3) = 2
        tmpIndices(4) = 3
        tmpIndices(5) = 0

        tmpIndices(6) = 4
        tmpIndices(7) = 6
        tmpIndices(8) = 5
        tmpIndices(9) = 6
        tmpIndices(10) = 7
        tmpIndices(11) = 5

        ' Fan vertices start at index 8, after the quads, and fan indices start at 12, after the
        ' quads' twelve indices.
        Dim arrayIndex As Int32 = 8
        Dim tmpIndicesCount As Int32 = 12
        Dim VerticalDegreeCount As Int32 = 0
        While (VerticalDegreeCount < 13)

            ' 0.2617994 is π/12, so 13 angles from π/2 to 3π/2 sweep the half-disc on the negative
            ' x side in 12 steps.
            Dim angleStep As Single = 0.2617994F
            Dim Vangle As Single = 1.5707964F + VerticalDegreeCount * angleStep
            Dim VNextAngle As Single = Vangle + angleStep / 2.0F

            ' Each step adds a center vertex, whose normal Y holds the angle half a step ahead,
            ' and a unit-circle rim vertex with normal (1, angle); texture V is 0 in this fan.
            vertexSpriteData(arrayIndex) = New VertexPositionNormalTexture(New Vector3(0, 0, 0), New Vector3(0, VNextAngle, 0), New Vector2(0, 0))
            Dim planeX As Single = CSng(Math.Cos(Vangle))
            Dim planeY As Single = CSng(Math.Sin(Vangle))
            vertexSpriteData(arrayIndex + 1) = New VertexPositionNormalTexture(New Vector3(planeX, planeY, 0), New Vector3(1, Vangle, 0), New Vector2(1, 0))

            ' The last pair has no following rim vertex, so 13 pairs give 12 triangles, each made
            ' of the center, this rim vertex and the next rim vertex (arrayIndex + 3).
            If (VerticalDegreeCount < 12) Then
                tmpIndices((tmpIndicesCount)) = CShort(arrayIndex)
                tmpIndices(tmpIndicesCount + 1) = CShort((arrayIndex + 1))
                tmpIndices(tmpIndicesCount + 2) = CShort((arrayIndex + 3))
                tmpIndicesCount += 3
            End If


            arrayIndex += 2
            VerticalDegreeCount += 1
        End While

        VerticalDegreeCount = 0

        While (VerticalDegreeCount < 13)

            Dim angleStep As Single = 0.2617994F
            ' The second fan starts at 3π/2 and sweeps to 5π/2, covering the positive x side, with
            ' texture V set to 1.
            Dim Vangle As Single = 4.712389F + VerticalDegreeCount * angleStep
            Dim VNextAngle As Single = Vangle + angleStep / 2.0F

            vertexSpriteData(arrayIndex) = New VertexPositionNormalTexture(New Vector3(0, 0, 0), New Vector3(0, VNextAngle, 0), New Vector2(0, 1))
            Dim planeX As Single = CSng(Math.Cos(Vangle))
            Dim planeY As Single = CSng(Math.Sin(Vangle))
            vertexSpriteData(arrayIndex + 1) = New VertexPositionNormalTexture(New Vector3(planeX, planeY, 0), New Vector3(1, Vangle, 0), New Vector2(1, 1))

            If (VerticalDegreeCount < 12) Then
                tmpIndices(tmpIndicesCount) = CShort(arrayIndex)
                tmpIndices(tmpIndicesCount + 1) = CShort((arrayIndex + 1))
                tmpIndices(tmpIndicesCount + 2) = CShort((arrayIndex + 3))
                tmpIndicesCount += 3
            End If


            arrayIndex += 2
            VerticalDegreeCount += 1
        End While

        ' Buffer sizes are in bytes: 60 times the vertex size, and 84 indices times 2 for 16-bit
        ' indices.
        Me.VertexBufferSprite = New VertexBuffer(Me.gd, (Me._i_NumberOfVertices * Me._i_SizeOfVertex), BufferUsage.None)
        Me.VertexBufferSprite.SetData(vertexSpriteData)
        Me.vertexSpriteDeclaration = New VertexDeclaration(Me.gd, VertexPositionNormalTexture.VertexElements)

        Me.indexBufferSprite = New IndexBuffer(Me.gd, (Me._i_NumberOfIndices * 2), BufferUsage.None, IndexElementSize.SixteenBits)
        Me.indexBufferSprite.SetData(tmpIndices)
    End Sub

    ''' <summary>
    ''' Refills nearby with obstacles whose squared distance to point is strictly below reach
    ''' squared. A fixedRadius of 0 means each obstacle's own radius is used; any other value
    ''' replaces it. Example: margin 2, radius 3 and distance 5 give 25 &lt; 25, so the obstacle is
    ''' left out.
    ''' </summary>
    Public Sub FilterNearby(obstacles As List(Of CircleObstacle), nearby As List(Of CircleObstacle), fixedRadius As Single, point As Vector2, margin As Single)
        nearby.Clear()
        For Each obstacle As CircleObstacle In obstacles
            Dim reach As Single
            If fixedRadius = 0.0F Then
                reach = margin + obstacle.Radius
            Else
                reach = margin + fixedRadius
            End If
            If obstacle.DistanceSquaredTo(point) < reach * reach Then
                nearby.Add(obstacle)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the smallest squared distance minus squared reach over all obstacles, so a negative
    ''' result means point is inside some obstacle's radius plus margin. It is a difference of
    ''' squares, not a distance, and an empty list yields Single.MaxValue.
    ''' </summary>
    Public Function GetMinClearance(obstacles As List(Of CircleObstacle), point As Vector2, margin As Single) As Single
        Dim minimum As Single = Single.MaxValue
        For Each obstacle As CircleObstacle In obstacles
            Dim reachSquared As Single = (obstacle.Radius + margin) * (obstacle.Radius + margin)
            Dim distanceSquared As Single = obstacle.DistanceSquaredTo(point)
            Dim clearance As Single = distanceSquared - reachSquared
            If clearance < minimum Then
                minimum = clearance
            End If
        Next
        Return minimum
    End Function

    Public Sub ComputeSlidePath(obstacles As List(Of CircleObstacle), start As Vector2, target As Vector2, margin As Single, <Out()> ByRef result As Vector2)
        Dim current As Vector2 = start
        Dim goal As Vector2 = target
        Dim deflected As Boolean = False
        ' Loops until the moving point is within 0.001 of the goal. Each pass either reaches the
        ' goal or stops at a contact, and at most two passes run because the second contact
        ' becomes the goal.
        While Vector2.DistanceSquared(current, goal) > 1.0000001E-06F
            Dim nearestT As Single = 1.0F
            Dim blocker As CircleObstacle = Nothing
            For Each obstacle As CircleObstacle In obstacles
                Dim reach As Single = obstacle.Radius + margin
                Dim reachSquared As Single = reach * reach
                obstacle.DistanceSquaredTo(current)
                Dim t As Single
                ' t is used as a fraction along the segment from current to goal; only values from
                ' 0 to 1 fall on this segment.
                obstacle.FindIntersection(current, goal, reach, t)
                If t >= 0.0F AndAlso t <= 1.0F Then
                    Dim hit As New Vector2(MathHelper.Lerp(current.X, goal.X, t), MathHelper.Lerp(current.Y, goal.Y, t))
                    ' If the hit point is still inside the reach, ten halvings of 0..t find the
                    ' last outside fraction to within t/1024, and low is taken as the stopping
                    ' point.
                    If obstacle.DistanceSquaredTo(hit) - reachSquared < 0.0F Then
                        Dim low As Single = 0.0F
                        Dim high As Single = t
                        For iteration As Int32 = 0 To 9
                            Dim middle As Single = (low + high) / 2.0F
                            Dim probe As New Vector2(MathHelper.Lerp(current.X, goal.X, middle), MathHelper.Lerp(current.Y, goal.Y, middle))
                            Dim probeDistance As Single = obstacle.DistanceSquaredTo(probe)
                            If probeDistance - reachSquared < 0.0F Then
                                high = middle
                            Else
                                low = middle
                            End If
                        Next
                        t = low
                    End If
                    ' Keeps the earliest stopping fraction over all obstacles and remembers which
                    ' one caused it.
                    If t < nearestT Then
                        nearestT = t
                        blocker = obstacle
                    End If
                Else
                    ' With no crossing on the segment, the obstacle can still block if the goal
                    ' itself lies inside its reach; bisecting 0..1 then finds where the path
                    ' enters.
                    Dim endDistance As Single = obstacle.DistanceSquaredTo(goal)
                    If endDistance - reachSquared < 0.0F Then
                        Dim low As Single = 0.0F
                        Dim high As Single = 1.0F
                        For iteration As Int32 = 0 To 9
                            Dim middle As Single = (low + high) / 2.0F
                            Dim probe As New Vector2(MathHelper.Lerp(current.X, goal.X, middle), MathHelper.Lerp(current.Y, goal.Y, middle))
                            Dim probeDistance As Single = obstacle.DistanceSquaredTo(probe)
                            If probeDistance - reachSquared < 0.0F Then
                                high = middle
                            Else
                                low = middle
                            End If
                        Next
                        If low < nearestT Then
                            nearestT = low
                            blocker = obstacle
                        End If
                    End If
                End If
            Next
            If blocker Is Nothing Then
                current = goal
            Else
                Dim contact As New Vector2(MathHelper.Lerp(current.X, goal.X, nearestT), MathHelper.Lerp(current.Y, goal.Y, nearestT))
                Dim blockerReachSquared As Single = (blocker.Radius + margin) * (blocker.Radius + margin)
                ' The stop found for one obstacle may still sit inside another's reach; if so,
                ' 0..nearestT is bisected against all obstacles via GetMinClearance.
                Dim clearance As Single = GetMinClearance(obstacles, contact, margin)
                If clearance < 0.0F Then
                    Dim low As Single = 0.0F
                    Dim high As Single = nearestT
                    For iteration As Int32 = 0 To 9
                        Dim middle As Single = (low + high) / 2.0F
                        Dim probe As New Vector2(MathHelper.Lerp(current.X, goal.X, middle), MathHelper.Lerp(current.Y, goal.Y, middle))
                        If GetMinClearance(obstacles, probe, margin) < 0.0F Then
                            high = middle
                        Else
                            low = middle
                        End If
                    Next
                    nearestT = low
                    contact = New Vector2(MathHelper.Lerp(current.X, goal.X, nearestT), MathHelper.Lerp(current.Y, goal.Y, nearestT))
                End If
                Dim slide As Boolean = True
                Dim nextGoal As Vector2
                ' Only the first contact slides; on a later one the goal becomes the contact
                ' itself, which ends the loop.
                If deflected Then
                    nextGoal = contact
                    slide = False
                Else
                    deflected = True
                End If
                If slide Then
                    Dim nearest As Vector2
                    blocker.GetNearestPoint(contact, nearest)
                    Dim tangentLine As New CircleObstacle(contact, nearest)
                    ' Unit vector from the blocker's nearest point out to the contact, used below
                    ' to push the new goal outward.
                    Dim pushDirection As Vector2 = contact - nearest
                    pushDirection.Normalize()
                    Dim tangentAngle As Single = tangentLine.GetAngle()
                    tangentAngle += 1.5707964F
                    ' tangentPoint minus contact is a unit vector at tangentLine's angle plus π/2,
                    ' so projection is the signed length of the remaining move along it, and
                    ' nextGoal keeps only that component.
                    Dim tangentPoint As New Vector2(contact.X + CSng(Math.Cos(tangentAngle)), contact.Y + CSng(Math.Sin(tangentAngle)))
                    Dim toGoal As Vector2 = goal - contact
                    Dim tangent As Vector2 = tangentPoint - contact
                    Dim projection As Single = Vector2.Dot(toGoal, tangent)
                    nextGoal = contact + projection * tangent
                    Dim goalDistance As Single = blocker.DistanceSquaredTo(nextGoal)
                    ' If the slid goal dips inside the blocker's reach, a push distance along
                    ' pushDirection is bisected between 0 and the squared shortfall plus 0.0001,
                    ' and pushHigh, the outer end of the search interval, is then applied.
                    If goalDistance - blockerReachSquared < 0.0F Then
                        Dim pushLow As Single = 0.0F
                        Dim pushHigh As Single = -(goalDistance - blockerReachSquared) + 0.0001F
                        For iteration As Int32 = 0 To 9
                            Dim middle As Single = (pushLow + pushHigh) / 2.0F
                            Dim probe As Vector2 = nextGoal + middle * pushDirection
                            Dim probeDistance As Single = blocker.DistanceSquaredTo(probe)
                            If probeDistance - blockerReachSquared >= 0.0F Then
                                pushHigh = middle
                            Else
                                pushLow = middle
                            End If
                        Next
                        nextGoal += pushHigh * pushDirection
                    End If
                Else
                    nextGoal = contact
                End If
                current = contact
                goal = nextGoal
            End If
        End While
        result = current
    End Sub

    ''' <summary>
    ''' Requires LoadContent first. A techniqueName of Nothing picks the first technique. A tint of
    ''' TransparentBlack means each obstacle's own Tint is used, and a fixedRadius of 0 means each
    ''' obstacle's Radius is used; otherwise the single value is set once for all.
    ''' </summary>
    Public Sub Draw(obstacles As List(Of CircleObstacle), fixedRadius As Single, tint As Color, world As Matrix, viewProjection As Matrix, time As Single, techniqueName As String)

        Dim useObstacleTint As Boolean = False
        If techniqueName Is Nothing Then
            Me._effect.CurrentTechnique = Me._effect.Techniques(0)
        Else
            Me._effect.CurrentTechnique = Me._effect.Techniques(techniqueName)
        End If
        Me._effect.Begin()
        ' Only the first pass of the technique is drawn.
        Dim pass As EffectPass = Me._effect.CurrentTechnique.Passes(0)
        Me.gd.VertexDeclaration = Me.vertexSpriteDeclaration
        Me.gd.Vertices(0).SetSource(Me.VertexBufferSprite, 0, Me._i_SizeOfVertex)
        Me.gd.Indices = Me.indexBufferSprite

        pass.Begin()
        Me._timeParam.SetValue(time)
        Dim tt As Vector4
        If tint = Color.TransparentBlack Then
            useObstacleTint = True
        Else
            tt = tint.ToVector4()
            Me._tintParam.SetValue(tt)
        End If
        If fixedRadius <> 0.0F Then
            Me._radiusParam.SetValue(fixedRadius)
        End If

        For Each obstacle As CircleObstacle In obstacles

            ' XNA matrices apply left to right, so the obstacle's own transform comes first, then
            ' world, then viewProjection.
            Dim worldSpriteMatrix As Matrix = obstacle.GetTransform() * world * viewProjection

            Me._worldViewProjectionParam.SetValue(worldSpriteMatrix)
            Me._centerParam.SetValue(obstacle.GetCenter())
            Me._angleParam.SetValue(obstacle.GetAngle())
            If fixedRadius = 0.0F Then
                Me._radiusParam.SetValue(obstacle.Radius)
            End If
            If useObstacleTint Then
                tt = obstacle.Tint.ToVector4()
                Me._tintParam.SetValue(tt)
            End If

            ' Parameters changed inside an active pass reach the device only after CommitChanges,
            ' so this must precede each draw.
            Me._effect.CommitChanges()
            ' One draw per obstacle covers all 28 triangles over the 60 vertices.
            Me.gd.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, Me._i_NumberOfVertices, 0, Me._i_faceCountSprite)
            _drawCount += 1
        Next

        pass.[End]()

        Me._effect.[End]()
    End Sub

End Class
