' Stand-in for the Getir Food API: an HttpListener that answers in JSON from its own state. It keeps
' each login and each request with a token it issued as "METHOD path body" in Requests.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class GetirApi
    Public ReadOnly Requests As New ConcurrentQueue(Of String)
    Public ReadOnly CancelOptions As New Dictionary(Of String, String) From {{"1", "Customer asked to cancel"}, {"2", "Out of stock"}, {"3", "Restaurant too busy"}}
    ''' <summary>100 open, 200 closed.</summary>
    Public Status As Integer = 200
    Private ReadOnly _tokens As New HashSet(Of String)
    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _basePath As String
    Private ReadOnly _appSecretKey, _restaurantSecretKey As String

    Public Sub New(ByVal prefix As String, ByVal appSecretKey As String, ByVal restaurantSecretKey As String)
        _basePath = New Uri(prefix).AbsolutePath
        _appSecretKey = appSecretKey
        _restaurantSecretKey = restaurantSecretKey
        _listener.Prefixes.Add(prefix)
        _listener.Start()
        Task.Run(AddressOf Serve)
    End Sub

    Private Sub Serve()
        While True
            Dim context = _listener.GetContext()
            Dim reply As (Integer, Object)
            Try
                reply = Answer(context.Request)
            Catch ex As Exception
                reply = (400, New With {.message = ex.Message})
            End Try

            Try
                Dim json = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(reply.Item2))
                context.Response.StatusCode = reply.Item1
                context.Response.ContentType = "application/json"
                context.Response.OutputStream.Write(json, 0, json.Length)
                context.Response.Close()
            Catch ex As Exception
                ' The client has gone, or the listener has answered it already.
                Console.WriteLine(ex.Message)
            End Try
        End While
    End Sub

    Private Function Answer(ByVal request As HttpListenerRequest) As (Integer, Object)
        Dim method = request.HttpMethod
        Dim path = request.Url.AbsolutePath.Substring(_basePath.Length)
        Dim body = New StreamReader(request.InputStream).ReadToEnd()
        Dim token = request.Headers("token")
        Dim line = method + " " + path + " " + body
        If method + " " + path = "POST auth/login" Then
            Keep(line)
            Dim keys = JObject.Parse(body)
            If CStr(keys("appSecretKey")) <> _appSecretKey OrElse CStr(keys("restaurantSecretKey")) <> _restaurantSecretKey Then
                Return (401, New With {.message = "wrong appSecretKey or restaurantSecretKey"})
            End If
            token = Guid.NewGuid().ToString("N")
            _tokens.Add(token)
            Return (200, New With {.restaurantId = "stub-restaurant", .token = token})
        End If

        If IsNothing(token) OrElse Not _tokens.Contains(token) Then
            Return (401, New With {.message = "invalid token"})
        End If
        Keep(line)

        Select Case method + " " + Regex.Replace(path, "^food-orders/[^/]+/", "{id}/")
            Case "POST {id}/verify", "POST {id}/verify-scheduled", "POST {id}/prepare", "POST {id}/handover", "POST {id}/deliver"
                Return (200, New With {.result = True})
            Case "POST {id}/cancel"
                Dim reason = CStr(JObject.Parse(body)("cancelReasonId"))
                If Not CancelOptions.ContainsKey(If(reason, "")) Then
                    Return (400, New With {.message = "no cancel option " + reason})
                End If
                Return (200, New With {.result = True})
            Case "GET {id}/cancel-options"
                Return (200, CancelOptions.Select(Function(o) New With {.id = o.Key, .message = o.Value}))
            Case "PUT restaurants/status/open", "PUT restaurants/status/close"
                Dim wanted = If(path.EndsWith("open"), 100, 200)
                If Status = wanted Then
                    Return (400, New With {.message = "the restaurant already has status " & wanted})
                End If
                Status = wanted
                Return (200, New With {.result = True})
            Case "GET restaurants"
                Return (200, New With {.id = "stub-restaurant", .name = "Stand-in Restaurant", .status = Status})
        End Select
        Return (404, New With {.message = "no such endpoint"})
    End Function

    Private Sub Keep(ByVal line As String)
        Requests.Enqueue(line)
        Console.WriteLine(line)
    End Sub
End Class
