Imports System.Diagnostics
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' Runs the part's start command (start.sh, which makes the database anew) on its own port for the tests
''' of the "Served" collection, and stops it afterwards.
''' </summary>
Public Class ServedApp
    Implements IDisposable
    Public Const Port As Integer = 8093
    Public Shared ReadOnly PartDir As String = FindPartDir()
    Private ReadOnly server As Process

    Public Sub New()
        ' Starts from the configured count of records, not from one a test left as a user preference.
        File.Delete(Path.Combine(PartDir, "src", "config", "usersConfig.ini"))
        server = Process.Start(New ProcessStartInfo("bash", """" & Path.Combine(PartDir, "start.sh") & """ " & Port) With {.UseShellExecute = False})
        ' The first request compiles the pages: wait for the login page.
        Dim deadline As DateTime = DateTime.Now.AddMinutes(3)
        Do
            Try
                Using b As New Browser()
                    If b.Get("/Login.aspx").StatusCode = HttpStatusCode.OK Then Exit Do
                End Using
            Catch ex As Exception
                If server.HasExited OrElse DateTime.Now > deadline Then Throw New Exception("Am5Web did not start", ex)
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    Public Shared Function FindPartDir() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(d.FullName, "start.sh"))
            d = d.Parent
        End While
        Return d.FullName
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' SIGTERM, so that start.sh stops its servers.
        Process.Start("kill", "-TERM " & server.Id).WaitForExit()
        server.WaitForExit(20000)
    End Sub
End Class

<CollectionDefinition("Served")>
Public Class ServedCollection
    Implements ICollectionFixture(Of ServedApp)
End Class

''' <summary>
''' A browser of the served application: keeps its cookies, does not follow redirects.
''' </summary>
Public Class Browser
    Implements IDisposable
    Private ReadOnly http As HttpClient

    Public Sub New(Optional ByVal user As String = Nothing, Optional ByVal password As String = Nothing)
        Dim handler As New HttpClientHandler() With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = False}
        http = New HttpClient(handler) With {.BaseAddress = New Uri("http://127.0.0.1:" & ServedApp.Port), .Timeout = TimeSpan.FromMinutes(2)}
        If user IsNot Nothing Then
            http.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(user & ":" & password)))
        End If
    End Sub

    Public Function [Get](ByVal path As String) As HttpResponseMessage
        Return http.GetAsync(path).Result
    End Function

    Public Function Post(ByVal path As String, ByVal fields As Dictionary(Of String, String)) As HttpResponseMessage
        Return http.PostAsync(path, New FormUrlEncodedContent(fields)).Result
    End Function

    Public Shared Function Body(ByVal r As HttpResponseMessage) As String
        Return r.Content.ReadAsStringAsync().Result
    End Function

    Public Shared Function Location(ByVal r As HttpResponseMessage) As String
        Return If(r.Headers.Location Is Nothing, Nothing, r.Headers.Location.OriginalString)
    End Function

    ''' <summary>Signs in through the login form; answers the form's response.</summary>
    Public Function Login(ByVal user As String, ByVal password As String) As HttpResponseMessage
        [Get]("/Login.aspx")
        Return Post("/Login.aspx", New Dictionary(Of String, String) From {{"Email", user}, {"Passwd", password}})
    End Function

    Public Sub Logout()
        [Get]("/Login.aspx?action=logout")
    End Sub

    ''' <summary>Posts a page back with its hidden fields and the given event target and fields.</summary>
    Public Function PostBack(ByVal path As String, ByVal html As String, ByVal target As String, ByVal fields As Dictionary(Of String, String)) As HttpResponseMessage
        Dim all As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            all(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        all("__EVENTTARGET") = target
        For Each f In fields
            all(f.Key) = f.Value
        Next
        Return Post(path, all)
    End Function

    ''' <summary>Logs out, so that no test keeps a seat of the web users limit.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Logout()
        http.Dispose()
    End Sub
End Class
