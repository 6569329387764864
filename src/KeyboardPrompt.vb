' Shows the platform's on-screen keyboard and hands the typed text to a callback on the game's
' update loop. Begin registers WhileTrue as an update override and starts the asynchronous input.
' KeyboardInputDone runs when input finishes; it stores the text and raises a flag. WhileTrue
' checks that flag on each update and, once the guide has closed, unregisters itself and invokes
' the callback with the text and the caller's tag.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.GamerServices


Friend NotInheritable Class KeyboardPrompt
    Private ReadOnly game As DebugDrawGame
    Private keyboardIsActive As Boolean
    Private inputDone As Boolean
    Private buffer As String
    Private del As InputCallback
    Private context As Object

    Public Sub New(ByVal _game As DebugDrawGame)
        MyBase.New()
        game = _game

    End Sub
    Public Shared Sub ShowKeyboard(ByVal game As DebugDrawGame, ByVal player As PlayerIndex, ByVal title As String, ByVal description As String, ByVal def As String, ByVal callback__1 As InputCallback, ByVal tag As Object)
        ' A fresh instance is made per call, so only the Guide.IsVisible check can reject an
        ' overlapping prompt here.
        Dim hkv As KeyboardPrompt = New KeyboardPrompt(game)
        hkv.Begin(player, title, description, def, callback__1, tag)
    End Sub
    Public Sub Begin(ByVal player As PlayerIndex, ByVal title As String, ByVal description As String, ByVal def As String, ByVal callback__1 As InputCallback, ByVal tag As Object)
        If Guide.IsVisible Then
            Throw New InvalidOperationException("BeginShowKeyboardInput can only be called once at a time")
        End If
        If keyboardIsActive Then
            Throw New InvalidOperationException("The keyboard has already been activated")
        End If
        keyboardIsActive = True
        game.AddUpdateOverride(AddressOf WhileTrue)
        inputDone = False
        Guide.BeginShowKeyboardInput(player, title, description, def, AddressOf KeyboardInputDone, Me)
        del = callback__1
        context = tag
    End Sub
    Private Sub KeyboardInputDone(ByVal result As IAsyncResult)
        buffer = Guide.EndShowKeyboardInput(result)
        ' Makes the buffer write visible to the update thread before it sees inputDone set.
        System.Threading.Thread.MemoryBarrier()
        inputDone = True
    End Sub
    Private Sub WhileTrue()
        ' Waits until the input has finished and the guide has gone before acting.
        If Not inputDone OrElse Guide.IsVisible Then
            Return
        End If
        game.RemoveUpdateOverride(AddressOf WhileTrue)
        keyboardIsActive = False
        If del IsNot Nothing Then
            del.Invoke(buffer, context)
        End If
    End Sub
    Public Function HasResult() As Boolean
        Return buffer IsNot Nothing
    End Function
    Public Function GetResult() As String
        Return buffer
    End Function

    Public Delegate Sub InputCallback(ByVal inputSTR As String, ByVal source As Object)
End Class
