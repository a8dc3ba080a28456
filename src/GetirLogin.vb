Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' A single shared instance that logs in to the platform API. Init runs before each request; it
''' leaves Login set on success, and Login Nothing with IsError telling why on failure.
''' </summary>
Public Class GetirLogin
    ''' <summary>
    ''' Read once, when the class is first used, so GETIR_API_URL has to be set before then; it must
    ''' end in a slash, since paths such as auth/login are appended to it directly.
    ''' </summary>
    Public Shared ReadOnly ApiUrl As String = If(Environment.GetEnvironmentVariable("GETIR_API_URL"), "https://food-external-api-gateway.development.getirapi.com/")
    Public Shared ReadOnly Property GetInstance As New GetirLogin
    Public Property IsError As String
    Public Property Login As LoginResponse

    Private Sub New()
    End Sub

    Public Async Function Init() As Task
        ' IsError is cleared at the start, but Login keeps its previous value until the reply
        ' arrives or the call fails.
        IsError = String.Empty
        Try
            ' The keys are read from the environment on every call, so a changed key takes effect
            ' at the next login; an unset variable is sent as an empty string.
            Dim keys = New With {.appSecretKey = If(Environment.GetEnvironmentVariable("GETIR_APP_SECRET_KEY"), ""), .restaurantSecretKey = If(Environment.GetEnvironmentVariable("GETIR_RESTAURANT_SECRET_KEY"), "")}
            Dim content As HttpContent = New StringContent(JsonConvert.SerializeObject(keys), Encoding.UTF8, "application/json")
            Using client = New HttpClient()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

                Dim response As HttpResponseMessage = Await client.PostAsync(ApiUrl + "auth/login", content)
                Dim responseBody = Await response.Content.ReadAsStringAsync()

                ' Only 200 counts as success; any other status puts the reply body, prefixed, in
                ' IsError.
                If response.StatusCode = HttpStatusCode.OK Then
                    Login = JsonConvert.DeserializeObject(Of LoginResponse)(responseBody)
                Else
                    Login = Nothing
                    IsError = "Getir Login : " + responseBody
                End If
            End Using
        Catch ex As Exception
            Login = Nothing
            IsError = ex.Message
        End Try
    End Function
End Class
