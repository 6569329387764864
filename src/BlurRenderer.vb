' Blurs a filtered copy of the back buffer and lays it over the original. ApplyBlur resolves the
' back buffer and the extract effect draws it into the Low render target. One gaussian effect then
' blurs Low horizontally into High and High vertically back into Low. A combine effect finally
' draws Low together with the original onto the back buffer. Every shader value comes from the
' current EmitterPreset, read again on each call, and SetBlurParameters rebuilds the kernel before
' each pass because only the step direction differs.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' Blurs the back buffer with a two pass gaussian blur and combines it with the original image.
''' </summary>
Friend NotInheritable Class BlurRenderer

    Private mGame As DebugDrawGame
    Private mPostProcessor As PostProcessor
    Private mExtractShader As Effect
    Private mCombineShader As Effect
    Private mGausianShader As Effect
    ''' <summary>
    ''' Starts at the first preset; a SetSettings call is picked up by the next ApplyBlur.
    ''' </summary>
    Private mSettings As EmitterPreset = EmitterPreset.Presets(0)

    Public Sub New(ByVal game As DebugDrawGame, ByVal postProcessor As PostProcessor)
        mGame = game
        ' game is stored before this check and the three effects load through its content manager,
        ' so a null game stops construction before any load.
        If game Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(1016173892))
        End If
        mPostProcessor = postProcessor
        mExtractShader = game.Content.Load(Of Effect)(StringResolver.Lookup(1016173003))
        mCombineShader = game.Content.Load(Of Effect)(StringResolver.Lookup(1016173055))
        mGausianShader = game.Content.Load(Of Effect)(StringResolver.Lookup(1016172947))
    End Sub

    Public Function GetSettings() As EmitterPreset
        Return mSettings
    End Function

    Public Sub SetSettings(ByVal settings As EmitterPreset)
        mSettings = settings
    End Sub

    Public Sub ApplyBlur()
        Dim backBuffer As Texture2D = mPostProcessor.ResolveBackBuffer()

        'Extract the bright parts
        mExtractShader.Parameters(StringResolver.Lookup(1016172871)).SetValue(GetSettings().Speed)
        ' The value from the preset's Speed is set before this draw so the extract effect uses it
        ' while writing into Low.
        mPostProcessor.DrawToTarget(backBuffer, PostProcessor.RenderTargetSlot.Low, mExtractShader)

        'Horizontal pass
        SetBlurParameters(1.0F / mPostProcessor.GetTarget(PostProcessor.RenderTargetSlot.Low).Width, 0.0F)
        mPostProcessor.ResetRenderTarget()
        ' Low and High swap between source and destination so no pass reads the target it is
        ' writing.
        mPostProcessor.DrawToTarget(mPostProcessor.GetTarget(PostProcessor.RenderTargetSlot.Low).GetTexture(), PostProcessor.RenderTargetSlot.High, mGausianShader)

        'Vertical pass
        SetBlurParameters(0.0F, 1.0F / mPostProcessor.GetTarget(PostProcessor.RenderTargetSlot.Low).Height)
        mPostProcessor.ResetRenderTarget()
        mPostProcessor.DrawToTarget(mPostProcessor.GetTarget(PostProcessor.RenderTargetSlot.High).GetTexture(), PostProcessor.RenderTargetSlot.Low, mGausianShader)

        'Combine with the original image
        Dim parameters As EffectParameterCollection = mCombineShader.Parameters
        parameters(StringResolver.Lookup(1016172880)).SetValue(GetSettings().Spread)
        parameters(StringResolver.Lookup(1016172925)).SetValue(GetSettings().Damping)
        parameters(StringResolver.Lookup(1016172809)).SetValue(GetSettings().Weight)
        parameters(StringResolver.Lookup(1016172819)).SetValue(GetSettings().Fade)
        ' The resolved original goes to texture slot 1 for the combine effect, while the blurred
        ' Low texture is passed as the drawn source.
        mGame.GraphicsDevice.Textures(1) = backBuffer
        mPostProcessor.ResetRenderTarget()
        mPostProcessor.DrawToBackBuffer(mPostProcessor.GetTarget(PostProcessor.RenderTargetSlot.Low).GetTexture(), mCombineShader)
    End Sub

    ''' <summary>
    ''' Fills the sample weights and offsets of the blur shader for one direction.
    ''' </summary>
    Private Sub SetBlurParameters(ByVal dx As Single, ByVal dy As Single)
        Dim weightsParameter As EffectParameter = mGausianShader.Parameters(StringResolver.Lookup(1016172860))
        Dim offsetsParameter As EffectParameter = mGausianShader.Parameters(StringResolver.Lookup(1016176328))

        ' Kernel size follows the length of the weights array in the effect. Index 0 is the center
        ' tap and each loop pass fills one mirrored pair, so a count of 15 fills indices 1 to 14
        ' over seven passes.
        Dim sampleCount As Integer = weightsParameter.Elements.Count
        Dim sampleWeights(sampleCount - 1) As Single
        Dim sampleOffsets(sampleCount - 1) As Vector2

        sampleWeights(0) = ComputeGaussian(0.0F)
        sampleOffsets(0) = New Vector2(0.0F)

        Dim totalWeights As Single = sampleWeights(0)

        For i As Integer = 0 To sampleCount \ 2 - 1
            Dim weight As Single = ComputeGaussian(i + 1)
            sampleWeights(i * 2 + 1) = weight
            sampleWeights(i * 2 + 2) = weight
            totalWeights += weight * 2.0F

            ' Pairs step two texels apart starting at 1.5, so they sit at ±1.5, ±3.5, ±5.5 texels
            ' along (dx, dy).
            Dim sampleOffset As Single = i * 2 + 1.5F
            Dim delta As Vector2 = New Vector2(dx, dy) * sampleOffset
            sampleOffsets(i * 2 + 1) = delta
            sampleOffsets(i * 2 + 2) = -delta
        Next

        ' Dividing by the sum (center plus twice each pair weight) makes the weights add to 1,
        ' which keeps overall brightness and cancels the constant factor of ComputeGaussian.
        For i As Integer = 0 To sampleWeights.Length - 1
            sampleWeights(i) /= totalWeights
        Next

        weightsParameter.SetValue(sampleWeights)
        offsetsParameter.SetValue(sampleOffsets)
    End Sub

    Private Function ComputeGaussian(ByVal n As Single) As Single
        ' Lifetime serves as theta; after normalization only the exponent, falling with n² over
        ' 2·theta², shapes the kernel.
        Dim theta As Single = GetSettings().Lifetime
        Return CSng(1.0 / Math.Sqrt(2 * Math.PI * theta) * Math.Exp(-(n * n) / (2.0F * theta * theta)))
    End Function

End Class
