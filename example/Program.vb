' Reads holding registers: prints the request, takes the slave's reply from standard input.
' Usage: dotnet run --project example -- SLAVE START COUNT
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim slave As Integer = CInt(args(0)), start As Integer = CInt(args(1)), count As Integer = CInt(args(2))
        Console.Write(AsciiProtocol.ArmarPaqueteModbus(3, slave, start, count))

        Dim reply As String = Console.ReadLine() & vbCrLf
        If Not AsciiProtocol.VerificarRespuesta(reply, "03") Then
            Console.Error.WriteLine("Invalid reply")
            Return 1
        End If

        ' Data starts after ":", slave, function and byte count; four hex digits per register.
        For i As Integer = 0 To count - 1
            Console.WriteLine(AsciiProtocol.TraerValorHL(reply, 8 + 4 * i, 2))
        Next
        Return 0
    End Function
End Module
