''' <summary>
''' Another running instance for the tests: prints what its shared clsUDP receives, and closes it
''' when its standard input ends.
''' </summary>
Module Peer
    Sub Main()
        AddHandler Udp.clsUDP.SharedUdp.UDPReceivedCommand, Sub(c) Console.WriteLine($"CMD {c}")
        AddHandler Udp.clsUDP.SharedUdp.ShutDown, Sub() Console.WriteLine("SHUTDOWN")
        Console.WriteLine($"READY {Process.GetCurrentProcess().Id}")
        Console.In.ReadToEnd()
        Udp.clsUDP.SharedUdp.Close()
    End Sub
End Module
