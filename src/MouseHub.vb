Imports System.Runtime.CompilerServices
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input

''' <summary>
''' Tracks the mouse from one update to the next. Listeners added with AddMoved are told on each
''' update in which the pointer has moved.
''' </summary>
Public NotInheritable Class MouseHub
    Private _current As MouseState
    Private _previous As MouseState
    Private _movedHandlers As MovedHandler

    Public Function GetPosition() As Point
        Return New Point(_current.X, _current.Y)
    End Function

    Public Function LeftIsPressed() As Boolean
        Return _current.LeftButton = ButtonState.Pressed
    End Function

    Public Function RightIsPressed() As Boolean
        Return _current.RightButton = ButtonState.Pressed
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub AddMoved(ByVal handler As MovedHandler)
        _movedHandlers = CType([Delegate].Combine(_movedHandlers, handler), MovedHandler)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub RemoveMoved(ByVal handler As MovedHandler)
        _movedHandlers = CType([Delegate].Remove(_movedHandlers, handler), MovedHandler)
    End Sub

    ''' <summary>
    ''' True only on the update in which the left button went from down to up.
    ''' </summary>
    Public Function WasReleased() As Boolean
        Return _previous.LeftButton = ButtonState.Pressed AndAlso _current.LeftButton = ButtonState.Released
    End Function

    ''' <summary>
    ''' Call once per frame: the state held so far becomes the previous one.
    ''' </summary>
    Public Sub Update(ByVal state As MouseState)
        _previous = _current
        _current = state
        If _movedHandlers IsNot Nothing AndAlso (_current.X <> _previous.X OrElse _current.Y <> _previous.Y) Then
            _movedHandlers.Invoke(Me)
        End If
    End Sub

    Public Delegate Sub MovedHandler(ByVal mouse As MouseHub)
End Class
