' Shows a centred spinner image with a caption beneath it. The Initialized handler loads the
' image, and the Drawn handler draws both only after initialization. IsDrawn reports whether at
' least one such draw has happened.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' A GUI panel that shows a loading spinner with a caption.
''' </summary>
Friend NotInheritable Class TexturedPanel
    Inherits UiPanel

    Private drawn As Boolean
    Private lSpinner As Texture2D

    Public Sub New(host As DebugDrawGame)
        MyBase.New(host)

        AddHandler MyBase.Initialized, New UiPanel.InitializedHandler(Sub()
                                                          lSpinner = GetHost().Content.Load(Of Texture2D)("SpinnerL")
                                                      End Sub)
        AddHandler MyBase.Drawn, New DebugDrawGame.DrawHandler(Sub()
                                                   ' Drawing waits for initialization, so lSpinner is
                                                   ' loaded before its Width and Height are read.
                                                   If IsInitialized() Then
                                                       Dim spin As Vector2 = GetHost().GetViewportCenter()
                                                       GetHost().ShapeBatch.Begin()
                                                       ' The top-left corner is the centre minus half the
                                                       ' texture size; a 64x64 spinner at centre (400, 300)
                                                       ' is drawn from (368, 268).
                                                       GetHost().ShapeBatch.Draw(lSpinner, New Vector2(spin.X - lSpinner.Width \ 2, spin.Y - lSpinner.Height \ 2), Color.White)
                                                       GetHost().ShapeBatch.End()
                                                       ' The caption sits 50 pixels below the spinner's
                                                       ' bottom edge, centred horizontally on the viewport
                                                       ' centre.
                                                       GetHost().DrawText("Loading Musical Data...", New Vector2(spin.X, spin.Y + lSpinner.Height \ 2 + 50.0F), 24.0F, Color.White, HorizontalAlign.Center)
                                                       ' This is set on the first draw and never reset
                                                       ' here, so IsDrawn stays True afterwards.
                                                       drawn = True
                                                   End If
                                               End Sub)
    End Sub

    Public Function IsDrawn() As Boolean
        Return drawn
    End Function
End Class
