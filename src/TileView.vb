' Wraps a ControlGroup and passes index, count, hit-test and selection queries straight through to
' it, offering no way to change the group.
Imports Microsoft.Xna.Framework

''' <summary>
''' A read-only view over a group of widgets.
''' </summary>
<System.Reflection.DefaultMember("Item")>
Friend NotInheritable Class TileView
	''' <summary>
	''' The group is held by reference, so later changes to it show through this view.
	''' </summary>
	Private m_group As ControlGroup
	Public Sub New( group As ControlGroup )
		m_group = group
	End Sub
	Public Function GetTile( index As Integer ) As Widget
		Return m_group.getItem( index )
	End Function
	Public Function GetTileCount() As Integer
		Return m_group.getCount()
	End Function
	Public Function IsInside( p As Point ) As Boolean
		Return m_group.isInside( p )
	End Function
	Public Function GetCurrent() As Widget
		Return m_group.getSelected()
	End Function
End Class
