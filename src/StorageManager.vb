' Wraps XNA storage: it picks a StorageDevice through the Guide selector, opens a StorageContainer
' named after the calling assembly, and builds paths and streams for files inside it. Selection is
' asynchronous: ShowDeviceSelector starts it and sets doGUI, which hooks PollGUI into the game's
' update loop until GUIFinished collects the device. While a selection is pending, GetDevice
' reports no device. A disconnected device is dropped, which also disposes the open container. The
' container is opened lazily on first file use.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.GamerServices
Imports Microsoft.Xna.Framework.Storage

Friend NotInheritable Class StorageManager

#Region "Vars"

    Private game As DebugDrawGame
    ''' <summary>
    ''' True while the selector is showing; changed only through UpdateGUI so the polling hook stays
    ''' in step.
    ''' </summary>
    Private doGUI As Boolean
    Private myAsync As IAsyncResult
    Private device As StorageDevice
    Private container As StorageContainer
    Private callingAssembly As System.Reflection.Assembly

#End Region

#Region "Init"

    Public Sub New(l As DebugDrawGame)
        game = l
        ' GetCallingAssembly gives the assembly of the code that constructed this object; its name
        ' becomes the container name.
        callingAssembly = System.Reflection.Assembly.GetCallingAssembly()
    End Sub

    '* Dispose
    Protected Overrides Sub Finalize()
        If Not GetContainer() Is Nothing Then CloseSaveContainer()
        MyBase.Finalize()
    End Sub

#End Region

#Region "Get & Sets"

    '* GetDevice
    Public Function GetDevice() As StorageDevice
        ' While a selection is pending, no device is reported.
        If doGUI Then Return Nothing
        If Not Me.device Is Nothing Then
            ' A disconnected device is forgotten, so callers must select again.
            If Not Me.device.IsConnected Then
                Me.device = Nothing
            End If
        End If
        Return Me.device
    End Function

    '* GetContainer
    Public Function GetContainer() As StorageContainer
        ' Losing the device disposes the container, so a container on a gone device is not
        ' returned.
        If GetDevice() Is Nothing Then
            If Not Me.container Is Nothing Then
                Me.container.Dispose()
                Me.container = Nothing
            End If
        End If
        Return Me.container
    End Function

    '* HasDevice
    Public Function HasDevice() As Boolean
        Return Not GetDevice() Is Nothing
    End Function

    '* IsSelecting
    Public Function IsSelecting() As Boolean
        Return CanUpdateGUI()
    End Function

    '* CanUpdateGUI
    Private Function CanUpdateGUI() As Boolean
        Return doGUI
    End Function

    '* UpdateGUI
    Private Sub UpdateGUI(can As Boolean)
        ' Returns early when unchanged, so PollGUI is added at most once and removed only after
        ' being added.
        If doGUI = can Then Return
        doGUI = can
        If doGUI Then
            game.AddUpdating(New DebugDrawGame.UpdateHandler(AddressOf PollGUI))
        Else : game.RemoveUpdating(New DebugDrawGame.UpdateHandler(AddressOf PollGUI))
        End If
    End Sub

#End Region

#Region "Methods"

    '* ShowDeviceSelector
    Public Function ShowDeviceSelector(i As PlayerIndex) As Boolean
        ' The previous device is discarded even when a selection is already running and the call
        ' returns False.
        device = Nothing
        If CanUpdateGUI() Then Return False
        Try
            '* Begin showing the GUI
            UpdateGUI(True)
            ' Differs from the parameterless overload only by passing the player index.
            myAsync = Guide.BeginShowStorageDeviceSelector(i, Nothing, Nothing)
        Catch
            UpdateGUI(False)
            Return False
        End Try
        '* 
        Return GUIFinished()
    End Function

    '* ShowDeviceSelector
    Public Function ShowDeviceSelector() As Boolean
        device = Nothing
        If CanUpdateGUI() Then Return False
        Try
            '* Begin showing the GUI
            UpdateGUI(True)
            myAsync = Guide.BeginShowStorageDeviceSelector(Nothing, Nothing)
        Catch
            UpdateGUI(False)
            Return False
        End Try
        ' True only if the selector completed at once; otherwise False is returned and PollGUI
        ' finishes the selection on later updates.
        Return GUIFinished()
    End Function

    '* PollGUI
    Private Sub PollGUI()
        ' Called each update while doGUI is set; the result is ignored because GUIFinished stores
        ' the device itself.
        GUIFinished()
    End Sub

    '* GUIFinished
    Private Function GUIFinished() As Boolean
        '* If Not done, return failure
        If Not myAsync.IsCompleted Then Return False
        Try
            device = Guide.EndShowStorageDeviceSelector(myAsync)
        Catch
            ' A failed end leaves no device and stops the polling.
            device = Nothing
            UpdateGUI(False)
            Return False
        End Try
        '* Selection is over, update the status
        UpdateGUI(False)
        '* Return success
        Return True
    End Function

    '* GetCurrentAssemblyName
    Private Function GetCurrentAssemblyName() As String
        Dim s As String = callingAssembly.FullName
        ' Cuts FullName at the first occurrence of a looked-up separator. IndexOf returns -1 when
        ' the separator is absent, which makes Substring throw.
        Return s.Substring(0, s.IndexOf(StringResolver.Lookup(1016162279)))
    End Function

    '* OpenDefaultContainer
    Public Sub OpenDefaultContainer()
        OpenContainer(GetCurrentAssemblyName())
    End Sub

    '* OpenContainer
    Public Sub OpenContainer(assemblyName As String)
        '* If container is open, return.
        If Not container Is Nothing Then Return
        '* Open the container, creating it if it isn't there.
        Try
            ' With no device, GetDevice returns Nothing and this line throws, so a device must be
            ' selected first.
            container = GetDevice().OpenContainer(assemblyName)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '* CloseSaveContainer
    Private Sub CloseSaveContainer()
        '* Dispose the container and set to null.
        container.Dispose()
        container = Nothing
    End Sub

    '* OpenFile
    Public Function OpenFile(ByVal filename As String, ByVal mode As IO.FileMode) As IO.FileStream
        Return OpenFileRead(GetCurrentAssemblyName(), filename, mode)
    End Function

    '* OpenFileRead
    Private Function OpenFileRead(ByVal a As String, ByVal s As String, ByVal mode As IO.FileMode) As IO.FileStream
        '* Check Device is Real.
        If Not GetDevice() Is Nothing AndAlso Not CanUpdateGUI() Then
            ' Requires a device and no pending selection; otherwise the Else branch throws.
            If GetContainer() Is Nothing Then OpenContainer(a)
            '* Open File
            Dim fstr As IO.FileStream = Nothing
            OpenFileStr(a, s)
            Try
                ' mode goes straight to File.Open, so FileMode.Open throws when the file is
                ' missing.
                fstr = IO.File.Open(OpenFileStr(a, s), mode)
            Catch ex As Exception
                Throw ex
            End Try
            Return fstr
        Else : Throw New Exception(StringResolver.Lookup(1016162303))
        End If
    End Function

    '* GetFilePath
    Public Function GetFilePath(ByVal filename As String) As String
        ' Throws when no device is selected, and opens the container as a side effect.
        Return OpenFileStr(GetCurrentAssemblyName(), filename)
    End Function

    '* OpenFileStr
    Private Function OpenFileStr(ByVal a As String, ByVal s As String) As String
        '* Check Device is Real.
        If GetDevice() Is Nothing Then Throw New Exception(StringResolver.Lookup(1016162232))
        '* If container not open, open it.
        If GetContainer() Is Nothing Then OpenContainer(a)
        '* 
        Return System.IO.Path.Combine(GetContainer().Path, s)
    End Function

#End Region

End Class
