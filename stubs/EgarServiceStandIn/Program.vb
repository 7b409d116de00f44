' Program.vb: starts a small stand-in that plays the waste-transport guide web service for this
' project's tests and example (not the real service) on 127.0.0.1, until the process is killed.
' Usage: EgarServiceStandIn.exe <port> [dataFile]   (port 0 picks a free port; the default data
' file is dados.xml beside the exe)

Module Program
    Sub Main(args As String())
        Dim porta = If(args.Length > 0, Integer.Parse(args(0)), 0)
        Dim servidor As New ServiceServer(porta, If(args.Length > 1, args(1), Nothing))
        servidor.Start()
        Console.WriteLine("EgarServiceStandIn: test stand-in for the guide web service (not the real service); set EGAR_URL=" & servidor.Url)
        Console.Out.Flush()
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
