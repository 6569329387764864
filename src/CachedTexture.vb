' Holds one texture and stores it through StorageManager. Load reads a previously saved copy from
' the storage container when one exists. Otherwise it fades the current texture's borders toward
' transparent and saves that result as a PNG, so later runs load the faded image directly.
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class CachedTexture

#Region "Vars"

    ''' <summary>
    ''' Set by the constructor, replaced by Load when a saved file is found, and edited in place by
    ''' FadeEdges.
    ''' </summary>
    Protected _texture As Texture2D

#End Region

#Region "Init"

    Sub New(ByVal t As Texture2D)
        _texture = t
    End Sub

#End Region

#Region "Gets & Sets"

    Public Function GetTexture() As Texture2D
        Return _texture
    End Function

#End Region

#Region "Methods"

    '* Load
    Public Sub Load(ByVal g As GraphicsDevice, ByVal s As StorageManager, ByVal o As String)
        '*
        Dim filename As String = o & StringResolver.Lookup(1016173074)
        ' The name is o plus a fixed suffix from StringResolver. GetFilePath throws when no
        ' storage device is selected, so a device must be chosen before Load.
        Dim path As String = s.GetFilePath(filename)
        If System.IO.File.Exists(path) Then
            Using readStream As System.IO.Stream = s.OpenFile(filename, IO.FileMode.Open)
                ' A saved file is used as is, without fading again, because it was written after
                ' FadeEdges had already run.
                _texture = Texture2D.FromFile(g, readStream)
            End Using
            Return
        End If
        '*
        FadeEdges()
        'Save to file
        _texture.Save(path, ImageFileFormat.Png)
    End Sub

    '* FadeEdges
    'Dampens alpha values to a degree. 
    Public Sub FadeEdges()
        ' The outer third on each side ramps alpha linearly from 0 at the border; the middle third
        ' is left untouched. Existing alpha is replaced, not scaled. Example on 300x300: x=50
        ' gives x_per 0.1667, scaled to 0.5; y=150 lies in the middle, so y_per is 1; alpha
        ' becomes Fix(127.5)=127. Corners take the smaller factor.
        For x As Integer = 0 To _texture.Width - 1
            For y As Integer = 0 To _texture.Height - 1
                '*
                Dim c As Color = TextureTools.GetPixel(_texture, x, y)
                Dim x_per As Single = CType(x, Single) / CType(_texture.Width, Single)
                Dim y_per As Single = CType(y, Single) / CType(_texture.Height, Single)
                Dim fliter_width As Single = 1 / 3
                Dim filter_end As Single = 1 - fliter_width
                '*
                If x_per < fliter_width Then
                    x_per = x_per / fliter_width
                ElseIf x_per > filter_end Then 'Is On Xdge
                    x_per = 1 - (x_per - filter_end) / fliter_width
                Else : x_per = 1.0F
                End If
                '*
                If y_per < fliter_width Then
                    y_per = y_per / fliter_width
                ElseIf y_per > filter_end Then 'Is On Ydge
                    y_per = 1 - (y_per - filter_end) / fliter_width
                Else : y_per = 1.0F
                End If
                '* Only If Not Both Fully Inside
                If x_per = 1.0F AndAlso y_per <> 1.0F Then
                    c.A = CByte(Fix(255.0F * y_per))
                    TextureTools.SetPixel(_texture, x, y, c)
                ElseIf y_per = 1.0F AndAlso x_per <> 1.0F Then
                    c.A = CByte(Fix(255.0F * x_per))
                    TextureTools.SetPixel(_texture, x, y, c)
                ElseIf x_per <> 1.0F AndAlso y_per <> 1.0F Then
                    c.A = CByte(Fix(255.0F * Math.Min(x_per, y_per)))
                    TextureTools.SetPixel(_texture, x, y, c)
                End If
            Next
        Next
    End Sub

#End Region

End Class
