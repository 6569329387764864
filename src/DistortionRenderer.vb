Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' Distorts a scene texture with a stack of ripples.
''' </summary>
Public NotInheritable Class DistortionRenderer

    Private Batch As SpriteBatch

    Private Content As ContentManager

    ''' <summary>
    ''' Stores the effect.
    ''' </summary>
    Private Effect As Effect

    ''' <summary>
    ''' Render target to apply the distortion to.
    ''' </summary>
    Private RenderTarget As RenderTarget2D

    ''' <summary>
    ''' Distorted image.
    ''' </summary>
    Private DistortedTexture As Texture2D

    ''' <summary>
    ''' The ripples to apply.
    ''' </summary>
    Private RippleStack As LinkedList(Of Ripple)

    Private SceneTexture As Texture2D

    Private Owner As DebugDrawGame

    ''' <summary>
    ''' LoadContent runs here, so the game's graphics device and content manager must already exist
    ''' when this is created.
    ''' </summary>
    Public Sub New(ByVal game As DebugDrawGame)

        ' Set the game
        Me.Owner = game

        ' Set the content
        Me.Content = game.Content

        ' Set up the ripple stack.
        Me.RippleStack = New LinkedList(Of Ripple)()

        ' Initialize the effect.
        Me.LoadContent()

    End Sub

    ''' <summary>
    ''' Gets the texture that the renderer will distort.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetSourceTexture() As Texture2D
        Return Me.SceneTexture
    End Function

    Public Sub SetSourceTexture(ByVal value As Texture2D)
        Me.SceneTexture = value
    End Sub

    ''' <summary>
    ''' Adds a ripple at the bottom of the stack immediatly (for this update).
    ''' </summary>
    ''' <param name="position"></param>
    Public Sub AddRipple(ByVal position As Vector2)

        ' This overload does not check the ripple limit used by the other overload.
        Dim newRipple As New Ripple(position)
        Me.RippleStack.AddLast(newRipple)

    End Sub

    ''' <summary>
    ''' Adds a ripple at the bottom of the stack immediatly (for this update).
    ''' </summary>
    ''' <param name="newRipple"></param>
    Public Sub AddRipple(ByVal newRipple As Ripple)

        ' No more than 10 ripples at a time.
        If Me.RippleStack.Count > 10 Then
            ' The check is Count > 10, so the stack can reach 11 ripples before further adds are
            ' dropped.
            Return
        End If

        Me.RippleStack.AddLast(newRipple)

    End Sub

    ''' <summary>
    ''' Gets the number of ripples in the stack.
    ''' </summary>
    ''' <returns></returns>
    Public Function RippleCount() As Integer

        Return Me.RippleStack.Count

    End Function

    ''' <summary>
    ''' The render target is half the preferred back buffer in each dimension, so 1280x720 gives
    ''' 640x360. The surface format is passed as a raw enum value.
    ''' </summary>
    Protected Sub LoadContent()

        ' Load the effect.
        Me.Effect = Me.Content.Load(Of Effect)(StringResolver.Lookup(1016151077))

        ' Load the sprite batch.
        Me.Batch = New SpriteBatch(Me.Owner.GraphicsDevice)

        ' Create a new render target
        Me.RenderTarget = New RenderTarget2D(Me.Owner.GraphicsDevice, Me.Owner.Graphics.PreferredBackBufferWidth \ 2, Me.Owner.Graphics.PreferredBackBufferHeight \ 2, 1, CType(23, SurfaceFormat))

    End Sub

    ''' <summary>
    ''' Only the last fetched distorted texture is disposed here.
    ''' </summary>
    Protected Overrides Sub Finalize()

        Try

            If Me.DistortedTexture IsNot Nothing Then

                Me.DistortedTexture.Dispose()
                Me.DistortedTexture = Nothing

            End If

        Finally
            MyBase.Finalize()
        End Try

    End Sub

    Public Sub Update(ByVal time As GameTime)

        ' Every ripple animates at 1.2 times game time before its own Speed is applied.
        Dim toGameTime As System.TimeSpan = time.ElapsedGameTime

        ' Get seconds that passed
        Dim elapsedSeconds As Single = CSng(toGameTime.TotalSeconds)

        ' Multiply elapsed seconds by this number to get the ripple speed (for anims).
        elapsedSeconds *= 1.2F

        ' Get the linked list for easy access.
        Dim linkedList As LinkedList(Of Ripple) = Me.RippleStack

        ' Iterate over the stack.
        Dim node As LinkedListNode(Of Ripple) = linkedList.First

        Do While node IsNot Nothing

            Dim value As Ripple = node.Value
            ' The next node is taken before any Remove, because a removed node has no Next.
            Dim nextNode As LinkedListNode(Of Ripple) = node.Next

            value.Age += elapsedSeconds * value.Speed
            ' Distortion closes 10% of the gap to 0.25 each update, then is capped at 0.25 times
            ' Scale: from 0 it goes 0.025, then 0.0475.
            value.Distortion = value.Distortion + (0.25F - value.Distortion) * 0.1F
            value.Distortion = MathHelper.Clamp(value.Distortion, 0.0F, 0.25F * value.Scale)
            ' At 60 updates a second the scaled step is 1/60 * 1.2 = 0.02. With the default Speed
            ' of 0.2, Life falls by 0.02 * 7 * 0.2 = 0.028 per update, so a Life of 2 lasts about
            ' 72 updates.
            value.Life -= elapsedSeconds * 7.0F * value.Speed
            If value.Life < 0.0F Then
                node.List.Remove(node)
            Else
                ' A surviving ripple's Life is kept within 0 to 2.
                value.Life = MathHelper.Clamp(value.Life, 0.0F, 2.0F)
            End If
            ' Ripple is a structure, so the changed copy has to be written back to the node or the
            ' update is lost.
            node.Value = value
            node = nextNode

        Loop

    End Sub

    Public Sub Draw(ByVal time As GameTime)

        ' Nothing is drawn, and no ripple is applied, until a source texture is set.
        If Me.SceneTexture Is Nothing Then
            Return
        End If

        ' BeginBlur leaves the back buffer as the render target and DistortedTexture holding the output
        ' of the last ripple.
        Me.BeginBlur()

        Me.Owner.GraphicsDevice.Clear(Color.Black)

        ' Apply the effect.
        Me.Effect.CurrentTechnique = Me.Effect.Techniques(StringResolver.Lookup(1016151496))
        ' The accumulated ripple texture goes to the effect as a parameter, while the scene
        ' texture is drawn as the sprite.
        Me.Effect.Parameters(StringResolver.Lookup(1016151513)).SetValue(Me.DistortedTexture)
        Dim effectPass As EffectPass = Me.Effect.CurrentTechnique.Passes(0)
        Me.Effect.Begin()
        Me.Batch.Begin(SpriteBlendMode.None, SpriteSortMode.Deferred, SaveStateMode.None)
        effectPass.Begin()

        ' Draw the distorted image.
        Me.Batch.Draw(Me.SceneTexture, New Rectangle(0, 0, Me.Owner.GraphicsDevice.PresentationParameters.BackBufferWidth, Me.Owner.GraphicsDevice.PresentationParameters.BackBufferHeight), Color.White)

        effectPass.[End]()
        Me.Batch.[End]()
        Me.Effect.[End]()

    End Sub

    ''' <summary>
    ''' The ripples are applied one after another through the same render target, each pass reading
    ''' the previous result, so they build up in list order.
    ''' </summary>
    Private Sub BeginBlur()

        ' Clear the render target so that it may be used.
        Me.Owner.GraphicsDevice.SetRenderTarget(0, Me.RenderTarget)
        ' The target is cleared and then unset so GetTexture returns a black texture as the start
        ' for the first ripple.
        Me.Owner.GraphicsDevice.Clear(Color.Black)
        Me.Owner.GraphicsDevice.SetRenderTarget(0, Nothing)

        ' Return the render target contents from the graphics card.
        Me.DistortedTexture = Me.RenderTarget.GetTexture()

        ' On a new frame, iterate over each ripple to apply.
        For Each ripple As Ripple In Me.RippleStack

            ' Set the current render target.
            Me.Owner.GraphicsDevice.SetRenderTarget(0, Me.RenderTarget)

            ' Get the distortion technique.
            Me.Effect.CurrentTechnique = Me.Effect.Techniques(StringResolver.Lookup(1016151531))

            ' Assign the ripple variables.
            Me.Effect.Parameters(StringResolver.Lookup(1016151544)).SetValue(ripple.Distortion)
            Me.Effect.Parameters(StringResolver.Lookup(1016151437)).SetValue(ripple.Life)
            Me.Effect.Parameters(StringResolver.Lookup(1016151427)).SetValue(ripple.Center)
            Me.Effect.Parameters(StringResolver.Lookup(1016151513)).SetValue(Me.DistortedTexture)

            ' Get the pass.
            Dim effectPass As EffectPass = Me.Effect.CurrentTechnique.Passes(0)

            ' Begin the effect
            Me.Effect.Begin()

            ' Begin the sprite batch.
            Me.Batch.Begin(SpriteBlendMode.None, SpriteSortMode.Deferred, SaveStateMode.None)

            ' Begin the first pass.
            effectPass.Begin()

            ' Draw the texture.
            Me.Batch.Draw(Me.DistortedTexture, Vector2.Zero, Color.White)

            ' End the pass.
            effectPass.[End]()

            ' End the sprite batch.
            Me.Batch.[End]()

            ' End the effect.
            Me.Effect.[End]()

            ' Save the current backbuffer to a render target.
            Me.Owner.GraphicsDevice.SetRenderTarget(0, Nothing)
            ' The target is unset before GetTexture so the texture the next ripple reads holds
            ' this pass's result.
            Me.DistortedTexture = Me.RenderTarget.GetTexture()

        Next

    End Sub

    ''' <summary>
    ''' Represents one ripple of the distortion.
    ''' </summary>
    Public Structure Ripple

#Region "Fields"

        ''' <summary>
        ''' Elapsed time since this ripple was created.
        ''' </summary>
        Public Age As Single

        ''' <summary>
        ''' The current distortion strength.
        ''' </summary>
        Public Distortion As Single

        ''' <summary>
        ''' The remaining life of the ripple.
        ''' </summary>
        Public Life As Single

        ''' <summary>
        ''' The screen position of the ripple.
        ''' </summary>
        Public Center As Vector2

        ''' <summary>
        ''' Scales the maximum distortion.
        ''' </summary>
        Public Scale As Single

        ''' <summary>
        ''' The speed of the ripple.
        ''' </summary>
        Public Speed As Single

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Creates a new ripple.
        ''' </summary>
        ''' <param name="position">The screen coordinates of the ripple.</param>
        Public Sub New(ByVal position As Vector2)

            ' Set the position coordinates.
            Me.Center = position

            ' The elapsed time starts at 0.
            Me.Age = 0

            ' The distortion starts at 0.
            Me.Distortion = 0.0F

            ' Set the life.
            Me.Life = 2

            ' Set the scale.
            Me.Scale = 1.0F

            ' Set the speed.
            Me.Speed = 0.2F

        End Sub

#End Region

    End Structure

End Class
