' Sends order and restaurant status changes to a remote JSON API over HTTP, and reads back cancel
' options and restaurant data. Every public call goes through one of the request helpers. Each
' helper first awaits GetirLogin.GetInstance.Init and stops with a logged failure if IsError is
' set, Login is Nothing or its token is empty. Only then does it send the request with the token
' in a header. Order methods build URLs from BaseUrl plus the order id and an action suffix, and
' some first read or update the POS_GECICI row whose GETIR column holds that id. One shared
' instance is reached through GetInstance.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json

Public Class GetirStatus
    ''' <summary>
    ''' Shared singleton, created on the first read of GetInstance while holding Lock.
    ''' </summary>
    Private Shared _instance As GetirStatus
    ''' <summary>
    ''' Backing list for IslemBekleyenSiparisler. It is created lazily by that property, so code
    ''' should read the property rather than this field.
    ''' </summary>
    Private _islemBekleyenGetirSiparisleri As List(Of String)
    ''' <summary>
    ''' Order endpoint prefix, set once from GetirLogin.ApiUrl when the type is first used. Each
    ''' order action appends the order id and a suffix; for example, id 123 gives BaseUrl +
    ''' "123/verify".
    ''' </summary>
    Private Shared ReadOnly BaseUrl As String = GetirLogin.ApiUrl + "food-orders/"
    Private Shared ReadOnly [Lock] As New Object()

    ''' <summary>
    ''' Private, so instances come only from GetInstance.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property GetInstance() As GetirStatus
        Get
            ' The lock makes the null check and the creation one step, so two threads reading at
            ' once get the same object.
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New GetirStatus
                End If
            End SyncLock

            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' Order ids that SetStatusHazilaniyor has queued but not yet sent as prepare.
    ''' </summary>
    Public ReadOnly Property IslemBekleyenSiparisler As List(Of String)
        Get
            If IsNothing(_islemBekleyenGetirSiparisleri) Then
                _islemBekleyenGetirSiparisleri = New List(Of String)
            End If
            Return _islemBekleyenGetirSiparisleri
        End Get
    End Property

    ''' <summary>
    ''' Clears the future-dated flag on this order's POS_GECICI row. It is called before a plain
    ''' verify, so the row no longer counts as scheduled.
    ''' </summary>
    Private Sub SetIleritarihliDegil(ByVal orderId As String)
        ' Single quotes in the id are doubled so the id stays inside the SQL string literal.
        Dim sql As String = "UPDATE POS_GECICI SET GETIR_ILERI_TARIHLI=0 WHERE GETIR='" + Replace(orderId, "'", "''") + "'"
        DataLayer.GetInstance.SaveRow(sql)
    End Sub

    Private Function GetDeliveryType(ByVal orderId As String) As Integer
        Dim sql As String = "SELECT TOP 1 GETIR_DELIVERY_TYPE FROM POS_GECICI WHERE GETIR = '" + Replace(orderId, "'", "''") + "'"
        ' The stored type decides which endpoint SetStatusTeslimEdildi calls.
        Dim deliveryType As Integer = DataLayer.GetInstance().GetInt(sql)
        Return deliveryType
    End Function

    Private Function IsIleriTarihli(ByVal orderId As String) As Boolean
        ' ISNULL maps a missing flag to 0, so a row whose flag was never set reads as not
        ' future-dated.
        Dim sql As String = "SELECT TOP 1 ISNULL(GETIR_ILERI_TARIHLI,0) AS GETIR_ILERI_TARIHLI FROM POS_GECICI WHERE GETIR = '" + Replace(orderId, "'", "''") + "'"
        Dim ileriTarihli As Boolean = DataLayer.GetInstance().GetBoolen(sql)
        Return ileriTarihli
    End Function

    ''' <summary>
    ''' As an Async Sub, this returns to the caller at its first Await, and the Boolean from Execute
    ''' is dropped.
    ''' </summary>
    Public Async Sub SetStatusOnaylandi(ByVal orderId As String, ByVal isScheduled As Boolean)
        If orderId.IsEmpty() Then
            Return
        End If

        ' Scheduled orders go to verify-scheduled and keep their future-dated flag. Other orders
        ' have the flag cleared first and then go to verify.
        If isScheduled Then
            Await Execute(BaseUrl + orderId + "/verify-scheduled")
            Return
        End If

        SetIleritarihliDegil(orderId)

        Await Execute(BaseUrl + orderId + "/verify")
    End Sub

    Public Async Sub SetStatusHazilaniyor(ByVal orderId As String)
        ' Future-dated orders are skipped, so prepare is sent only for orders whose flag is 0 or
        ' null.
        If orderId.IsEmpty() OrElse IsIleriTarihli(orderId) Then
            Return
        End If

        IslemBekleyenSiparisler.Add(orderId)
        ' The order id stays in IslemBekleyenSiparisler for this whole wait of 61 000 ms, about
        ' one minute, before prepare is sent. The wait is awaited, so the calling thread goes on.
        Await Task.Delay(61000)

        Await Execute(BaseUrl + orderId + "/prepare")
        ' The id is removed whether or not the request succeeded, because Execute returns False
        ' rather than throwing.
        IslemBekleyenSiparisler.Remove(orderId)
    End Sub

    Public Async Sub SetStatusTeslimEdildi(ByVal orderId As String)
        If orderId.IsEmpty() Then
            Return
        End If

        If GetDeliveryType(orderId) = 2 Then ' 1:getir delivery, 2:self delivery
            Await Execute(BaseUrl + orderId + "/deliver")
            Return
        End If

        ' Any other stored type, including 1, is sent as handover.
        Await Execute(BaseUrl + orderId + "/handover")
    End Sub

    ''' <summary>
    ''' Posts cancelBody to the cancel endpoint and returns Execute's result, or False for an empty
    ''' id.
    ''' </summary>
    Public Async Function SetStatusIptalEdildi(ByVal orderId As String, ByVal cancelBody As CancelBody) As Task(Of Boolean)
        If orderId.IsEmpty() Then
            Return False
        End If

        Return Await Execute(BaseUrl + orderId + "/cancel", cancelBody)
    End Function

    ''' <summary>
    ''' Sends exactly the same request as SetStatusIptalEdildi; the two methods differ only in name.
    ''' </summary>
    Public Async Function SetStatusRedEdildi(ByVal orderId As String, ByVal cancelBody As CancelBody) As Task(Of Boolean)
        If orderId.IsEmpty() Then
            Return False
        End If

        Return Await Execute(BaseUrl + orderId + "/cancel", cancelBody)
    End Function

    ''' <summary>
    ''' Opening and closing the restaurant go through ExecuteOpenClose, which sends a PUT with an
    ''' empty body.
    ''' </summary>
    Public Async Function SetStatusRestoranClose() As Task(Of Boolean)
        Return Await ExecuteOpenClose(GetirLogin.ApiUrl + "restaurants/status/close")
    End Function

    Public Async Function SetStatusRestoranOpen() As Task(Of Boolean)
        Return Await ExecuteOpenClose(GetirLogin.ApiUrl + "restaurants/status/open")
    End Function

    ''' <summary>
    ''' Posts to url and returns True only on HTTP 200. Every failure path logs and returns False
    ''' instead of throwing. The three login checks run before the request, so a failed or missing
    ''' login never reaches the network.
    ''' </summary>
    Public Async Function Execute(ByVal url As String, Optional ByVal cancelBody As CancelBody = Nothing) As Task(Of Boolean)
        Dim isSuccess = True
        Dim responseBody As String = String.Empty

        Try
            Await GetirLogin.GetInstance.Init()
            If Not GetirLogin.GetInstance.IsError.IsEmpty Then
                Call LogFile.GetInstance.Log(GetirLogin.GetInstance.IsError)
                Return False
            End If

            If IsNothing(GetirLogin.GetInstance.Login) Then
                Call LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login")
                Return False
            End If

            If Not GetirLogin.GetInstance.Login.token.NotEmpty Then
                Call LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login.token")
                Return False
            End If

            ' With no cancelBody, the POST body is an empty string; otherwise it is cancelBody
            ' serialized to JSON. Giving StringContent only an encoding sets the content type to
            ' text/plain.
            Dim content As HttpContent = New StringContent(If(Not IsNothing(cancelBody), JsonConvert.SerializeObject(cancelBody), ""), Encoding.UTF8)
            Using client = New HttpClient()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                ' The token is sent in a custom header named token, not in an Authorization
                ' header.
                client.DefaultRequestHeaders.Add("token", GetirLogin.GetInstance.Login.token)

                Dim response As HttpResponseMessage = Await client.PostAsync(url, content)
                ' The body is read before the status check so that it can be logged on failure.
                responseBody = Await response.Content.ReadAsStringAsync()

                If response.StatusCode <> HttpStatusCode.OK Then
                    LogFile.GetInstance.Log("Getir Status : " + If(Not IsNothing(responseBody), responseBody, ""))
                    Return False
                End If
            End Using
        Catch ex As Exception
            ' responseBody is still empty here if the exception came before the reply was read.
            LogFile.GetInstance.Log(ex.Message, "Getir Status : " + If(Not IsNothing(responseBody), responseBody, ""))
            isSuccess = False
        End Try

        Return isSuccess
    End Function

    ''' <summary>
    ''' Uses the same login checks and result rules as Execute, but sends a PUT and reads the body
    ''' only on a non-200 reply.
    ''' </summary>
    Public Async Function ExecuteOpenClose(ByVal url As String) As Task(Of Boolean)
        Dim isSuccess = True
        Dim responseBody As String = String.Empty

        Try
            Await GetirLogin.GetInstance.Init()
            If Not GetirLogin.GetInstance.IsError.IsEmpty Then
                Call LogFile.GetInstance.Log(GetirLogin.GetInstance.IsError)
                Return False
            End If

            If IsNothing(GetirLogin.GetInstance.Login) Then
                Call LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login")
                Return False
            End If

            If Not GetirLogin.GetInstance.Login.token.NotEmpty Then
                Call LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login.token")
                Return False
            End If

            Dim content As HttpContent = New StringContent("", Encoding.UTF8)
            Using client = New HttpClient()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("token", GetirLogin.GetInstance.Login.token)

                Dim response As HttpResponseMessage = Await client.PutAsync(url, content)

                ' A non-200 reply is logged and returns False, as in Execute.
                If response.StatusCode <> HttpStatusCode.OK Then
                    isSuccess = False
                    responseBody = Await response.Content.ReadAsStringAsync()
                    LogFile.GetInstance.Log("Getir Status : " + If(Not IsNothing(responseBody), responseBody, ""))
                End If
            End Using
        Catch ex As Exception
            LogFile.GetInstance.Log(ex.Message, "Getir Status : " + If(Not IsNothing(responseBody), responseBody, ""))
            isSuccess = False
        End Try

        Return isSuccess
    End Function

    ''' <summary>
    ''' Returns the order's cancel options deserialized from JSON. It returns Nothing on a login
    ''' failure, a non-200 reply or any exception, so callers must check for Nothing.
    ''' </summary>
    Public Async Function GetOptions(ByVal orderId As String) As Task(Of List(Of CancelOption))
        Dim response As List(Of CancelOption)
        Dim responseBody As String = String.Empty

        Try
            Await GetirLogin.GetInstance.Init()
            If Not GetirLogin.GetInstance.IsError.IsEmpty Then
                Call LogFile.GetInstance.Log(GetirLogin.GetInstance.IsError)
                Return Nothing
            End If

            If IsNothing(GetirLogin.GetInstance.Login) Then
                Call LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login")
                Return Nothing
            End If

            If Not GetirLogin.GetInstance.Login.token.NotEmpty Then
                Call LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login.token")
                Return Nothing
            End If

            Using client = New HttpClient()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("token", GetirLogin.GetInstance.Login.token)

                Dim httpResponseMessages As HttpResponseMessage = Await client.GetAsync(BaseUrl + orderId + "/cancel-options")
                responseBody = Await httpResponseMessages.Content.ReadAsStringAsync()

                If httpResponseMessages.StatusCode = HttpStatusCode.OK Then
                    response = JsonConvert.DeserializeObject(Of List(Of CancelOption))(responseBody)
                Else
                    LogFile.GetInstance.Log("Getir Login : " + If(Not IsNothing(responseBody), responseBody, ""))
                    Return Nothing
                End If
            End Using
        Catch ex As Exception
            LogFile.GetInstance.Log(ex.Message, "OrdersGetir : " + If(Not IsNothing(responseBody), responseBody, ""))
            Return Nothing
        End Try

        ' This line is reached only after a 200 reply, so response has been assigned. It can still
        ' be Nothing if the JSON body is null.
        Return response
    End Function

    ''' <summary>
    ''' Reads the restaurant record from the restaurants endpoint, returning Nothing on failure just
    ''' as GetOptions does.
    ''' </summary>
    Public Async Function GetRestorant() As Task(Of Restorant)
        Dim result As Restorant
        Dim responseBody As String = String.Empty

        Try
            Await GetirLogin.GetInstance.Init()
            If Not GetirLogin.GetInstance.IsError.IsEmpty Then
                Call LogFile.GetInstance.Log(GetirLogin.GetInstance.IsError)
                Return Nothing
            End If

            If IsNothing(GetirLogin.GetInstance.Login) Then
                Call LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login")
                Return Nothing
            End If

            If Not GetirLogin.GetInstance.Login.token.NotEmpty Then
                Call LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login.token")
                Return Nothing
            End If

            Using client = New HttpClient()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("token", GetirLogin.GetInstance.Login.token)

                Dim httpResponseMessages As HttpResponseMessage = Await client.GetAsync(GetirLogin.ApiUrl + "restaurants")
                responseBody = Await httpResponseMessages.Content.ReadAsStringAsync()

                If httpResponseMessages.StatusCode = HttpStatusCode.OK Then
                    result = JsonConvert.DeserializeObject(Of Restorant)(responseBody)
                Else
                    LogFile.GetInstance.Log("Getir Login : " + If(Not IsNothing(responseBody), responseBody, ""))
                    Return Nothing
                End If
            End Using
        Catch ex As Exception
            LogFile.GetInstance.Log(ex.Message, "GetRestorant : " + If(Not IsNothing(responseBody), responseBody, ""))
            Return Nothing
        End Try

        ' Reached only after a 200 reply. As in GetOptions, a JSON null body yields Nothing here.
        Return result
    End Function
End Class
