''' <summary>
''' The lights of a TileMap. It holds nothing: the map's lighting is switched and coloured on its
''' scene's effect (TileMap.SetLightingEnabled and SetAmbientColor).
''' </summary>
Friend NotInheritable Class LightSet
End Class
