' Builds and checks Modbus ASCII frames as hex-digit text, and reads numbers and text back out of
' the hex payloads of responses. The Traer* readers take a 1-based digit position and read one or
' two bytes, each written as two hex digits. The LongToHex* and StringToHex* encoders turn values
' into fixed-width hex text, in either byte order. Frames are built by InicioPaquete, then payload
' encoders, then FinalPaquete, which appends the LRC computed by CalculateLRC and a CR/LF.
' VerificarRespuesta checks that same layout on the way back.
Imports System.Text
Public Class AsciiProtocol
    ''' <summary>
    ''' ini is 1-based, hence ini - 1, and the low byte comes first. For Datos "3412", ini 1, Cant
    ''' 2: LSB "34", MSB "12", result 0x12*256+0x34 = 4660. With Cant 1 only the low byte is read.
    ''' </summary>
    Public Shared Function TraerValor(ByVal Datos As String, ByVal ini As Integer, ByVal Cant As Integer) As Integer
        Dim MSB As String, LSB As String

        If Cant > 1 Then
            MSB = Datos.Substring(ini + 1, 2).Trim
        Else
            MSB = "0"
        End If

        LSB = Datos.Substring(ini - 1, 2).Trim

        Return (CDbl("&h" & MSB) * 256) + CDbl("&h" & LSB)
    End Function

    ''' <summary>
    ''' Same little-endian read as TraerValor, but the 16-bit result is taken as signed. For "FFFF"
    ''' the sum 65535 exceeds 32767, so 65536 is subtracted, giving -1.
    ''' </summary>
    Public Shared Function TraerValorInt(ByVal Datos As String, ByVal ini As Integer, ByVal Cant As Integer) As Int16
        Dim MSB As String, LSB As String

        If Cant > 1 Then
            MSB = Datos.Substring(ini + 1, 2).Trim
        Else
            MSB = "0"
        End If

        LSB = Datos.Substring(ini - 1, 2).Trim

        Dim calculo As Integer = (CDbl("&h" & MSB) * 256) + CDbl("&h" & LSB)
        If calculo > 32767 Then
            calculo = calculo - 65536
        End If
        Return calculo
    End Function

    ''' <summary>
    ''' Reads the low byte first and returns a signed value, as TraerValorInt does. Convert.ToInt16
    ''' throws if the value still falls outside the Int16 range.
    ''' </summary>
    Public Shared Function TraerValorLH(ByVal Datos As String, ByVal ini As Integer, ByVal Cant As Integer) As Int16
        Dim MSB As String, LSB As String

        If Cant > 1 Then
            MSB = Datos.Substring(ini + 1, 2).Trim
        Else
            MSB = "0"
        End If

        LSB = Datos.Substring(ini - 1, 2).Trim

        Dim calculo As Integer = (CDbl("&h" & MSB) * 256) + CDbl("&h" & LSB)
        If calculo > 32767 Then
            calculo = calculo - 65536
        End If
        Return Convert.ToInt16(calculo)
    End Function

    ''' <summary>
    ''' Big-endian counterpart: with Cant above 1 the pair at ini is the high byte and the next pair
    ''' is the low byte. For "1234" at ini 1 the result is 0x1234 = 4660.
    ''' </summary>
    Public Shared Function TraerValorHL(ByVal Datos As String, ByVal ini As Integer, ByVal Cant As Integer) As Int16
        Dim MSB As String, LSB As String

        If Cant > 1 Then
            MSB = Datos.Substring(ini - 1, 2).Trim
        Else
            MSB = "0"
        End If

        ' With a count of one the single byte is the pair at ini.
        LSB = Datos.Substring(If(Cant > 1, ini + 1, ini - 1), 2).Trim

        Dim calculo As Integer = (CDbl("&h" & MSB) * 256) + CDbl("&h" & LSB)

        If calculo > 32767 Then
            calculo = calculo - 65536
        End If

        Return Convert.ToInt16(calculo)
    End Function

    ''' <summary>
    ''' Reads Cant characters, one per two-digit pair, starting at the 1-based position ini. Any
    ''' byte of value 33 or less, such as the padding 0x20, is turned into a space.
    ''' </summary>
    Public Shared Function TraerCaracteres(ByVal Datos As String, ByVal ini As Integer, ByVal Cant As Integer) As String
        Dim buffer As New System.Text.StringBuilder("")
        Dim i As Integer
        Dim codigo As Integer
        ' The last index is ini - 1 + (Cant - 1) * 2, so Datos must hold 2 * Cant digits from ini
        ' onward, or Substring throws.
        For i = ini - 1 To (Cant - 1) * 2 + ini - 1 Step 2

            If CDbl("&h" & Datos.Substring(i, 2).Trim) > 33 Then
                codigo = "&h" & Datos.Substring(i, 2)
                buffer.Append(Convert.ToChar(codigo))
            Else
                buffer.Append(" ")
            End If

        Next i
        Return buffer.ToString()
    End Function

    ''' <summary>
    ''' Gives upper-case hex of vlLong, left-padded with zeros to 2 * vlBytes digits. For 10 with
    ''' vlBytes 2 this is "A", then "000A". With vlBytes 0 no padding is done.
    ''' </summary>
    Public Shared Function LongToHexStr(ByVal vlLong As Integer, Optional ByVal vlBytes As Int32 = 0) As String

        Try
            Dim i, nCerosExtra As Int32
            Dim chrHex_l As String
            Dim nNibbles As Int32
            nNibbles = 2 * vlBytes
            chrHex_l = vlLong.ToString("X")

            If nNibbles > 0 Then
                nCerosExtra = nNibbles - chrHex_l.Length
                If nCerosExtra > 0 Then
                    For i = 1 To nCerosExtra
                        chrHex_l = "0" & chrHex_l
                    Next
                ElseIf nCerosExtra < 0 Then
                    LongToHexStr = -1
                End If
            End If

            Return chrHex_l
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Gives the padded hex of a 16-bit value with its byte pairs reversed, so the low byte comes
    ''' first. 0x1234 with vlBytes 2 gives "1234", then "3412".
    ''' </summary>
    Public Shared Function LongToHexStr_LH(ByVal vlLong As Integer, Optional ByVal vlBytes As Int32 = 0) As String

        Try
            Dim i, nCerosExtra As Int32
            Dim chrHex_l As String, nNibbles As Integer
            Dim hexadecimal As Int16
            ' Convert.ToInt16 throws OverflowException outside -32768..32767. A negative Int16
            ' formats as four two's-complement digits, so -2 gives "FFFE".
            hexadecimal = Convert.ToInt16(vlLong)
            nNibbles = 2 * vlBytes
            chrHex_l = hexadecimal.ToString("X")

            If nNibbles > 0 Then
                nCerosExtra = nNibbles - chrHex_l.Length
                If nCerosExtra > 0 Then
                    For i = 1 To nCerosExtra
                        chrHex_l = "0" & chrHex_l
                    Next
                ElseIf nCerosExtra < 0 Then
                    LongToHexStr_LH = -1
                End If
            End If

            LongToHexStr_LH = ""
            ' Walks the string from its end two digits at a time, so the last pair is written
            ' first.
            For i = chrHex_l.Length To 2 Step -2
                LongToHexStr_LH = LongToHexStr_LH & chrHex_l.Substring(i - 2, 2)
            Next

            Return LongToHexStr_LH
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Same reversed-pair output as LongToHexStr_LH, but negatives become 16-bit two's complement
    ''' by adding 65536. For -2 the value is 65534, giving "FFFE", then "FEFF". Values under -65536
    ''' stay negative.
    ''' </summary>
    Public Shared Function LongToHexStr_LHNegativos(ByVal vlLong As Integer, Optional ByVal vlBytes As Int32 = 0) As String

        Try
            Dim i, nCerosExtra As Int32, chrHex_l As String, nNibbles As Integer

            nNibbles = 2 * vlBytes

            If vlLong < 0 Then vlLong = 65536 + vlLong
            chrHex_l = vlLong.ToString("X")

            If nNibbles > 0 Then
                nCerosExtra = nNibbles - chrHex_l.Length
                If nCerosExtra > 0 Then
                    For i = 1 To nCerosExtra
                        chrHex_l = "0" & chrHex_l
                    Next
                ElseIf nCerosExtra < 0 Then
                    LongToHexStr_LHNegativos = -1
                End If
            End If

            LongToHexStr_LHNegativos = ""
            For i = chrHex_l.Length To 2 Step -2
                LongToHexStr_LHNegativos = LongToHexStr_LHNegativos & chrHex_l.Substring(i - 2, 2)
            Next

            Return LongToHexStr_LHNegativos
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Hex-encodes each character's code with no zero padding. The digit count is compared with
    ''' nNibbles after halving it. For "AB" with vlBytes 2: "4142", 4 - 4/2 = 2 extra, and "20"
    ''' (space) is appended twice, giving "41422020".
    ''' </summary>
    Public Shared Function StringToHexStr_LH(ByVal vlLong As String, Optional ByVal vlBytes As Int32 = 0) As String

        Try
            Dim i, nCerosExtra As Int32, chrHex_l As String, nNibbles As Integer
            Dim caracter As Char
            Dim codigo As Integer

            nNibbles = 2 * vlBytes

            chrHex_l = ""
            For i = 0 To vlLong.Length - 1
                caracter = Convert.ToChar(vlLong.Substring(i, 1))
                codigo = Convert.ToInt32(caracter)
                chrHex_l = chrHex_l & codigo.ToString("X")
            Next

            If nNibbles > 0 Then
                nCerosExtra = CInt(nNibbles - chrHex_l.Length / 2)
                If nCerosExtra > 0 Then
                    For i = 1 To nCerosExtra
                        chrHex_l = chrHex_l & "20"
                    Next
                ElseIf nCerosExtra < 0 Then
                    StringToHexStr_LH = -1
                End If
            End If

            Return chrHex_l
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Pads the hex the same way as LongToHexStr, then turns each digit pair into the character
    ''' with that code. 0x4142 with vlBytes 2 gives "AB". With an odd digit count the last group is
    ''' a single digit.
    ''' </summary>
    Public Shared Function LongToHexChr(ByVal vlLong As Integer, Optional ByVal vlBytes As Int32 = 0) As String

        Try
            Dim i, nCerosExtra As Int32, chrHex_l As String, nNibbles As Int32
            nNibbles = 2 * vlBytes
            chrHex_l = vlLong.ToString("X")

            If nNibbles > 0 Then
                nCerosExtra = nNibbles - chrHex_l.Length

                If nCerosExtra > 0 Then
                    For i = 1 To nCerosExtra
                        chrHex_l = "0" & chrHex_l
                    Next
                ElseIf nCerosExtra < 0 Then
                    LongToHexChr = -1
                End If
            End If

            LongToHexChr = ""
            For i = 0 To chrHex_l.Length - 1 Step 2
                LongToHexChr = LongToHexChr & Convert.ToChar(Convert.ToInt32(chrHex_l.Substring(i, Math.Min(2, chrHex_l.Length - i)), 16)).ToString
            Next

            Return LongToHexChr
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Computes the Modbus ASCII LRC: the byte sum, kept to 8 bits, is negated in two's complement.
    ''' For "0103" the sum is 4, 0xFF - 4 = 0xFB, plus 1 = 0xFC, so the result is "FC". The input
    ''' must have an even count of hex digits and must not include the leading colon.
    ''' </summary>
    Public Shared Function CalculateLRC(ByVal sMessage As String) As String
        Try
            Dim i As Integer, nSuma As Integer, sHexa As String
            nSuma = 0
            For i = 0 To sMessage.Length - 1 Step 2
                sHexa = "&H" & sMessage.Substring(i, 2)
                ' Adding an "&H.." string to an Integer relies on Visual Basic's implicit
                ' string-to-number conversion.
                nSuma = nSuma + sHexa
                nSuma = nSuma And &HFF
            Next
            nSuma = &HFF - nSuma
            nSuma = (nSuma + 1) And &HFF
            Return LongToHexStr(nSuma, 1)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The frame is colon, two-digit slave, two-digit function, four-digit start address,
    ''' four-digit count, LRC and CR/LF. This is the layout of the read requests.
    ''' </summary>
    Public Shared Function ArmarPaqueteModbus(ByVal func As Integer, ByVal Equipo As Int32, ByVal Direccion As Int64, ByVal Puntos As Int64) As String

        Dim CMD As New StringBuilder("")
        Try
            CMD.Append(InicioPaquete(func, Equipo))
            CMD.AppendFormat("{0}{1}", LongToHexStr(Direccion, 2), LongToHexStr(Puntos, 2))

            Return FinalPaquete(CMD.ToString())
        Catch ex As Exception
            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Builds a function 16 write frame. After address and register count comes a one-byte count of
    ''' data bytes, then the data hex as given.
    ''' </summary>
    Public Shared Function ArmarPaquetePresetMultipleRegister(ByVal Equipo As Int32, ByVal startAddress As Int64,
                                                              ByVal nroRegistros As Int64, ByVal datosHexaString As String) As String
        Dim nroBytesDatos As Integer
        Dim CMD As New StringBuilder("")
        Try
            CMD.Append(InicioPaquete(16, Equipo))

            ' A register count of 0 is taken from the data: four hex digits per register, rounded
            ' up. "00010002" gives 2 registers and a byte count of 4.
            If nroRegistros = 0 Then nroRegistros = Math.Ceiling(datosHexaString.Length / 4)

            CMD.AppendFormat("{0}{1}", LongToHexStr(startAddress, 2), LongToHexStr(nroRegistros, 2))
            nroBytesDatos = Convert.ToInt32(datosHexaString.Length / 2)
            CMD.AppendFormat("{0}", LongToHexStr(nroBytesDatos, 1))
            CMD.AppendFormat("{0}", datosHexaString)

            Return FinalPaquete(CMD.ToString())

        Catch ex As Exception
            Throw ex

        End Try

    End Function

    Public Shared Function InicioPaquete(ByVal func As Integer, ByVal equipo As Integer) As String

        Dim buff As New System.Text.StringBuilder("")
        With buff
            .AppendFormat(":{0}{1}", LongToHexStr(equipo, 1), LongToHexStr(func, 1))
        End With
        Return buff.ToString()
    End Function

    ''' <summary>
    ''' The LRC is taken over everything after the leading colon, so the paquete passed in must
    ''' start with the colon added by InicioPaquete.
    ''' </summary>
    Public Shared Function FinalPaquete(ByVal paquete As String) As String
        Dim buff As New System.Text.StringBuilder("")
        With buff
            .AppendFormat("{0}{1}", paquete, CalculateLRC(paquete.Substring(1, paquete.Length - 1)))
            .Append(vbCrLf)
        End With
        Return buff.ToString()
    End Function

    ''' <summary>
    ''' Returns False on any exception, such as strings too short for Substring. ModbusFunction is
    ''' compared as text, so it must be two upper-case hex digits such as "03".
    ''' </summary>
    Public Shared Function VerificarRespuesta(ByVal Paquete As String, ByVal ModbusFunction As String) As Boolean

        Dim retorno = False

        Try

            If Paquete.StartsWith(":") Then

                'asegurarse que finaliza por cr/lf   
                If Paquete.EndsWith(vbCrLf) Then

                    'extraer cr/lf y checksum
                    Dim content As String = Paquete.Substring(0, Paquete.Length - 4)

                    'calcular el checksum
                    Dim lrc As String = CalculateLRC(content.Substring(1, content.Length - 1))

                    retorno = lrc = Paquete.Substring((Paquete.Length - 4), 2)
                    If retorno Then

                        ' Index 3 skips the colon and the two slave-address digits.
                        Dim funcion As String = Paquete.Substring(3, 2)
                        retorno = funcion = ModbusFunction

                    End If
                End If
            End If

        Catch ex As Exception
            retorno = False
        End Try

        Return retorno
    End Function

    ''' <summary>
    ''' True only when both strings match exactly, including case and the trailing CR/LF.
    ''' </summary>
    Public Shared Function ResponseIsEcho(ByVal query As String, ByVal slaveResponse As String) As Boolean
        Return query = slaveResponse
    End Function
End Class
