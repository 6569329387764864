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
	''' Triangle wave that rises from baseValue to baseValue + range over the first half of each period,
	''' then falls back. With period 4 and time 1, level is 0.5.
	''' </summary>
	Public Function PingPongLerp(ByVal baseValue As Single, ByVal range As Single, ByVal time As Single, ByVal period As Single) As Single
		Dim periodIndex As Integer = Math.Floor(time / period)
		Dim offset = time - (periodIndex * period)
		Dim phase = offset / period
		Dim level = 0.0F
		If phase <= 0.5F Then
			level = phase / 0.5F
		Else
			level = 1 - (((phase) - 0.5F) / 0.5F)
		End If
		Return baseValue + (range * level)
	End Function
End Module
