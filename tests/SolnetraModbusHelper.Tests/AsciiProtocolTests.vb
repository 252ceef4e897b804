' Expected frames and values are worked out by hand from the Modbus ASCII rules:
' LRC = two's complement of the byte sum after ":", frames end in CR LF.
Public Class AsciiProtocolTests

    ' Reply of slave 1 to a read of two registers: byte count 04, values 0064 and 0065.
    Private Const Reply As String = ":010304006400652F" & vbCrLf

    <Fact>
    Public Sub BuildsReadRequestFrame()
        Assert.Equal(":0103000A0001F1" & vbCrLf, AsciiProtocol.ArmarPaqueteModbus(3, 1, 10, 1))
    End Sub

    <Fact>
    Public Sub BuildsPresetMultipleRegistersFrame()
        Assert.Equal(":01100000000204000A000BD4" & vbCrLf, AsciiProtocol.ArmarPaquetePresetMultipleRegister(1, 0, 2, "000A000B"))
        ' Count 0 derives the register count from the data, rounding up.
        Assert.Equal(":01100000000102000AE2" & vbCrLf, AsciiProtocol.ArmarPaquetePresetMultipleRegister(1, 0, 0, "000A"))
    End Sub

    <Fact>
    Public Sub CalculatesLrc()
        Assert.Equal("F1", AsciiProtocol.CalculateLRC("0103000A0001"))
        ' A sum past FF wraps to one byte, and a zero LRC keeps two digits.
        Assert.Equal("00", AsciiProtocol.CalculateLRC("FF01"))
    End Sub

    <Fact>
    Public Sub AcceptsValidReplyAndOwnRequestFrame()
        Assert.True(AsciiProtocol.VerificarRespuesta(Reply, "03"))
        Assert.True(AsciiProtocol.VerificarRespuesta(AsciiProtocol.ArmarPaqueteModbus(4, 17, 0, 3), "04"))
    End Sub

    <Fact>
    Public Sub RefusesBadReplies()
        Assert.False(AsciiProtocol.VerificarRespuesta(":0103040064006530" & vbCrLf, "03"))  ' wrong LRC
        Assert.False(AsciiProtocol.VerificarRespuesta(Reply, "04"))                          ' other function
        Assert.False(AsciiProtocol.VerificarRespuesta(":0183027A" & vbCrLf, "03"))          ' exception reply
        Assert.False(AsciiProtocol.VerificarRespuesta(":010304006400652F", "03"))           ' no CR LF
        Assert.False(AsciiProtocol.VerificarRespuesta("010304006400652F" & vbCrLf, "03"))   ' no ":"
        Assert.False(AsciiProtocol.VerificarRespuesta(":" & vbCrLf, "03"))                  ' too short
        Assert.False(AsciiProtocol.VerificarRespuesta("", "03"))
    End Sub

    <Fact>
    Public Sub ChecksEcho()
        Dim query As String = AsciiProtocol.ArmarPaquetePresetMultipleRegister(1, 0, 1, "000A")
        Assert.True(AsciiProtocol.ResponseIsEcho(query, ":01100000000102000AE2" & vbCrLf))
        Assert.False(AsciiProtocol.ResponseIsEcho(query, ":01100000000102000BE1" & vbCrLf))
    End Sub

    <Fact>
    Public Sub ReadsNumbers()
        Assert.Equal(4660, AsciiProtocol.TraerValor("3412", 1, 2))
        Assert.Equal(52, AsciiProtocol.TraerValor("3412", 1, 1))
        Assert.Equal(-2S, AsciiProtocol.TraerValorInt("FEFF", 1, 2))
        Assert.Equal(-2S, AsciiProtocol.TraerValorLH("FEFF", 1, 2))
        Assert.Equal(-2S, AsciiProtocol.TraerValorHL("FFFE", 1, 2))
        Assert.Equal(255S, AsciiProtocol.TraerValorHL("FFFE", 1, 1))
        ' Registers of a reply, high byte first, after ":", slave, function and byte count.
        Assert.Equal(100S, AsciiProtocol.TraerValorHL(Reply, 8, 2))
        Assert.Equal(101S, AsciiProtocol.TraerValorHL(Reply, 12, 2))
    End Sub

    <Fact>
    Public Sub ReadsText()
        ' Codes of 33 or below come out as spaces.
        Assert.Equal("AB C", AsciiProtocol.TraerCaracteres("41420A43", 1, 4))
    End Sub

    <Fact>
    Public Sub WritesNumbersAsHex()
        Assert.Equal("000A", AsciiProtocol.LongToHexStr(10, 2))
        Assert.Equal("12345", AsciiProtocol.LongToHexStr(&H12345, 2))
        Assert.Equal("1200", AsciiProtocol.LongToHexStr_LH(&H12, 2))
        Assert.Throws(Of OverflowException)(Function() AsciiProtocol.LongToHexStr_LH(40000, 2))
        Assert.Equal("FEFF", AsciiProtocol.LongToHexStr_LHNegativos(-2, 2))
        Assert.Equal("AB", AsciiProtocol.LongToHexChr(&H4142, 2))
    End Sub

    <Fact>
    Public Sub WritesTextAsHex()
        Assert.Equal("41422020", AsciiProtocol.StringToHexStr_LH("AB", 2))
    End Sub
End Class
