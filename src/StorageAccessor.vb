''' <summary>
''' Helper functions for getting the über-mysterious storage system!
''' That is, handles all the in-game and MS-specific shizzle on my end.
''' </summary>
Public NotInheritable Class StorageAccessor
	''' <summary>
	''' Disposable storage objects are held from first use until the device disconnects or the
	''' object is finalized.
	''' </summary>
	Private m_Overall As DebugDrawGame
	Private m_SelectInProgress As Boolean

	' Storage- only container and device for now, but we can always split by typed data and so forth
	' Use one device/container for now; once we're on a platform in which we need to split
	' that might never actually happen! Thanks, whoever decided to force isolated storage.
	Private m_Device As Microsoft.Xna.Framework.Storage.StorageDevice
	Private m_Container As Microsoft.Xna.Framework.Storage.StorageContainer

	Public Sub New(game As DebugDrawGame)
		m_Overall = game
	End Sub

	''' <summary>
	''' Runs only if the container is still held. GetContainer disposes and clears it itself once
	''' the device is gone, so DisposeOfContainer here only sees a container from a connected
	''' device.
	''' </summary>
	Protected Overrides Sub Finalize()
		' On platforms relying on device
		' containers, this data must be disposed of as early as possible!
		If GetContainer() IsNot Nothing Then
			DisposeOfContainer()
		End If
		MyBase.Finalize()
	End Sub


	Public Function GetDevice() As Microsoft.Xna.Framework.Storage.StorageDevice
		' While a selection is in progress, no device is reported, even if one is held.
		If SelectInProgress Then
			Return Nothing
		End If
		If m_Device Is Nothing Then
			Return Nothing
		End If
		' A disconnected device is dropped for good, so this call and every later call return
		' Nothing until a new device is stored.
		If Not m_Device.IsConnected Then
			m_Device = Nothing
		End If
		Return m_Device
	End Function

	Public Function GetContainer() As Microsoft.Xna.Framework.Storage.StorageContainer
		' A container never outlives its device: once GetDevice reports none, the container is
		' disposed and cleared.
		If GetDevice() Is Nothing AndAlso m_Container IsNot Nothing Then
			m_Container.Dispose()
			m_Container = Nothing
		End If
		Return m_Container
	End Function


#Region "Device Selection"
	Public Function HasDevice() As Boolean
		Return (GetDevice() IsNot Nothing)
	End Function

	Public Function IsPaused() As Boolean
		Return SelectInProgress
	End Function

	Private Property SelectInProgress() As Boolean
		Get
			Return m_SelectInProgress
		End Get
		Set(value As Boolean)
			'If the value has not changed, then short circuit return
			If m_SelectInProgress = value Then
				Return
			End If

			'Set the new value
			m_SelectInProgress = value

			If m_SelectInProgress Then
				m_Overall.AddUpdating(AddressOf InvokeSetDeviceAsync)
			Else
				m_Overall.RemoveUpdating(AddressOf InvokeSetDeviceAsync)
			End If
		End Set
	End Property

	Private Sub InvokeSetDeviceAsync()

	End Sub

#End Region

	Private Function GetAssemblyName() As String
		Dim nameString As String = System.Reflection.Assembly.GetCallingAssembly().FullName
		' Keeps the assembly's full name up to the first match of the looked-up text. If that text
		' is absent, IndexOf gives -1 and Substring throws.
		Return nameString.Substring(0, nameString.IndexOf(StringResolver.Lookup(1016162279)))
	End Function

	Private Sub OpenContainer()
		OpenContainer(GetAssemblyName())
	End Sub

	Private Sub OpenContainer(nameString As String)
		Try
			m_Container = GetDevice().OpenContainer(nameString)
		Catch ex As Exception
			Throw ex
		End Try
	End Sub

	Private Sub DisposeOfContainer()
		m_Container.Dispose()
	End Sub


	Public Function OpenFile(fileName As String, mode As System.IO.FileMode) As System.IO.FileStream
		Return OpenFile(GetAssemblyName(), fileName, mode)
	End Function

	Private Function OpenFile(title As String, fileName As String, mode As System.IO.FileMode) As System.IO.FileStream
		' Files can only be opened with a connected device and no selection running. The container
		' is opened on demand, named by title.
		If GetDevice() Is Nothing OrElse SelectInProgress Then
			Throw New Exception(StringResolver.Lookup(1016162303))
		End If

		If GetContainer() Is Nothing Then
			OpenContainer(title)
		End If

		Dim tStream As System.IO.FileStream = Nothing
		BuildFilePath(title, fileName)
		Try
			tStream = System.IO.File.Open(BuildFilePath(title, fileName), mode)
		Catch ex As Exception
			Throw ex
		End Try

		Return tStream
	End Function

	Public Function GetFilePath(fileName As String) As String
		Return BuildFilePath(GetAssemblyName(), fileName)
	End Function

	Private Function BuildFilePath(title As String, fileName As String) As String
		' Throws without a device. When one is present, the container is opened on demand, so the
		' returned path is always under the container's Path.
		If GetDevice() Is Nothing Then
			Throw New Exception(StringResolver.Lookup(1016162232))
		End If
		If GetContainer() Is Nothing Then
			OpenContainer(title)
		End If
		Return System.IO.Path.Combine(GetContainer().Path, fileName)
	End Function
End Class
