' Stand-in launcher (not part of the logbook): "server <prefix>" runs the HTTP stand-in for the
' three outside servers until killed; "radio <civ|yaesu|kenwood> [hex address]" runs the stand-in
' radio on stdin/stdout (socat joins it to a pseudo-terminal).
Module Program
    Sub Main(args As String())
        If args.Length > 0 AndAlso args(0) = "radio" Then
            Dim radio As New RadioStandIn(args(1), If(args.Length > 2, Convert.ToByte(args(2), 16), CByte(&H5E)))
            radio.Jalankan(Console.OpenStandardInput(), Console.OpenStandardOutput())
        Else
            Dim server As New ServerStandIn(If(args.Length > 1, args(1), "http://127.0.0.1:8765/"))
            server.Mulai()
            Console.WriteLine("Stand-in server di " & server.Alamat)
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End If
    End Sub
End Module
