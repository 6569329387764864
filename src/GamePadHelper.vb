Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input

''' <summary>
''' Every function here checks the players in order, One to Four.
''' </summary>
Friend Module GamePadHelper

    ''' <summary>
    ''' Returns on the first connected pad it finds, so later players are polled only while earlier
    ''' ones report disconnected. With pads on Two and Four, it stops after polling Two.
    ''' </summary>
    Public Function IsAnyGamePadConnected() As Boolean
        ' See if any player is connected.
        Dim state As GamePadState = GamePad.GetState(PlayerIndex.One)
        If state.IsConnected Then
            Return True
        End If
        state = GamePad.GetState(PlayerIndex.Two)
        If state.IsConnected Then
            Return True
        End If
        state = GamePad.GetState(PlayerIndex.Three)
        If state.IsConnected Then
            Return True
        End If
        state = GamePad.GetState(PlayerIndex.Four)
        If state.IsConnected Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the lowest-numbered connected player. With pads on Three and Four only, the result
    ''' is Three, so a pad later in the order never wins over an earlier one.
    ''' </summary>
    Public Function GetFirstConnectedPlayer() As PlayerIndex
        Dim state As GamePadState = GamePad.GetState(PlayerIndex.One)
        If state.IsConnected Then
            Return PlayerIndex.One
        End If
        state = GamePad.GetState(PlayerIndex.Two)
        If state.IsConnected Then
            Return PlayerIndex.Two
        End If
        state = GamePad.GetState(PlayerIndex.Three)
        If state.IsConnected Then
            Return PlayerIndex.Three
        End If
        state = GamePad.GetState(PlayerIndex.Four)
        If state.IsConnected Then
            Return PlayerIndex.Four
        End If
        ' Throws when no pad is connected. Check IsAnyGamePadConnected first.
        Throw New InvalidOperationException(StringResolver.Lookup(1016172726))
    End Function

    ''' <summary>
    ''' Searches in the same order as GetFirstConnectedPlayer and throws the same exception when no
    ''' pad is connected.
    ''' </summary>
    Public Function GetFirstConnectedState(ByVal deadZone As GamePadDeadZone) As GamePadState
        ' Check in index order which pad is connected and return that state.
        Dim state As GamePadState = GamePad.GetState(PlayerIndex.One)
        If state.IsConnected Then
            ' The pad is read a second time so that its stick values use the caller's deadZone.
            ' The first read only served the IsConnected test.
            Return GamePad.GetState(PlayerIndex.One, deadZone)
        End If
        state = GamePad.GetState(PlayerIndex.Two)
        If state.IsConnected Then
            Return GamePad.GetState(PlayerIndex.Two, deadZone)
        End If
        state = GamePad.GetState(PlayerIndex.Three)
        If state.IsConnected Then
            Return GamePad.GetState(PlayerIndex.Three, deadZone)
        End If
        state = GamePad.GetState(PlayerIndex.Four)
        If state.IsConnected Then
            Return GamePad.GetState(PlayerIndex.Four, deadZone)
        End If
        Throw New InvalidOperationException(StringResolver.Lookup(1016172726))
    End Function

    Public Function GetConnectedPlayers() As PlayerIndex()
        ' The array is filled in player order and trimmed to the pads found. It is empty when no
        ' pad is connected.
        Dim connected(3) As PlayerIndex
        ' Counts the filled slots and also gives the next free index, so entries stay packed at
        ' the front with no gaps for disconnected players. For pads on Two and Four, connected(0)
        ' is Two, connected(1) is Four and the count ends at 2.
        Dim currentConnectedIndex As Integer = 0
        Dim state As GamePadState = GamePad.GetState(PlayerIndex.One)
        If state.IsConnected Then
            connected(currentConnectedIndex) = PlayerIndex.One
            currentConnectedIndex += 1
        End If
        state = GamePad.GetState(PlayerIndex.Two)
        If state.IsConnected Then
            connected(currentConnectedIndex) = PlayerIndex.Two
            currentConnectedIndex += 1
        End If
        state = GamePad.GetState(PlayerIndex.Three)
        If state.IsConnected Then
            connected(currentConnectedIndex) = PlayerIndex.Three
            currentConnectedIndex += 1
        End If
        state = GamePad.GetState(PlayerIndex.Four)
        If state.IsConnected Then
            connected(currentConnectedIndex) = PlayerIndex.Four
            currentConnectedIndex += 1
        End If
        ' Shrinks the four-slot buffer by setting its upper bound to the count minus one. With 2
        ' pads the bound becomes 1, which keeps indices 0 and 1.
        ReDim Preserve connected(currentConnectedIndex - 1)
        Return connected
    End Function

    Public Function GetConnectedStates() As GamePadState()
        ' GamePadState is a structure, so unused slots hold default states until the trim below
        ' removes them.
        Dim connected(3) As GamePadState
        Dim currentConnectedIndex As Integer = 0
        Dim state As GamePadState = GamePad.GetState(PlayerIndex.One)
        If state.IsConnected Then
            ' These states use the default dead zone.
            connected(currentConnectedIndex) = GamePad.GetState(PlayerIndex.One)
            currentConnectedIndex += 1
        End If
        state = GamePad.GetState(PlayerIndex.Two)
        If state.IsConnected Then
            connected(currentConnectedIndex) = GamePad.GetState(PlayerIndex.Two)
            currentConnectedIndex += 1
        End If
        state = GamePad.GetState(PlayerIndex.Three)
        If state.IsConnected Then
            connected(currentConnectedIndex) = GamePad.GetState(PlayerIndex.Three)
            currentConnectedIndex += 1
        End If
        state = GamePad.GetState(PlayerIndex.Four)
        If state.IsConnected Then
            connected(currentConnectedIndex) = GamePad.GetState(PlayerIndex.Four)
            currentConnectedIndex += 1
        End If
        ' Applies the same trim as GetConnectedPlayers, so the result's length equals the number
        ' of connected pads. The states are ordered by player in the same way.
        ReDim Preserve connected(currentConnectedIndex - 1)
        Return connected
    End Function

    ''' <summary>
    ''' Polls all four players with no early exit, so the result ranges from 0 to 4. It matches the
    ''' length of the arrays from GetConnectedPlayers and GetConnectedStates when connections don't
    ''' change between the calls.
    ''' </summary>
    Public Function CountConnectedGamePads() As Integer
        Dim count As Integer = 0
        Dim state As GamePadState = GamePad.GetState(PlayerIndex.One)
        If state.IsConnected Then
            count += 1
        End If
        state = GamePad.GetState(PlayerIndex.Two)
        If state.IsConnected Then
            count += 1
        End If
        state = GamePad.GetState(PlayerIndex.Three)
        If state.IsConnected Then
            count += 1
        End If
        state = GamePad.GetState(PlayerIndex.Four)
        If state.IsConnected Then
            count += 1
        End If
        Return count
    End Function

    ''' <summary>
    ''' True only on the update where the button goes from up to down. Neither state is changed.
    ''' </summary>
    Public Function WasButtonPressed(ByRef newState As GamePadState, ByRef oldState As GamePadState, ByVal button As Buttons) As Boolean
        ' Compares two snapshots that the caller keeps, such as this update's state and the
        ' previous one. A button held down in both gives False, and a button that is up now but
        ' was down before also gives False.
        Return newState.IsButtonDown(button) AndAlso _
            oldState.IsButtonUp(button)
    End Function

End Module
