Friend Module MathUtil
	''' <summary>
	''' Exponents below 2 return number itself.
	''' </summary>
	Public Function PowInt(ByVal number As Integer, ByVal pow As Integer) As Integer
		Dim ret As Integer = number
		For i As Integer = 2 To pow
			ret *= number
		Next i
		Return ret
	End Function

	''' <summary>
	''' The fractional part of pow is ignored: PowFloat(2, 3.5) is 8.
	''' </summary>
	Public Function PowFloat(ByVal number As Single, ByVal pow As Single) As Single
		Dim ret As Single = number
		Dim i As Integer = 2
		While i <= pow
			ret *= number
			i += 1
		End While
		Return ret
	End Function

	''' <summary>
	''' Triangle wave that rises from amp1 to amp1 + amp2 over the first half of each period int,
	''' then falls back. With int 4 and xForm 1, yImp is 0.5.
	''' </summary>
	Public Function PingPongLerp(ByVal amp1 As Single, ByVal amp2 As Single, ByVal xForm As Single, ByVal int As Single) As Single
		Dim whichInt As Integer = Math.Floor(xForm / int)
		Dim defineX = xForm - (whichInt * int)
		Dim xOutOf1 = defineX / int
		Dim yImp = 0.0F
		If xOutOf1 <= 0.5F Then
			yImp = xOutOf1 / 0.5F
		Else
			yImp = 1 - (((xOutOf1) - 0.5F) / 0.5F)
		End If
		Return amp1 + (amp2 * yImp)
	End Function
End Module
