' Reads and writes texture pixels through CPU-side copies. FillRect, SetPixel and WritePixels push
' colors with SetData, while GetPixel and ReadPixels pull them with GetData, ReadPixels wrapping
' the result in a PixelBuffer. FloodFill and GetFilledBounds read the whole texture into a
' PixelBuffer, then walk 4-connected pixels of the seed's color using a PointSet as their work
' list. FloodFill writes the recolored buffer back, while GetFilledBounds only measures.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend Module TextureTools
	Public Sub FillRect( ByVal texture As Texture2D, r As Rectangle, thisColor As Color )
		Dim deviceTextures = texture.GraphicsDevice.Textures
		' Clears device texture slot 0 before writing, so this texture is not set on the device
		' during SetData.
		deviceTextures(0) = Nothing

		' Holds one color per pixel of r, row by row; a 3x2 rectangle gives six entries.
		Dim reBuild( r.Width * r.Height - 1 ) As Color
		For i = 0 To reBuild.Length - 1
			reBuild(i) = thisColor
		Next

		'I use this technique because this is way WAAAAY faster than texture.SetData(of Color)(Single)
		texture.SetData(Of Color)( 0, r, reBuild, 0, reBuild.Length, SetDataOptions.None )

	End Sub
	Public Sub SetPixel( ByVal texture As Texture2D, x As Integer, y As Integer, thisColor As Color )
		FillRect( texture, New Rectangle( x, y, 1, 1 ), thisColor )

	End Sub
	Public Sub WritePixels( ByVal texture As Texture2D, region As PixelBuffer, x As Integer, y As Integer )
		Dim deviceTextures = texture.GraphicsDevice.Textures
		deviceTextures(0) = Nothing

		' The buffer's own size sets the destination rectangle, placed at (x, y).
		Dim dData = New Rectangle( x, y, region.GetWidth(), region.GetHeight() )

		'I use this technique because this is way WAAAAY faster than texture.SetData(of Color)(Single)
		texture.SetData(Of Color)(0, dData, region.GetPixels(), 0, region.GetWidth()*region.GetHeight(), SetDataOptions.None)
	End Sub
	Public Function GetPixel( ByVal texture As Texture2D, x As Integer, y As Integer ) As Color
		Dim r = New Rectangle( x, y, 1, 1 )
		Dim fetch( 0 ) As Color
		texture.GetData(Of Color)( 0, r, fetch, 0, 1 )
		Return fetch(0)
	End Function
	Public Function ReadPixels( ByVal texture As Texture2D, r As Rectangle ) As PixelBuffer
		' Only r's width and height are used: GetData reads the entire texture, so r must match
		' the texture size, as the callers here pass it.
		Dim fetch = New Color( r.Width * r.Height - 1 ) {}
		texture.GetData(Of Color)( fetch )
		Return New PixelBuffer( r.Width, r.Height, fetch )
	End Function
	Public Sub FloodFill( ByVal texture As Texture2D, x As Integer, y As Integer, fillColor As Color )
		Dim boundary = New Rectangle( 0, 0, texture.Width, texture.Height )
		Dim fetch = ReadPixels( texture, boundary )
		Dim test = New Point( x, y )
		Dim oldColor = fetch.GetColor( x, y )
		' Without this exit, recolored pixels would still match oldColor and keep being queued
		' after removal, so the loop would not end.
		If oldColor = fillColor Then Exit Sub

		Dim toFill As PointSet = New PointSet()
		' Pixels are recolored as they are queued, so the color check in fillTest skips them
		' later.
		fetch.SetColor( test.X, test.Y, fillColor )
		toFill.Add( test )

		While toFill.GetCount() > 0
			' GetAt(0) takes whichever point the dictionary enumerates first, so pixels are not
			' visited first-in-first-out; the filled area is the same either way.
			test = toFill.GetAt( 0 )
			toFill.Remove( test )
			fillTest( fetch, New Point( test.X - 1, test.Y ), toFill, oldColor, fillColor )
			fillTest( fetch, New Point( test.X + 1, test.Y ), toFill, oldColor, fillColor )
			fillTest( fetch, New Point( test.X, test.Y - 1 ), toFill, oldColor, fillColor )
			fillTest( fetch, New Point( test.X, test.Y + 1 ), toFill, oldColor, fillColor )
		End While
		' Writes the whole buffer back at the top-left, replacing the texture's full contents.
		WritePixels( texture, fetch, 0, 0 )
    End Sub
    ''' <summary>
    ''' Queues an in-bounds neighbor only if it still has the old color and is not already queued,
    ''' recoloring it at once.
    ''' </summary>
    Private Sub fillTest( ByVal texture As PixelBuffer, test As Point, toFill As PointSet, oldColor As Color, fillColor As Color )
        If test.X < 0 OrElse test.Y < 0 OrElse test.X >= texture.GetWidth() OrElse test.Y >= texture.GetHeight() Then
            Exit Sub
        End If
        Dim link = texture.GetColor( test.X, test.Y )

        If link <> oldColor Then Exit Sub

        If toFill.Contains( test ) Then Exit Sub

		texture.SetColor( test.X, test.Y, fillColor )
		toFill.Add( test )
	End Sub
    Public Function GetFilledBounds( ByVal texture As Texture2D, x As Integer, y As Integer ) As Rectangle
        Dim boundary = New Rectangle( 0, 0, texture.Width, texture.Height )
        Dim fetch = ReadPixels( texture, boundary )
		Dim bbMin = New Point( x, y )
		Dim bbMax = New Point( x, y )
		Dim test = New Point( x, y )
		Dim oldColor = fetch.GetColor( x, y )

		Dim toFill As PointSet = New PointSet()
		' Nothing is recolored here, so this set remembers visited pixels to keep them from being
		' queued again.
		Dim filled As PointSet = New PointSet()
		toFill.Add( test )
		While toFill.GetCount() > 0
			test = toFill.GetAt( 0 )
			toFill.Remove( test )
			filled.Add( test )

			If test.X < bbMin.X Then
				bbMin.X = test.X
			End If
			If test.Y < bbMin.Y Then
				bbMin.Y = test.Y
			End If
			If test.X > bbMax.X Then
				bbMax.X = test.X
			End If
			If test.Y > bbMax.Y Then
				bbMax.Y = test.Y
			End If

			findBoxTest( fetch, New Point( test.X - 1, test.Y ), toFill, filled, oldColor )
			findBoxTest( fetch, New Point( test.X + 1, test.Y ), toFill, filled, oldColor )
			findBoxTest( fetch, New Point( test.X, test.Y - 1 ), toFill, filled, oldColor )
			findBoxTest( fetch, New Point( test.X, test.Y + 1 ), toFill, filled, oldColor )
		End While
		' Bounds are inclusive, hence the +1: pixels spanning x 3 to 5 on row 2 give Rectangle(3,
		' 2, 3, 1).
		Return New Rectangle( bbMin.X, bbMin.Y, bbMax.X - bbMin.X + 1, bbMax.Y - bbMin.Y + 1 )
    End Function
    ''' <summary>
    ''' Same checks as fillTest plus the visited set, and no color is changed.
    ''' </summary>
    Private Sub findBoxTest( ByVal texture As PixelBuffer, test As Point, toFill As PointSet, filled As PointSet, oldColor As Color )
        If test.X < 0 OrElse test.Y < 0 OrElse test.X >= texture.GetWidth() OrElse test.Y >= texture.GetHeight() Then
            Exit Sub
        End If
		Dim link = texture.GetColor( test.X, test.Y )

		If link <> oldColor Then Exit Sub

		If toFill.Contains( test ) Then Exit Sub

		If filled.Contains( test ) Then Exit Sub

		toFill.Add( test )
    End Sub

    ''' <summary>
    ''' Transforms a texture so that every color is opaque.
    ''' </summary>
    ''' <param name="texture"></param>
    Friend Sub MakeOpaque( texture As Texture2D )
        Dim fetch() As Color = New Color( (texture.Width * texture.Height) - 1 ) {}
        texture.GetData( fetch )
        For i = 0 To fetch.Length - 1
            ' Only alpha changes; red, green and blue stay as read.
            fetch( i ).A = 255

        Next
        texture.SetData( fetch )
    End Sub

    ''' <summary>
    ''' A buffer of texture colors that can be read and edited pixel by pixel.
    ''' </summary>
    <System.Reflection.DefaultMember("Item")>
    Public NotInheritable Class PixelBuffer
		Private m_width, m_height As Integer
        Private m_colors() As Color
        ''' <summary>
        ''' Stores the given array reference, so edits through SetColor show in the caller's array
        ''' and in GetPixels.
        ''' </summary>
        Public Sub New( Width As Integer, Height As Integer, colors() As Color )
            m_width = Width
            m_height = Height
            m_colors = colors
        End Sub
        Public Function GetWidth() As Integer
            Return m_width
        End Function
        Public Function GetHeight() As Integer
            Return m_height
        End Function
        Friend Function GetColor( X As Integer, Y As Integer ) As Color
            ' Row-major indexing: (2,1) in a width-4 buffer is index 6. The only range check is
            ' the array's own.
            Return m_colors( ( Y * m_width ) + X )
        End Function
        Friend Sub SetColor( X As Integer, Y As Integer, c As Color )
            m_colors( ( Y * GetWidth() ) + X ) = c
        End Sub
        Friend Function GetPixels() As Color()
            Return m_colors
        End Function
    End Class
	<System.Reflection.DefaultMember("Item")>
	Private NotInheritable Class PointSet
        ''' <summary>
        ''' Keyed by pointHash, so the set holds at most one point per key.
        ''' </summary>
        Private m_pts As Dictionary(Of Integer, Point) = New Dictionary(Of Integer, Point)()
        Public Sub New()
        End Sub

        Friend Sub Add( p As Point )
            ' Dictionary.Add throws on a duplicate key, so callers check Contains first.
            m_pts.Add( pointHash( p ), p )
        End Sub
        Friend Function Remove( p As Point ) As Boolean
            Return m_pts.Remove( pointHash( p ) )
        End Function
        Friend Sub Clear()
            m_pts.Clear()
        End Sub
		Friend Function GetCount() As Integer
			Return m_pts.Count
		End Function
        Friend Function GetAt( i As Integer ) As Point
            ' Walks the values up to position i, so each call costs time linear in i.
            If i < 0 OrElse i >= GetCount() Then Throw New IndexOutOfRangeException()
            Dim indx As Integer = 0
            For Each p As Point In m_pts.Values
                If indx = i Then Return p
                indx = indx + 1
            Next
            Throw New ArgumentException()
        End Function

		Friend Function Contains( p As Point ) As Boolean
			Return m_pts.ContainsKey( pointHash( p ) )
		End Function

		''' <summary>
		''' For example, (3,2) gives 2 × 65536 + 3 = 131075.
		''' </summary>
		Private Shared Function pointHash( p As Point ) As Integer
			' Keys are unique only while X stays within 0 to 65535; (65536,0) and (0,1) both give
			' 65536.
			Return ( p.Y * 65536 + p.X )
		End Function
	End Class
End Module
