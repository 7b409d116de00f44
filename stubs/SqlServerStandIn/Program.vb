' SqlServerStandIn: a small stand-in that plays SQL Server for this project's tests and example
' (TDS on 127.0.0.1, every statement run in SQLite). It is not a real SQL Server.
Module Program
    ''' <summary>SqlServerStandIn.exe &lt;port&gt; &lt;dataFolder&gt; &lt;user&gt; &lt;password&gt;; serves until killed.</summary>
    Function Main(args As String()) As Integer
        If args.Length <> 4 Then
            Console.Error.WriteLine("usage: SqlServerStandIn.exe <port> <dataFolder> <user> <password>")
            Return 2
        End If
        Dim server As New TdsServer(Integer.Parse(args(0), CultureInfo.InvariantCulture), args(1), args(2), args(3))
        server.Start()
        Console.WriteLine("SQL Server stand-in (TDS over SQLite) on 127.0.0.1,{0}, data in {1}", server.Port, Path.GetFullPath(args(1)))
        Console.Out.Flush()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function
End Module
