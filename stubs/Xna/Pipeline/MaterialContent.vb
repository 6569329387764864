' Part of the stand-in for the XNA Framework 3.1 (which does not run here): build-time materials (MaterialContent,
' BasicMaterialContent, EffectMaterialContent), the texture references they hold, and the EffectContent and
' TextureContent they refer to.
Namespace Microsoft.Xna.Framework.Content.Pipeline.Graphics

    Public Class MaterialContent
        Inherits ContentItem

        Private ReadOnly _textures As New TextureReferenceDictionary()

        Public ReadOnly Property Textures As TextureReferenceDictionary
            Get
                Return _textures
            End Get
        End Property
    End Class

    ''' <summary>A material drawn with the basic effect; its Texture is the texture named "Texture".</summary>
    Public Class BasicMaterialContent
        Inherits MaterialContent

        Friend Const TextureKey As String = "Texture"

        Public Property Texture As ExternalReference(Of TextureContent)
            Get
                Dim reference As ExternalReference(Of TextureContent) = Nothing
                Textures.TryGetValue(TextureKey, reference)
                Return reference
            End Get
            Set(value As ExternalReference(Of TextureContent))
                If value Is Nothing Then
                    Textures.Remove(TextureKey)
                Else
                    Textures(TextureKey) = value
                End If
            End Set
        End Property
    End Class

    ''' <summary>A material drawn with an effect from another file.</summary>
    Public Class EffectMaterialContent
        Inherits MaterialContent

        Public Property Effect As ExternalReference(Of EffectContent)
    End Class

    Public NotInheritable Class TextureReferenceDictionary
        Inherits Dictionary(Of String, ExternalReference(Of TextureContent))
    End Class

    Public Class EffectContent
        Inherits ContentItem
    End Class

    Public MustInherit Class TextureContent
        Inherits ContentItem

        Protected Sub New()
        End Sub
    End Class

End Namespace
