''' <summary>
''' Shared declarations used across the program. A cache class holds two shared name-to-index
''' dictionaries, so every user reads the same two maps. Three enums each number the same four
''' instancing choices from 0 to 3. A module declares delegate types for simple callbacks,
''' render-state changes, drawing and key presses.
''' </summary>
Friend NotInheritable Class NameIndexCache
	Friend Shared ParameterIndices As Dictionary(Of String, Integer)
	Friend Shared EffectIndices As Dictionary(Of String, Integer)
End Class

Public Enum InstancingMode
	HardwareInstancing = 0
	ShaderInstancing = 1
	NoInstancing = 2
	NoInstancingOrStateBatching = 3
End Enum

Public Module ModelCallbacks
	Public Delegate Sub SimpleCallback()
	Public Delegate Sub RenderStateHandler(ByVal spritebatch As DebugDrawGame, ByVal beginCalled As Boolean, ByVal needtobepostfilled As Boolean, ByVal deviceStateIsDirty As Boolean, ByVal sourceKey As Integer, ByVal destKey As Integer)
	Public Delegate Sub DrawHandler(ByVal spritebatch As DebugDrawGame, ByVal key As BatchInfo, ByVal previousKey As Integer, ByVal currentkey As Integer)
	Public Delegate Sub KeyHandler(ByVal group As DebugDrawGame, ByVal keypressed As Microsoft.Xna.Framework.Input.Keys)
End Module

Friend Enum InstancingStrategy
	HardwareInstancing = 0
	ShaderInstancing = 1
	NoInstancing = 2
	NoInstancingOrStateBatching = 3
End Enum

Friend Enum InstancingPolicy
	HardwareInstancing = 0
	ShaderInstancing = 1
	NoInstancing = 2
	NoInstancingOrStateBatching = 3
End Enum
