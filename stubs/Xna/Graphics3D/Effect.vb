' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Effect and EffectPool. An effect has every
' parameter and technique it is asked for (made on first request, then the same object); Begin/End/CommitChanges do
' nothing, since nothing is drawn.
Namespace Microsoft.Xna.Framework.Graphics

    Public Class Effect
        Inherits GraphicsResource

        Private ReadOnly _parameters As New EffectParameterCollection()
        Private ReadOnly _techniques As New EffectTechniqueCollection()
        Private _currentTechnique As EffectTechnique

        ''' <summary>A blank effect (a placeholder for a shader that is not loaded): its first technique is current.</summary>
        Friend Sub New(graphicsDevice As GraphicsDevice)
            Me.GraphicsDevice = graphicsDevice
            _currentTechnique = _techniques(0)
        End Sub

        Public ReadOnly Property Parameters As EffectParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Public ReadOnly Property Techniques As EffectTechniqueCollection
            Get
                Return _techniques
            End Get
        End Property

        Public Property CurrentTechnique As EffectTechnique
            Get
                Return _currentTechnique
            End Get
            Set(value As EffectTechnique)
                _currentTechnique = value
            End Set
        End Property

        Public Sub Begin()
        End Sub

        Public Sub Begin(saveStateMode As SaveStateMode)
        End Sub

        Public Sub [End]()
        End Sub

        Public Sub CommitChanges()
        End Sub
    End Class

    ''' <summary>Shares parameters between effects in XNA; here only a type that BasicEffect's constructor takes.</summary>
    Public NotInheritable Class EffectPool
        Friend Sub New()
        End Sub
    End Class

End Namespace
