''' <summary>
''' Scrambles a byte array in place and returns it. Each byte is XORed with key byte 1, the previous
''' input byte plus 3, and a mask from a linear congruential generator seeded from key bytes 0 and 2
''' and the data length.
''' </summary>
Friend Module XorCipher

    Function Transform(ByVal key As Byte(), ByVal data As Byte()) As Byte()
        Dim keyByte As Byte = key(1),
            length As Integer = data.Length,
            previous As Byte = CByte(((length + 11) Xor (keyByte + 7)) And &HFF),
            state As UInteger = (key(0) Or (CUInt(key(2)) << 8)) + (CUInt(previous) << 3),
            bits As UShort = 0

        For i As Integer = 0 To length - 1
            ' One generator step serves two bytes: the low byte masks the even index and the high
            ' byte masks the odd one after it.
            If (i And 1) = 0 Then
                state = CUInt((CULng(state) * 214013UL + 2531011UL) And &HFFFFFFFFUL)
                bits = CUShort(state >> 16)
            End If
            Dim mask As Byte = CByte(bits And &HFFUS)
            bits >>= 8

            Dim current As Byte = data(i)
            data(i) = CByte((current Xor keyByte Xor previous + 3 Xor mask) And &HFF)
            previous = current
        Next
        Return data
    End Function

End Module
