#Region "Base Class"
''' <summary>
''' Sets up the shared drawing game once and forwards its drawing calls.
''' </summary>
Friend NotInheritable Class SceneBootstrap
	''' <summary>
	''' Shared across instances; once it is set, the constructor refuses any further instance.
	''' </summary>
	Protected Shared GameInstance As DebugDrawGame


	Public Sub New()
		If GameInstance IsNot Nothing Then
			Throw New InvalidOperationException( "A SpriteObject Cannot Be Instantiated More Than Once!" )
		End If

		GameInstance = New DebugDrawGame
		' The game calls back into these hooks for drawing and content loading, and they forward
		' to OnUpdateFrame and OnLoadContent, which are empty here.
		GameInstance.AddDrawing( AddressOf InvokeUpdateFrame )
		GameInstance.AddContentLoading( AddressOf InvokeLoadContent )
	End Sub

	Private Sub InvokeUpdateFrame()
		OnUpdateFrame()
	End Sub

	Private Sub InvokeLoadContent()
		OnLoadContent()
	End Sub

#Region "Public"
	Friend Function GetGame() As DebugDrawGame
		Return GameInstance
	End Function

	Friend Sub Initialize()
		OnInitialize()
	End Sub
#End Region

#Region "Defaults"
	Protected Sub OnInitialize()

	End Sub
	Protected Sub OnLoadContent()

	End Sub
	Protected Sub OnUpdateFrame()

	End Sub
#End Region
End Class
#End Region
