' Reads the simulator's flight data, then listens on the port given as the first argument and sends
' each further argument there, printing the last data received after each.
Module Program

    Sub Main(ByVal args As String())
        Dim f4 As New F4SM.F4SMGet
        Dim port As Integer = CInt(args(0))

        f4.RefreshData()
        Console.WriteLine("x {0}, y {1}, z {2}, kias {3}, lightbits {4}",
                          f4.FD.f4_x, f4.FD.f4_y, f4.FD.f4_z, f4.FD.f4_kias, f4.FD.f4_lightbits)

        f4.ClientConnect(port)
        For Each text As String In args.Skip(1)
            f4.SendData("127.0.0.1", port, text)
            Threading.Thread.Sleep(200)
            Console.WriteLine("received: {0}", f4.ClientGetLastData())
        Next
        f4.ClientDisconnect()
    End Sub

End Module
