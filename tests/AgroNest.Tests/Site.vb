Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

' A browser of the running site: keeps its cookies, follows redirects, posts Web Forms back and calls Main.aspx's page methods.
Public Class Browser
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("AGRONEST_URL"), "http://127.0.0.1:8080/")
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(BaseUrl)}

    Public Property Html As String
    Public Property Url As String

    Public Function [Get](path As String) As Browser
        Return Take(client.GetAsync(path).Result)
    End Function

    ' Posts the form of the page last read back to the same page, as a press of the named button.
    Public Function Post(path As String, button As String, ParamArray fields() As String) As Browser
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        If button.StartsWith("$") Then form("__EVENTTARGET") = button.Substring(1) Else form(button) = "x"
        For i = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Take(client.PostAsync(path, New FormUrlEncodedContent(form)).Result)
    End Function

    ' The text of the element with this id, as the page shows it.
    Public Function Text(id As String) As String
        Dim m = Regex.Match(Html, "<span id=""" & id & """[^>]*>(.*?)</span>", RegexOptions.Singleline)
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ' Calls a page method of Main.aspx as the page's script does, and gives back its "d".
    Public Function [Call](method As String, Optional args As Object = Nothing) As JsonElement
        Dim body As New StringContent(JsonSerializer.Serialize(If(args, New Object())), Encoding.UTF8, "application/json")
        Dim response = client.PostAsync("Main.aspx/" & method, body).Result
        Dim json = response.Content.ReadAsStringAsync().Result
        If Not response.IsSuccessStatusCode Then Throw New Exception($"{method}: {CInt(response.StatusCode)} {json}")
        Return JsonDocument.Parse(json).RootElement.GetProperty("d")
    End Function

    ' Registers a new user with a name of its own and logs in as that user.
    Public Shared Function LoggedIn(Optional ByRef name As String = Nothing) As Browser
        name = "u" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim b = New Browser().Get("Login.aspx")
        b.Post("Login.aspx", "btnRegister", "txtNewFullName", "Test User", "txtNewUsername", name, "txtNewEmail", name & "@example.com", "txtNewPassword", "pass-" & name)
        b.Post("Login.aspx", "btnLogin", "txtUsername", name, "txtPassword", "pass-" & name)
        Return b
    End Function

    Private Function Take(response As HttpResponseMessage) As Browser
        Url = response.RequestMessage.RequestUri.ToString()
        Html = response.Content.ReadAsStringAsync().Result
        Return Me
    End Function
End Class
