' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.Graphics.Color.
Namespace Microsoft.Xna.Framework.Graphics

    ''' <summary>
    ''' An 8-bit-per-channel colour packed as in XNA 3.x: PackedValue = A &lt;&lt; 24 Or R &lt;&lt; 16 Or G &lt;&lt; 8 Or B.
    ''' Single-valued constructors clamp each channel to [0, 1] and scale it to 0..255.
    ''' </summary>
    Public Structure Color

        Private _packed As UInteger

        Public Sub New(r As Byte, g As Byte, b As Byte)
            Me.New(r, g, b, CByte(255))
        End Sub

        Public Sub New(r As Byte, g As Byte, b As Byte, a As Byte)
            _packed = (CUInt(a) << 24) Or (CUInt(r) << 16) Or (CUInt(g) << 8) Or CUInt(b)
        End Sub

        Public Sub New(r As Single, g As Single, b As Single)
            Me.New(ToByte(r), ToByte(g), ToByte(b), CByte(255))
        End Sub

        Public Sub New(r As Single, g As Single, b As Single, a As Single)
            Me.New(ToByte(r), ToByte(g), ToByte(b), ToByte(a))
        End Sub

        Public Sub New(vector As Vector3)
            Me.New(vector.X, vector.Y, vector.Z)
        End Sub

        Public Sub New(vector As Vector4)
            Me.New(vector.X, vector.Y, vector.Z, vector.W)
        End Sub

        Public Property PackedValue As UInteger
            Get
                Return _packed
            End Get
            Set(value As UInteger)
                _packed = value
            End Set
        End Property

        Public Property A As Byte
            Get
                Return GetChannel(24)
            End Get
            Set(value As Byte)
                SetChannel(24, value)
            End Set
        End Property

        Public Property R As Byte
            Get
                Return GetChannel(16)
            End Get
            Set(value As Byte)
                SetChannel(16, value)
            End Set
        End Property

        Public Property G As Byte
            Get
                Return GetChannel(8)
            End Get
            Set(value As Byte)
                SetChannel(8, value)
            End Set
        End Property

        Public Property B As Byte
            Get
                Return GetChannel(0)
            End Get
            Set(value As Byte)
                SetChannel(0, value)
            End Set
        End Property

        ''' <summary>(R, G, B) / 255.</summary>
        Public Function ToVector3() As Vector3
            Return New Vector3(R / 255.0F, G / 255.0F, B / 255.0F)
        End Function

        ''' <summary>(R, G, B, A) / 255.</summary>
        Public Function ToVector4() As Vector4
            Return New Vector4(R / 255.0F, G / 255.0F, B / 255.0F, A / 255.0F)
        End Function

        ''' <summary>Blends each channel (alpha too); amount is clamped to [0, 1].</summary>
        Public Shared Function Lerp(value1 As Color, value2 As Color, amount As Single) As Color
            Dim t As Single = MathHelper.Clamp(amount, 0, 1)
            Return New Color(LerpByte(value1.R, value2.R, t), LerpByte(value1.G, value2.G, t),
                             LerpByte(value1.B, value2.B, t), LerpByte(value1.A, value2.A, t))
        End Function

        Public Shared Operator =(a As Color, b As Color) As Boolean
            Return a._packed = b._packed
        End Operator

        Public Shared Operator <>(a As Color, b As Color) As Boolean
            Return a._packed <> b._packed
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Color AndAlso DirectCast(obj, Color)._packed = _packed
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _packed.GetHashCode()
        End Function

        Public Shared ReadOnly Property TransparentBlack As Color
            Get
                Return New Color(CByte(0), CByte(0), CByte(0), CByte(0))
            End Get
        End Property

        Public Shared ReadOnly Property TransparentWhite As Color
            Get
                Return New Color(CByte(255), CByte(255), CByte(255), CByte(0))
            End Get
        End Property

        Public Shared ReadOnly Property Black As Color
            Get
                Return New Color(CByte(0), CByte(0), CByte(0))
            End Get
        End Property

        Public Shared ReadOnly Property White As Color
            Get
                Return New Color(CByte(255), CByte(255), CByte(255))
            End Get
        End Property

        Public Shared ReadOnly Property Red As Color
            Get
                Return New Color(CByte(255), CByte(0), CByte(0))
            End Get
        End Property

        Public Shared ReadOnly Property Cyan As Color
            Get
                Return New Color(CByte(0), CByte(255), CByte(255))
            End Get
        End Property

        Public Shared ReadOnly Property Fuchsia As Color
            Get
                Return New Color(CByte(255), CByte(0), CByte(255))
            End Get
        End Property

        Public Shared ReadOnly Property Gray As Color
            Get
                Return New Color(CByte(128), CByte(128), CByte(128))
            End Get
        End Property

        Public Shared ReadOnly Property Orange As Color
            Get
                Return New Color(CByte(255), CByte(165), CByte(0))
            End Get
        End Property

        Public Shared ReadOnly Property SkyBlue As Color
            Get
                Return New Color(CByte(135), CByte(206), CByte(235))
            End Get
        End Property

        Public Shared ReadOnly Property CornflowerBlue As Color
            Get
                Return New Color(CByte(100), CByte(149), CByte(237))
            End Get
        End Property

        Private Function GetChannel(shift As Integer) As Byte
            Return CByte((_packed >> shift) And &HFFUI)
        End Function

        Private Sub SetChannel(shift As Integer, value As Byte)
            _packed = (_packed And Not (&HFFUI << shift)) Or (CUInt(value) << shift)
        End Sub

        Private Shared Function ToByte(value As Single) As Byte
            If Single.IsNaN(value) OrElse value <= 0 Then Return 0
            If value >= 1 Then Return 255
            Return CByte(System.Math.Round(value * 255.0F))
        End Function

        Private Shared Function LerpByte(a As Byte, b As Byte, t As Single) As Byte
            Return CByte(System.Math.Round(a + (CInt(b) - CInt(a)) * t))
        End Function

    End Structure

End Namespace
