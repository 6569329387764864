''' <summary>
''' Gathers input from the four gamepads, one keyboard and the mouse into tracker objects that the
''' rest of the game reads. When built with a DebugDrawGame, it hooks OnGameUpdating into the game's
''' updating callbacks so that Update runs each tick. Unsubscribe, which the finalizer also calls,
''' removes that hook. Update refreshes every gamepad tracker, then makes the lowest-numbered
''' connected pad the ActiveGamePad and records its PlayerIndex.
''' </summary>
Public NotInheritable Class InputState
    Private _game As DebugDrawGame

    Public Sub New()
        Initialize()
    End Sub

    Public Sub New(ByVal parentScreen As DebugDrawGame)
        _game = parentScreen
        Initialize()
        parentScreen.AddUpdating(AddressOf OnGameUpdating)
    End Sub

    ''' <summary>
    ''' Both constructors call this, so the fixed arrays and Mouse are filled before any Update and
    ''' no tracker slot is Nothing.
    ''' </summary>
    Private Sub Initialize()
        For i As Integer = 0 To GamePads.Length - 1
            GamePads(i) = New GamePadTracker
        Next
        For i As Integer = 0 To _keyboards.Length - 1
            _keyboards(i) = New KeyboardTracker
        Next
        Mouse = New MouseHub
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Unsubscribe()
        Finally
            MyBase.Finalize()
        End Try
    End Sub

    Public Sub Update()
        ' Reset first, so a pad that disconnected since the last frame stops being active. With no
        ' pad connected, ActiveGamePad stays the private empty tracker and the player stays
        ' Nothing.
        Me.ActiveGamePad = Me._noGamePad
        Me._connectedPlayer = Nothing

        Dim set_main_gamepad As Boolean = False
        For i As Integer = 0 To GamePads.Length - 1
            GamePads(i).Update(Microsoft.Xna.Framework.Input.GamePad.GetState(CType(i, Microsoft.Xna.Framework.PlayerIndex)))


            ' The flag keeps the first connected index. For example, with pads at indices 1 and 3
            ' connected, index 1 becomes active as PlayerTwo.
            If set_main_gamepad = False AndAlso GamePads(i)._current.IsConnected Then
                Me.ActiveGamePad = GamePads(i)
                Me._connectedPlayer = CType(i, Microsoft.Xna.Framework.PlayerIndex)
                set_main_gamepad = True
            End If
        Next


        _keyboards(0).Update(Microsoft.Xna.Framework.Input.Keyboard.GetState())
        Mouse.Update(Microsoft.Xna.Framework.Input.Mouse.GetState())
    End Sub

    Private Sub OnGameUpdating()
        Update()
    End Sub

    Public GamePads(3) As GamePadTracker
    Public ActiveGamePad As GamePadTracker = New GamePadTracker


    Private ReadOnly _noGamePad As New GamePadTracker


    Public Function CountConnected() As Integer

        Dim gamepadCount As Integer = 0

        For i As Integer = 0 To GamePads.Length - 1
            If GamePads(i)._current.IsConnected Then gamepadCount += 1
        Next

        Return gamepadCount
    End Function

    Private _connectedPlayer As System.Nullable(Of Microsoft.Xna.Framework.PlayerIndex) = Nothing
    Public Function GetConnectedPlayer() As System.Nullable(Of Microsoft.Xna.Framework.PlayerIndex)
        Return _connectedPlayer
    End Function

    Public Function WasButtonPressed(ByVal index As Microsoft.Xna.Framework.PlayerIndex, ByVal button As Microsoft.Xna.Framework.Input.Buttons) As Boolean
        Dim i As Integer = CInt(index)

        ' True only on the frame the button goes from up to down, judged from the tracker's
        ' previous and current states, so it depends on Update having run.
        Return GamePads(i)._previous.IsButtonUp(button) AndAlso GamePads(i)._current.IsButtonDown(button)
    End Function
    Public Function GetGamePad(ByVal positionIndex As Microsoft.Xna.Framework.PlayerIndex) As GamePadTracker
        Return GamePads(CInt(positionIndex))
    End Function

    ''' <summary>
    ''' This array has a single slot, index 0, which is the only one Update fills.
    ''' </summary>
    Private _keyboards(0) As KeyboardTracker
    Public Function GetKeyboard() As KeyboardTracker
        Return _keyboards(0)
    End Function
    Public Function GetKeyboard(ByVal positionIndex As Integer) As KeyboardTracker
        Return _keyboards(positionIndex)
    End Function
    Public Function GetKeyboard(ByVal positionIndex As Microsoft.Xna.Framework.PlayerIndex) As KeyboardTracker
        Return _keyboards(CInt(positionIndex))
    End Function

    Public Mouse As MouseHub

    Public Sub Unsubscribe()
        If _game IsNot Nothing Then
            _game.RemoveUpdating(AddressOf OnGameUpdating)
            _game = Nothing
        End If
    End Sub
End Class
