' Wraps the Guide's asynchronous message box so its result reaches a callback on the game's update
' loop instead of the async completion. BeginShow registers an update override and opens the box.
' OnClosed stores the result and marks it complete. OnUpdate waits for completion with the Guide
' hidden, then unregisters itself, clears the showing flag and invokes the callback with the
' result and state. The shared Show helpers build a new instance for each call.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.GamerServices

Friend NotInheritable Class MessageBox
    Private ReadOnly _game As DebugDrawGame
    Private _isShowing As Boolean
    Private _isCompleted As Boolean
    Private _callback As ResultCallback
    Private _state As Object
    Private _result As Integer? = Nothing

    Public Sub New(ByVal game As DebugDrawGame)
        _game = game
    End Sub

    Public Shared Sub Show(ByVal game As DebugDrawGame, ByVal player As PlayerIndex, ByVal title As String, ByVal text As String, ByVal buttons As IEnumerable(Of String), ByVal focusButton As Integer, ByVal icon As Microsoft.Xna.Framework.GamerServices.MessageBoxIcon, ByVal callback As ResultCallback, ByVal state As Object)
        Dim box As New MessageBox(game)
        box.BeginShow(player, title, text, buttons, focusButton, icon, callback, state)
    End Sub

    Public Shared Sub Show(ByVal game As DebugDrawGame, ByVal player As PlayerIndex, ByVal title As String, ByVal text As String, ByVal icon As Microsoft.Xna.Framework.GamerServices.MessageBoxIcon, ByVal callback As ResultCallback, ByVal state As Object)
        Dim box As New MessageBox(game)
        box.Show(player, title, text, icon, callback, state)
    End Sub

    Public Sub Show(ByVal player As PlayerIndex, ByVal title As String, ByVal text As String, ByVal icon As Microsoft.Xna.Framework.GamerServices.MessageBoxIcon, ByVal callback As ResultCallback, ByVal state As Object)
        ' A single button with a resolved label, focused at index 0.
        Dim buttons(0) As String
        buttons(0) = StringResolver.Lookup(1016174187)
        BeginShow(player, title, text, buttons, 0, icon, callback, state)
    End Sub

    Public Sub BeginShow(ByVal player As PlayerIndex, ByVal title As String, ByVal text As String, ByVal buttons As IEnumerable(Of String), ByVal focusButton As Integer, ByVal icon As Microsoft.Xna.Framework.GamerServices.MessageBoxIcon, ByVal callback As ResultCallback, ByVal state As Object)
        ' Opening fails while any Guide is visible or while this instance is already showing a
        ' box.
        If Guide.IsVisible Then
            Throw New InvalidOperationException(StringResolver.Lookup(1016174206))
        End If
        If _isShowing Then
            Throw New InvalidOperationException(StringResolver.Lookup(1016174106))
        End If
        _isShowing = True
        ' The override is registered before the box opens, so a later update always sees the
        ' completion.
        _game.AddUpdateOverride(New DebugDrawGame.UpdateHandler(AddressOf OnUpdate))
        _isCompleted = False
        Guide.BeginShowMessageBox(player, title, text, buttons, focusButton, icon, New AsyncCallback(AddressOf OnClosed), Me)
        ' The callback and state are stored after the box starts; only OnUpdate reads them, and
        ' only after completion.
        _callback = callback
        _state = state
    End Sub

    Private Sub OnClosed(ByVal asyncResult As IAsyncResult)
        ' The result is a nullable button index, and HasResult reports whether it has a value.
        _result = Guide.EndShowMessageBox(asyncResult)
        _isCompleted = True
    End Sub

    Private Sub OnUpdate()
        ' Finishing also waits for the Guide to be hidden, not just for the async completion.
        If Not _isCompleted OrElse Guide.IsVisible Then
            Return
        End If
        ' A new delegate over the same instance method compares equal to the one added in
        ' BeginShow.
        _game.RemoveUpdateOverride(New DebugDrawGame.UpdateHandler(AddressOf OnUpdate))
        _isShowing = False
        If _callback IsNot Nothing Then
            _callback.Invoke(_result, _state)
        End If
    End Sub

    Public Function HasResult() As Boolean
        Return _result.HasValue
    End Function

    Public Function GetResult() As Integer?
        Return _result
    End Function

    Public Delegate Sub ResultCallback(ByVal result As Integer?, ByVal state As Object)
End Class
