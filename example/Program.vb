' Uses the library against the stand-ins: POS_DB_PROVIDER=SqlServerStub and GETIR_API_URL pointing
' at the Getir Food API stand-in. The order id is the first argument.
Imports System.Data.Common
Imports System.Threading
Imports Stubs
Imports Utility

Module Program
    Sub Main(ByVal args As String())
        DbProviderFactories.RegisterFactory("SqlServerStub", SqlServerStub.Instance)
        Dim orderId = args(0)
        Dim getir = GetirStatus.GetInstance

        Console.WriteLine("Open: " & getir.SetStatusRestoranOpen().Result)
        Dim restorant = getir.GetRestorant().Result
        Console.WriteLine("Restaurant: " & restorant.name & ", status " & restorant.status)

        getir.SetStatusOnaylandi(orderId, False)
        Console.WriteLine("Approved " + orderId)
        ' Sends prepare after 61 s, holding the id in IslemBekleyenSiparisler until then.
        getir.SetStatusHazilaniyor(orderId)
        While getir.IslemBekleyenSiparisler.Contains(orderId)
            Thread.Sleep(100)
        End While
        Console.WriteLine("Preparing " + orderId)
        getir.SetStatusTeslimEdildi(orderId)
        Console.WriteLine("Delivered " + orderId)

        For Each cancelOption In getir.GetOptions(orderId).Result
            Console.WriteLine("Cancel option " + cancelOption.id + ": " + cancelOption.message)
        Next
        Console.WriteLine("Close: " & getir.SetStatusRestoranClose().Result)

        ' The status calls above are Async Subs: wait until their requests are done.
        Thread.Sleep(1000)
    End Sub
End Module
