' Grid map whose cells, scene and water ground are all rebuilt from one cell size. Resize derives
' column and row counts and builds a Scene from the resulting layout. It then fills a cell array
' whose size is read through the scene's layout, and finally refreshes the scene and refits the
' ground to it. Lighting and ambient color live on the scene's terrain effect, so those accessors
' read the scene made by the latest Resize. The nested Extent gives bounds centered on the origin
' and repeatable random points inside them.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

<Global.System.Reflection.DefaultMember("Item")> _
Friend NotInheritable Class TileMap
	Friend Context As DebugDrawGame
	Protected Tiles(,) As GridCell
	Private _scene As Scene
	Private _debugEnabled As Boolean
	Private _ground As WaterSurface

	Private _cellWidth As Single = 32!
	Private _cellHeight As Single = 32!

	Public Bounds As TileMap.Extent = New TileMap.Extent()
	Private _lights As LightSet = New LightSet()

	Public Sub New(ByVal game As DebugDrawGame, ByVal cellWidth As Single, ByVal cellHeight As Single)
		Me.Context = game
		Me._cellWidth = cellWidth
		Me._cellHeight = cellHeight
		' The ground is made before Resize because Resize ends in Refresh, which rebuilds and
		' scales the ground.
		Me._ground = New WaterSurface(game, Nothing)
		Me._ground.BuildMesh()
		Me._ground.SetDepthOffset(2)
		Me._ground.SetTransparency(0.1F)
		Me._ground.SetShallowColor(New Color(CByte(50), CByte(80), CByte(90), CByte(50)))
		Me._ground.SetDeepColor(New Color(CByte(30), CByte(50), CByte(60), CByte(100)))
		Me._ground.SetWaveSpeed(New Vector2(0.01F, 0.01F))

		' Four cells each way gives a 4 by 4 layout, since both quotients are exactly 4.
		Me.Resize(cellWidth * 4, cellHeight * 4)
	End Sub

	Public Function IsLightingEnabled() As Boolean
		Return Me.GetScene().TerrainEffect.LightingEnabled
	End Function

	Public Sub SetLightingEnabled(ByVal enabled As Boolean)
		Me.GetScene().TerrainEffect.LightingEnabled = enabled
	End Sub

	Public Function GetLights() As LightSet
		Return Me._lights
	End Function

	Public Sub SetLights(ByVal lights As LightSet)
		Me._lights = lights
	End Sub

	Public Function GetAmbientColor() As Color
		Return New Color(Me.GetScene().TerrainEffect.AmbientLightColor)
	End Function

	Public Sub SetAmbientColor(ByVal value As Color)
		Me.GetScene().TerrainEffect.AmbientLightColor = value.ToVector3()
	End Sub

	Public Sub Resize(ByVal width As Single, ByVal height As Single)
		' Cell counts divide by GetCellWidth/GetCellHeight, which return the given cell size; with 32,
		' width 100 gives Ceiling(100/32) = 4 columns.
		Dim columns As Integer = CInt(Math.Ceiling(width / Me.GetCellWidth()))
		Dim rows As Integer = CInt(Math.Ceiling(height / Me.GetCellHeight()))
		Dim layout As GridLayout = New GridLayout(columns, rows)

		' The scene is replaced first because GetColumnCount and GetRowCount read its layout to
		' size the cell array.
		Me._scene = New Scene(Me, layout)
		Me.Tiles = New GridCell(Me.GetColumnCount() - 1, Me.GetRowCount() - 1) {}

		' Every cell is recreated, so cells from the previous size are discarded.
		For i As Short = 0 To Me.GetColumnCount() - 1
			For j As Short = 0 To Me.GetRowCount() - 1
				Me.CreateTile(i, j)
			Next
		Next
		Me.Refresh()
	End Sub

	Public Sub CreateTile(ByVal column As Integer, ByVal row As Integer)
		Me.Tiles(column, row) = New GridCell(Me, column, row)
	End Sub

	Public Function GetGround() As WaterSurface
		Return Me._ground
	End Function

	Public Function IsDebugEnabled() As Boolean
		Return Me._debugEnabled
	End Function

	Public Sub SetDebugEnabled(ByVal enabled As Boolean)
		Me._debugEnabled = enabled
	End Sub

	Private Sub UpdateGround()
		Me._ground.BuildMesh()
		Me._ground.SetPosition(Vector3.Zero)
		' The ground is stretched so its grid spans the scene; a scene 128 wide over a grid 64
		' wide gives an X scale of 2, and Y stays 1.
		Me._ground.SetScale(New Vector3(Me._scene.GetWidth() / Me._ground.GetGridWidth(), 1, Me._scene.GetDepth() / Me._ground.GetGridHeight()))
	End Sub

	Private Sub UpdateScene()
		Me._scene.Rebuild()
	End Sub

	Public Function GetScene() As Scene
		Return Me._scene
	End Function

	Friend Sub Refresh()
		Me.UpdateScene()
		' The scene is rebuilt before the ground is scaled, since the scale reads the scene's
		' width and depth.
		Me.UpdateGround()
	End Sub

	Public Sub Prepare()
	End Sub

	Public Function GetWidth() As Single
		' Width is the layout's width in cells multiplied by the cell width.
		Return Me._scene.GetLayout().GetWidth() * Me.GetCellWidth()
	End Function

	Public Function GetHeight() As Single
		Return Me._scene.GetLayout().GetDepth() * Me.GetCellHeight()
	End Function

	Public Function GetColumnCount() As Short
		Return CShort(Me._scene.GetLayout().GetWidth() - 1)
	End Function

	Public Function GetRowCount() As Short
		Return CShort(Me._scene.GetLayout().GetDepth() - 1)
	End Function

	Public Function GetCellWidth() As Single
		Return Me._cellWidth
	End Function

	Public Function GetCellHeight() As Single
		Return Me._cellHeight
	End Function

	Public Function IsInside(ByVal column As Integer, ByVal row As Integer) As Boolean
		' Both coordinates must be non-negative and strictly below the counts that GetColumnCount
		' and GetRowCount return.
		Return column >= 0 AndAlso row >= 0 AndAlso column < Me.GetColumnCount() AndAlso row < Me.GetRowCount()
	End Function

	Public Function GetTile(ByVal column As Integer, ByVal row As Integer) As GridCell
		Return Me.Tiles(column, row)
	End Function

	Public Function GetTileAt(ByVal position As Vector3) As GridCell
		' Fix truncates toward zero, so with 32-wide cells X = 40 gives column 1, and X = -10 also
		' gives column 0.
		Dim column As Integer = CShort(Fix(position.X / Me.GetCellWidth()))
		Dim row As Integer = CShort(Fix(position.Z / Me.GetCellHeight()))
		' Positions outside IsInside return Nothing instead of reaching the array lookup.
		If Not Me.IsInside(column, row) Then Return Nothing
		Return Me.Tiles(column, row)
	End Function

	Public Sub AddObject(ByVal camera As Camera2)
		Me._scene.Draw(Me.Context.GetUpdateTime(), camera)
	End Sub

	Public Sub RegisterDebugObject(ByVal camera As Camera2)
		' The ground is drawn here only while debug drawing is on.
		If Me._debugEnabled Then Me._ground.Draw(Me.Context.GetUpdateTime(), camera)
	End Sub

	Public Structure Extent
		Public MinX As Single
		Public MaxX As Single
		Public MinY As Single
		Public MaxY As Single

		Public Sub New(ByVal minimumX As Single, ByVal maximumX As Single, ByVal minimumY As Single, ByVal maximumY As Single)
			Me.MinX = minimumX
			Me.MaxX = maximumX
			Me.MinY = minimumY
			Me.MaxY = maximumY
		End Sub

		Public Sub New(ByVal width As Single, ByVal height As Single)
			' Halving places the extent around the origin; width 100 gives -50 to 50.
			Me.MinX = width / -2.0F
			Me.MaxX = width / 2.0F
			Me.MinY = height / -2.0F
			Me.MaxY = height / 2.0F
		End Sub

		Public Function RandomX(ByVal first As Integer, ByVal second As Integer) As Single
			' The seed holds first in its high 16 bits and second in its low ones, so arguments
			' below 65536 give each point its own value. RandomY takes the next draw of the same
			' generator, so a point's two fractions differ.
			Dim generator As New Random((first << 16) Xor second)
			' NextDouble falls in [0, 1), so the result runs from MinX up to but not including
			' MaxX; a draw of 0.25 in an extent from -50 to 50 gives -25. Equal arguments rebuild
			' the same generator and so give the same value.
			Return CSng(generator.NextDouble()) * (Me.MaxX - Me.MinX) + Me.MinX
		End Function

		Public Function RandomY(ByVal first As Integer, ByVal second As Integer) As Single
			Dim generator As New Random((first << 16) Xor second)
			generator.NextDouble()
			Return CSng(generator.NextDouble()) * (Me.MaxY - Me.MinY) + Me.MinY
		End Function
	End Structure

End Class
