' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Guide. Nothing is shown; every dialog
' completes at once, as if the user pressed nothing: the callback runs before Begin... returns.
Imports Microsoft.Xna.Framework.Storage

Namespace Microsoft.Xna.Framework.GamerServices

    Public NotInheritable Class Guide
        Private Sub New()
        End Sub

        ''' <summary>No Guide UI is ever on screen.</summary>
        Public Shared ReadOnly Property IsVisible As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The title and description are ignored and the default text comes back unchanged. The XNA
        ''' Guide instead shows an input box, finishes only when the user closes it, and throws
        ''' GuideAlreadyVisibleException while another Guide dialog is open.
        ''' </summary>
        Public Shared Function BeginShowKeyboardInput(player As PlayerIndex, title As String, description As String, defaultText As String, callback As AsyncCallback, state As Object) As IAsyncResult
            Return GuideResult.Complete(GuideResult.Dialog.Keyboard, defaultText, callback, state)
        End Function

        ''' <summary>The text the user accepted: the default text, untouched.</summary>
        Public Shared Function EndShowKeyboardInput(result As IAsyncResult) As String
            Return CStr(GuideResult.Finish(result, GuideResult.Dialog.Keyboard))
        End Function

        Public Shared Function BeginShowMessageBox(player As PlayerIndex, title As String, text As String, buttons As IEnumerable(Of String), focusButton As Integer, icon As MessageBoxIcon, callback As AsyncCallback, state As Object) As IAsyncResult
            ' The title, text, buttons and focus button are ignored here. In XNA the box shows
            ' them and answers with the button the user picks.
            Return GuideResult.Complete(GuideResult.Dialog.MessageBox, Nothing, callback, state)
        End Function

        ''' <summary>The index of the button pressed: Nothing, as the box was closed with none.</summary>
        Public Shared Function EndShowMessageBox(result As IAsyncResult) As Integer?
            GuideResult.Finish(result, GuideResult.Dialog.MessageBox)
            Return Nothing
        End Function

        Public Shared Function BeginShowStorageDeviceSelector(callback As AsyncCallback, state As Object) As IAsyncResult
            Return GuideResult.Complete(GuideResult.Dialog.StorageDevice, New StorageDevice(), callback, state)
        End Function

        Public Shared Function BeginShowStorageDeviceSelector(player As PlayerIndex, callback As AsyncCallback, state As Object) As IAsyncResult
            Return GuideResult.Complete(GuideResult.Dialog.StorageDevice, New StorageDevice(), callback, state)
        End Function

        ''' <summary>The one storage device there is (the user's home folder).</summary>
        Public Shared Function EndShowStorageDeviceSelector(result As IAsyncResult) As StorageDevice
            Return CType(GuideResult.Finish(result, GuideResult.Dialog.StorageDevice), StorageDevice)
        End Function
    End Class

    ''' <summary>A dialog that has already completed, holding its answer.</summary>
    Friend NotInheritable Class GuideResult
        Implements IAsyncResult

        Friend Enum Dialog
            Keyboard
            MessageBox
            StorageDevice
        End Enum

        Private ReadOnly _kind As Dialog
        Private ReadOnly _answer As Object
        Private ReadOnly _state As Object
        Private _waitHandle As Threading.ManualResetEvent

        Private Sub New(kind As Dialog, answer As Object, state As Object)
            _kind = kind
            _answer = answer
            _state = state
        End Sub

        Friend Shared Function Complete(kind As Dialog, answer As Object, callback As AsyncCallback, state As Object) As IAsyncResult
            Dim result As New GuideResult(kind, answer, state)
            If callback IsNot Nothing Then callback(result)
            Return result
        End Function

        Friend Shared Function Finish(result As IAsyncResult, kind As Dialog) As Object
            Dim own As GuideResult = TryCast(result, GuideResult)
            If own Is Nothing OrElse own._kind <> kind Then Throw New ArgumentException("The result was not returned by the matching Guide.Begin call.", NameOf(result))
            Return own._answer
        End Function

        Public ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
            Get
                Return _state
            End Get
        End Property

        Public ReadOnly Property AsyncWaitHandle As Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
            Get
                If _waitHandle Is Nothing Then _waitHandle = New Threading.ManualResetEvent(True)
                Return _waitHandle
            End Get
        End Property

        Public ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
            Get
                Return True
            End Get
        End Property
    End Class

End Namespace
