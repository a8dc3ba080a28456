' Starts the Getir Food API stand-in on http://127.0.0.1:5080/, or on the prefix given as the first
' argument, with the keys in GETIR_APP_SECRET_KEY and GETIR_RESTAURANT_SECRET_KEY, until stopped.
Imports System.Threading

Module Program
    Sub Main(ByVal args As String())
        Dim prefix = If(args.Length > 0, args(0), "http://127.0.0.1:5080/")
        Dim api As New GetirApi(prefix, Environment.GetEnvironmentVariable("GETIR_APP_SECRET_KEY"), Environment.GetEnvironmentVariable("GETIR_RESTAURANT_SECRET_KEY"))
        Console.WriteLine("Getir Food API stand-in on " + prefix)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
