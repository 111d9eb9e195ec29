Public Module CRC

    Public Const CCITT_CRC16_POLYNOMIAL As Int32 = &H1021        ' Polynomial used for CRC protection

    ''' <summary>
    ''' Starts at &amp;HFFFF with no final XOR and feeds each word high byte first, so {&amp;H1234}
    ''' gives the same CRC as the bytes &amp;H12, &amp;H34.
    ''' </summary>
    Public Function CCITT_CRC16(ByVal aData() As UInt16) As UInt16
        Dim b, nData As Byte
        Dim wCurrentWord As Integer
        Dim wCrcAccumulator As UInt16

        wCrcAccumulator = &HFFFF ' /* Initial value for accumulator */
        For wCurrentWord = 0 To aData.Length - 1
            b = CByte(aData(wCurrentWord) >> 8)
            nData = CByte(aData(wCurrentWord) And &HFF)
            wCrcAccumulator = CRC16(wCrcAccumulator, b)
            wCrcAccumulator = CRC16(wCrcAccumulator, nData)
        Next
        CCITT_CRC16 = wCrcAccumulator
    End Function
    ''' <summary>
    ''' Shifts one byte in, MSB first. Shifts on UInt16 drop the bit leaving bit 15, so Acc stays
    ''' within 16 bits.
    ''' </summary>
    Private Function CRC16(ByVal Acc As UInt16, ByVal Data As Byte) As UInt16
        Dim i, ix, lsb As UInt16
        '//Note: Acc and Data use 'C' indexing so Acc bit #15 is MSB.
        ix = Data : ix <<= 8
        For i = 0 To 7
            If ((Acc Xor ix) And &H8000) > 0 Then lsb = 1 Else lsb = 0 '//Is Acc bit 15 the same as data bit 7 (from MSB)?
            Acc <<= 1  ' //Shift Acc left
            If (lsb) > 0 Then Acc = CUShort(Acc Xor CCITT_CRC16_POLYNOMIAL) 'Conditionally invert selected polynomial bits.
            ix <<= 1  ' //Align next data bit with MSB of polynomial
        Next
        CRC16 = Acc
    End Function

End Module
