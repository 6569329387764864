''' <summary>
''' Scrambles rgb in place and returns that same array, XORing each byte with iv(1), with the
''' running salt plus 3, and with a keystream byte from a linear congruential generator; iv must
''' hold at least three bytes.
''' </summary>
Friend Module ByteCipher

    Public Function Transform(iv As Byte(), rgb As Byte()) As Byte()

        ' Set or reset encoder state. 
        Dim seed As Byte = iv(1)

        ' Iterate across entire buffer.
        Dim length As Int32 = rgb.Length
        Dim salt As Byte = CByte(((length + 11) Xor (seed + 7)) And &HFF)

        Dim v As UInteger = (CUInt(iv(0)) Or (CUInt(iv(2)) << 8)) + (CUInt(salt) << 3)
        Dim n As UInt16 = 0
        For i As Int32 = 0 To length - 1
            ' Each 16-bit generator output feeds two bytes: the low byte at even i, the high byte
            ' at the next odd i.
            If (i And 1) = 0 Then
                v = v * 214013UI + 2531011UI
                n = CUShort(v >> 16)
            End If

            Dim h As Byte = CByte(n And &HFFUS)
            n = n >> 8

            Dim t As Byte = rgb(i)
            rgb(i) = CByte((t Xor seed Xor (salt + 3) Xor h) And &HFF)

            ' Mix the current byte into the salt.
            salt = t
        Next

        Return rgb
    End Function

End Module
