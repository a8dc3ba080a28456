Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Data.Sqlite
Imports Stubs
Imports Utility
Imports Xunit

' One class: the library's classes are singletons, set up once against the stand-ins. The API
' stand-in keeps only logins and requests that carry a token it issued, so a request seen there
' was sent with the token.
Public Class GetirStatusTests
    ''' <summary>
    ''' Shared by every test, so its Requests queue and Status carry over from one test to the next.
    ''' </summary>
    Private Shared ReadOnly Api As GetirApi
    Private Shared ReadOnly Getir As GetirStatus
    ''' <summary>
    ''' The same file LogFile appends to, so log assertions can read what the library logged.
    ''' </summary>
    Private Shared ReadOnly LogPath As String = Path.Combine(AppContext.BaseDirectory, "Utility.log")

    ''' <summary>
    ''' The environment variables are set before GetirStatus.GetInstance is touched, because
    ''' GetirLogin reads GETIR_API_URL only once, when it is first used.
    ''' </summary>
    Shared Sub New()
        Dim free = New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim prefix = "http://127.0.0.1:" & CType(free.LocalEndpoint, IPEndPoint).Port & "/"
        free.Stop()
        Api = New GetirApi(prefix, "app-key", "restaurant-key")
        Environment.SetEnvironmentVariable("GETIR_API_URL", prefix)
        Environment.SetEnvironmentVariable("GETIR_APP_SECRET_KEY", "app-key")
        Environment.SetEnvironmentVariable("GETIR_RESTAURANT_SECRET_KEY", "restaurant-key")
        Environment.SetEnvironmentVariable("POS_DB_PROVIDER", "SqlServerStub")
        ' Each run gets its own SQLite file under a fresh name, so no rows are left over from
        ' earlier runs.
        Environment.SetEnvironmentVariable("POS_DB", "Data Source=" + Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".db"))
        ' DataLayer looks the factory up by the name in POS_DB_PROVIDER, so it has to be
        ' registered under that same name.
        DbProviderFactories.RegisterFactory("SqlServerStub", SqlServerStub.Instance)
        ' The schema script has to sit beside the test binaries; it goes through Sql, so it is not
        ' rewritten from T-SQL.
        Sql(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "POS_GECICI.sql")))
        ' Deleting the log lets later assertions see only lines written in this run.
        File.Delete(LogPath)
        Getir = GetirStatus.GetInstance
    End Sub

    ''' <summary>Runs text with values as $0, $1, … and gives the first column of the first row.</summary>
    Private Shared Function Sql(ByVal text As String, ParamArray values() As Object) As Object
        Using connection As New SqliteConnection(Environment.GetEnvironmentVariable("POS_DB"))
            connection.Open()
            Dim command = connection.CreateCommand()
            command.CommandText = text
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("$" & i, values(i))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Shared Function NewOrder(ByVal scheduled As Boolean, ByVal deliveryType As Integer) As String
        Dim id = Guid.NewGuid().ToString("N")
        ' A Boolean is stored as the integer 0 or 1, which is why Scheduled gives a Long.
        Sql("INSERT INTO POS_GECICI (GETIR, GETIR_ILERI_TARIHLI, GETIR_DELIVERY_TYPE) VALUES ($0, $1, $2)", id, scheduled, deliveryType)
        Return id
    End Function

    Private Shared Function Scheduled(ByVal id As String) As Long
        Return Sql("SELECT GETIR_ILERI_TARIHLI FROM POS_GECICI WHERE GETIR = $0", id)
    End Function

    ''' <summary>
    ''' The trailing space stops a prefix match: "POST food-orders/x/verify" does not match the line
    ''' "POST food-orders/x/verify-scheduled {}".
    ''' </summary>
    Private Shared Function Sent(ByVal request As String) As Boolean
        Return Api.Requests.Any(Function(line) line.StartsWith(request + " "))
    End Function

    ''' <summary>
    ''' Polls every 50 ms, because the status Subs return before their requests are sent; 120 s
    ''' leaves room for the 61 s prepare delay.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim limit = DateTime.Now.AddSeconds(120)
        While Not condition()
            Assert.True(DateTime.Now < limit, "waited 120 s")
            Thread.Sleep(50)
        End While
    End Sub

    <Fact>
    Public Sub ApproveClearsTheScheduledFlagUnlessApprovedAsScheduled()
        Dim id = NewOrder(True, 1)
        Getir.SetStatusOnaylandi(id, False)
        WaitFor(Function() Sent("POST food-orders/" + id + "/verify"))
        Assert.Equal(0L, Scheduled(id))

        Dim later = NewOrder(True, 1)
        Getir.SetStatusOnaylandi(later, True)
        WaitFor(Function() Sent("POST food-orders/" + later + "/verify-scheduled"))
        Assert.Equal(1L, Scheduled(later))
    End Sub

    <Fact>
    Public Sub PrepareSkipsScheduledOrdersAndHoldsOthersUntilSent()
        Dim later = NewOrder(True, 1)
        Dim watch = Stopwatch.StartNew()
        ' For a scheduled order the call returns at once, and no prepare is ever sent, as the last
        ' assertion checks.
        Getir.SetStatusHazilaniyor(later)
        Assert.True(watch.Elapsed.TotalSeconds < 30)

        Dim id = NewOrder(False, 1)
        watch.Restart()
        Getir.SetStatusHazilaniyor(id)
        ' Well under the 61 s delay, so the call hands the delay off instead of waiting for it.
        Assert.True(watch.Elapsed.TotalSeconds < 30)
        Assert.Contains(id, Getir.IslemBekleyenSiparisler)
        Assert.False(Sent("POST food-orders/" + id + "/prepare"))
        ' Both must hold: the prepare was sent and the id has left the pending list.
        WaitFor(Function() Sent("POST food-orders/" + id + "/prepare") AndAlso Not Getir.IslemBekleyenSiparisler.Contains(id))
        Assert.False(Sent("POST food-orders/" + later + "/prepare"))
    End Sub

    <Fact>
    Public Sub DeliverSendsDeliverForSelfDeliveryElseHandover()
        ' Delivery type 2 should produce deliver and type 1 handover.
        Dim self = NewOrder(False, 2)
        Dim getirDelivery = NewOrder(False, 1)
        Getir.SetStatusTeslimEdildi(self)
        Getir.SetStatusTeslimEdildi(getirDelivery)
        WaitFor(Function() Sent("POST food-orders/" + self + "/deliver") AndAlso Sent("POST food-orders/" + getirDelivery + "/handover"))
    End Sub

    <Fact>
    Public Async Function CancelAndRejectSendTheBodyAndFailOnAnUnknownReason() As Task
        Dim id = NewOrder(False, 1)
        Dim reason = Api.CancelOptions.Keys.First()
        Assert.True(Await Getir.SetStatusIptalEdildi(id, New CancelBody With {.cancelReasonId = reason, .cancelNote = "cancelled"}))
        ' Both cancel and reject post to the same cancel endpoint; the JSON keeps the properties
        ' in declared order, with no spaces.
        Assert.Contains("POST food-orders/" + id + "/cancel {""cancelReasonId"":""" + reason + """,""cancelNote"":""cancelled""}", Api.Requests)
        Assert.True(Await Getir.SetStatusRedEdildi(id, New CancelBody With {.cancelReasonId = reason, .cancelNote = "rejected"}))
        Assert.Contains("POST food-orders/" + id + "/cancel {""cancelReasonId"":""" + reason + """,""cancelNote"":""rejected""}", Api.Requests)

        Dim unknown = Guid.NewGuid().ToString("N")
        Assert.False(Await Getir.SetStatusIptalEdildi(id, New CancelBody With {.cancelReasonId = unknown}))
        Assert.Contains("no cancel option " + unknown, File.ReadAllText(LogPath))
    End Function

    <Fact>
    Public Async Function CloseAndOpenTheRestaurantOnlyWhenItsStatusChanges() As Task
        ' Set directly so the test starts open whatever state earlier tests left; the second close
        ' is refused with 400, so it returns False.
        Api.Status = 100
        Assert.True(Await Getir.SetStatusRestoranClose())
        Assert.Equal(200, (Await Getir.GetRestorant()).status)
        Assert.False(Await Getir.SetStatusRestoranClose())
        Assert.True(Await Getir.SetStatusRestoranOpen())
        Assert.Equal(100, (Await Getir.GetRestorant()).status)
    End Function

    <Fact>
    Public Async Function GetOptionsGivesTheCancelOptions() As Task
        Dim options = Await Getir.GetOptions(NewOrder(False, 1))
        Assert.Equal(Api.CancelOptions.Keys, options.Select(Function(o) o.id))
        Assert.Equal(Api.CancelOptions.Values, options.Select(Function(o) o.message))
    End Function

    <Fact>
    Public Async Function ARefusedLoginSendsNothingMoreAndIsLogged() As Task
        Dim before = Api.Requests.Count
        ' With a wrong key every login gets a 401, and the call stops before its own request;
        ' Finally restores the key for the other tests.
        Environment.SetEnvironmentVariable("GETIR_APP_SECRET_KEY", "wrong")
        Try
            Assert.False(Await Getir.SetStatusIptalEdildi(NewOrder(False, 1), New CancelBody With {.cancelReasonId = Api.CancelOptions.Keys.First()}))
            Assert.False(Await Getir.SetStatusRestoranClose())
            Assert.Null(Await Getir.GetOptions(NewOrder(False, 1)))
            Assert.Null(Await Getir.GetRestorant())
        Finally
            Environment.SetEnvironmentVariable("GETIR_APP_SECRET_KEY", "app-key")
        End Try
        Assert.All(Api.Requests.Skip(before), Sub(line) Assert.StartsWith("POST auth/login ", line))
        ' The 401 body, with GetirLogin's prefix, reaches the log.
        Assert.Contains("Getir Login : {""message"":""wrong appSecretKey or restaurantSecretKey""}", File.ReadAllText(LogPath))
    End Function

    <Fact>
    Public Async Function AnEmptyOrderIdSendsNothing() As Task
        Dim before = Api.Requests.Count
        Getir.SetStatusOnaylandi("", False)
        Getir.SetStatusHazilaniyor(Nothing)
        Getir.SetStatusTeslimEdildi("")
        Assert.False(Await Getir.SetStatusIptalEdildi("", New CancelBody With {.cancelReasonId = Api.CancelOptions.Keys.First()}))
        ' GetRestorant, sent after them, is the only call that may reach the stand-in.
        Assert.NotNull(Await Getir.GetRestorant())
        ' Searching for a space from index 5 skips the one after the method: "POST auth/login {…}"
        ' cuts to "POST auth/login", and "GET restaurants " to "GET restaurants".
        Assert.Equal({"POST auth/login", "GET restaurants"}, Api.Requests.Skip(before).Select(Function(line) line.Substring(0, line.IndexOf(" "c, 5))))
    End Function
End Class
