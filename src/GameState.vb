' Abstract base for a game screen that hands its per-frame work to a swappable StateBehavior and
' keeps a name-keyed table of StarSystem effects spawned into its World. Subclasses must install a
' behavior with SetState inside Initialize, because Start calls Initialize and then throws if none
' is set. OnUpdate, OnDraw and LoadContent forward to the current behavior, and SetState runs the
' OnLeave/OnEnter pair on each switch. Random numbers, combat text and spawning all go through the
' World given to the constructor.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend MustInherit Class GameState

#Region "Vars"

    ''' <summary>
    ''' The current behavior; while it is Nothing, the forwarding methods do nothing.
    ''' </summary>
    Private command As StateBehavior
    Friend Event Finished As StateCallback
    Private myWorld As World

    '*
    Friend _isActive As Boolean
    Friend _isVisible As Boolean
    Friend _isLocked As Boolean

    Friend MustOverride Sub Initialize()

    ''' <summary>
    ''' Keys are unique, so AddEntity throws on a repeated name; destroyed entries are pruned lazily
    ''' by FindEntity.
    ''' </summary>
    Private entities As SortedList(Of String, StarSystem) = New SortedList(Of String, StarSystem) 'Name, Entity

#End Region

#Region "Init"

    Friend Sub New(ByVal w As World)
        myWorld = w
    End Sub

#End Region

#Region "Methods - Command"

    '* Start
    Friend Sub Start()
        ' Initialize must call SetState, otherwise the check that follows throws before
        ' OnActivated runs.
        Initialize()
        '* Check Command is Set
        If command Is Nothing Then Throw New InvalidOperationException(StringResolver.Lookup(1016162151))
        OnActivated()
    End Sub

    Friend Overridable Sub OnActivated()
    End Sub

    '* GetWorld
    Friend Function GetWorld() As World
        Return myWorld
    End Function

    ''' <summary>
    ''' Ended while the world has no player (before the scene spawns one) and once the player's game
    ''' is over: the ship has died, or its record shows the game won or a reason for death.
    ''' </summary>
    Friend Function IsEnded() As Boolean
        Dim player As PlayerShip = myWorld.GetPlayer()
        Return player Is Nothing OrElse Not player.IsAlive() OrElse player.Record.GameOver
    End Function

    '* SetState
    Friend Sub SetState(ByVal value As StateBehavior)
        ' value must not be Nothing, since SetOwner is called on it first. The owner is set before
        ' OnEnter, so the behavior can reach this state from there.
        value.SetOwner(Me)
        If command IsNot Nothing Then command.OnLeave()
        command = value
        If command IsNot Nothing Then command.OnEnter()
    End Sub

#End Region

#Region "Methods - Entities"

    '* GetEntity
    Friend Function GetEntity(ByVal name As String) As StarSystem
        Dim entity As StarSystem = FindEntity(name)
        If entity Is Nothing Then
            ' Unlike HasEntity, a missing or destroyed name is an error here.
            Throw New System.Exception(StringResolver.Lookup(1016162061) & name & StringResolver.Lookup(1016162068))
        End If
        Return entity
    End Function

    '* FindEntity
    Private Function FindEntity(ByVal name As String) As StarSystem
        '* 
        If entities.ContainsKey(name) Then
            Dim s As StarSystem = entities(name)
            '* If destroyed, delete it and return null.
            If s.IsDestroyed() Then
                ' Pruning here means a destroyed entity is reported absent and its name can be
                ' reused by AddEntity.
                entities.Remove(name)
                Return Nothing
            Else : Return s
            End If
        End If
        Return Nothing
    End Function

    '* HasEntity
    Friend Function HasEntity(ByVal name As String) As Boolean
        Return FindEntity(name) IsNot Nothing
    End Function

    '* GetState
    Friend Function GetState() As StateBehavior
        Return command
    End Function

#End Region

#Region "Methods - Random"

    '* NextInt
    Friend Function NextInt(ByVal min As Integer, ByVal max As Integer) As Integer
        ' Random.Next excludes its upper bound, so adding 1 makes max inclusive: NextInt(1, 6)
        ' returns 1 through 6.
        Return myWorld.Random.Next(min, max + 1)
    End Function

    '* NextFloatRange
    Friend Function NextFloatRange(ByVal min As Single, ByVal max As Single) As Single
        ' NextDouble lies in [0, 1), so the result lies in [min, max); min 2, max 5 and a draw of
        ' 0.5 give 3.5.
        Return CType(myWorld.Random.NextDouble() * (max - min) + min, Single)
    End Function

    '* NextFloat
    Friend Function NextFloat() As Single
        Return CType(myWorld.Random.NextDouble(), Single)
    End Function

#End Region

#Region "Logic Methods"

    '* OnUpdate
    Friend Overridable Sub OnUpdate()
        If Not command Is Nothing Then command.OnUpdate()
        ' Raised once per update after the behavior has run, whether or not a behavior is set.
        RaiseEvent Finished()
    End Sub

    '* OnDraw
    Friend Overridable Sub OnDraw()
        If Not command Is Nothing Then command.OnRender()
    End Sub

#End Region

#Region "Methods - Content"

    Friend Sub LoadContent(ByVal context As DrawContext)
        If Not command Is Nothing Then command.LoadContent(context)
    End Sub

#End Region

#Region "Methods - Combat Texts"

    Friend Sub ShowText(ByVal t As String, ByVal color As Color, ByVal life As Integer)
        myWorld.CombatText.Enqueue(t, color, life)
    End Sub

    Friend Sub ShowText(t As String, color As Color)
        ' Same as the three-argument overload with a life of 0.
        myWorld.CombatText.Enqueue(t, color, 0)
    End Sub

#End Region

#Region "Methods - Effects"

    Friend Function AddEntity(ByVal s As String, ByVal size As Integer, ByVal center As Vector3, ByVal duration As Integer, ByVal type As SpawnInfo, ByVal [loop] As Boolean, ByVal vol As Integer) As StarSystem
        ' Uses the same size on all three axes.
        Return AddEntity(s, New Vector3(size, size, size), center, duration, type, [loop], vol)
    End Function

    Friend Function AddEntity(ByVal s As String, ByVal size As Vector3, ByVal center As Vector3, ByVal duration As Integer, ByVal type As SpawnInfo, ByVal [loop] As Boolean, ByVal vol As Integer) As StarSystem
        ' A Nothing result from Create is passed back and nothing is recorded under the name.
        Dim entity As StarSystem = StarSystem.Create(myWorld, myWorld.CreateSpatial(size, center, Integer.MaxValue, 100, Integer.MaxValue), duration, type, [loop], vol)
        If entity Is Nothing Then Return Nothing
        entities.Add(s, entity)
        Return entity
    End Function

    Friend Sub Deactivate(ByVal entity As StarSystem)
        ' Only unregisters; the table entry is left as it is.
        entity.Unregister()
    End Sub

    Friend Function CreateLink(ByVal first As StarSystem, ByVal second As StarSystem, ByVal shade As Color, ByVal tetherRadius As Single, ByVal wander As Single) As Tether
        Return New Tether(first, second, shade, tetherRadius, wander)
    End Function

    Private Function InterpolateSingle(ByVal o As Single, ByVal t As Single, ByVal percent As Single) As Single
        ' Linear interpolation: percent 0 gives o, 1 gives t, and 0.25 between 0 and 8 gives 2.
        Return ((t - o) * percent + o)
    End Function

#End Region

#Region "Logic"

    '* Returns whether all are complete
    Friend Overridable Function AreAllComplete() As Boolean
        ' Each object of this kind is cast to PlayerShip, so any other type here throws
        ' InvalidCastException. An empty list makes the result True.
        Dim lF As IList(Of SpaceObject) = myWorld.Entities.GetOfKind(SpawnData.SpawnKind02)
        For i As Integer = 0 To lF.Count - 1
            If Not CType(lF.Item(i), PlayerShip).CanEscape() Then Return False
        Next i
        Return True
    End Function

#End Region

#Region "Special Classes"

    '* StateBehavior
    Friend Class StateBehavior

#Region "Vars"

        ''' <summary>
        ''' Set by GameState.SetState before OnEnter.
        ''' </summary>
        Private mySO As GameState
        Private doDraw As Integer
        Private DoneLoadContent As Boolean

#End Region

#Region "Init"

        Friend Sub New()
        End Sub

#End Region

#Region "Gets & Sets"

        '* GetOwner
        Friend Function GetOwner() As GameState
            Return mySO
        End Function

        '* SetOwner
        Friend Sub SetOwner(ByVal owner As GameState)
            mySO = owner
        End Sub

#End Region

#Region "Events"

        Friend Overridable Sub OnEnter()
        End Sub

        Friend Overridable Sub OnLeave()
        End Sub

        Friend Overridable Sub OnUpdate()
        End Sub

        Friend Overridable Sub OnRender()
        End Sub

#End Region

#Region "Methods - Content"

        Friend Overridable Sub LoadContent(context As DrawContext)
            '* Content can only be obtained from the draw context.
            If DoneLoadContent = False Then
                ' The flag limits OnContentLoad to once per behavior instance; the ContentManager
                ' is reached through the context's screen and game.
                OnContentLoad(context.GetScreen().GetGame().Content)
                DoneLoadContent = True
            End If
        End Sub

        Protected Overridable Sub OnContentLoad(c As Microsoft.Xna.Framework.Content.ContentManager)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Signature of the Finished event.
    ''' </summary>
    Friend Delegate Sub StateCallback()
    Friend Delegate Sub MessageHandler(message As String)

#End Region

End Class
