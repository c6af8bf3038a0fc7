Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>The site, started with the README's start command on a free loopback port.</summary>
Public Class Site
    Implements IDisposable

    Public ReadOnly Address As String
    Private ReadOnly Server As Process

    Public Sub New()
        ' Port 0 lets the system pick a free port; the listener is stopped at once so the site can
        ' bind to it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim root = AppContext.BaseDirectory
        ' Walks up from the test binaries to the first folder holding stubs; the trailing slash is
        ' trimmed first because GetDirectoryName of a path ending in a slash returns that same
        ' folder.
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        Server = Process.Start("bash", {Path.Combine(root, "stubs/site/start"), port.ToString()})
        Address = "http://127.0.0.1:" & port
        Using client As New HttpClient
            ' Up to 300 tries a second apart give the site about five minutes; the first
            ' successful request ends the constructor.
            For attempt = 1 To 300
                Try
                    client.GetStringAsync(Address).Wait()
                    Return
                Catch ex As AggregateException When Not Server.HasExited
                    Thread.Sleep(1000)
                End Try
            Next
        End Using
        ' The process is killed here because a constructor that throws hands xUnit no fixture to
        ' dispose.
        Dispose()
        Throw New TimeoutException("The site did not answer at " & Address)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' True kills the whole process tree, so whatever the bash script started stops as well.
        Server.Kill(True)
    End Sub
End Class

''' <summary>A visitor's browser: keeps cookies, follows redirects, posts forms back.</summary>
Public Class Browser
    Private ReadOnly Client As HttpClient

    Public Sub New(site As Site)
        ' The default handler keeps cookies and follows redirects, which holds the session across
        ' requests and lands a Save or Cancel on the page it redirects to.
        Client = New HttpClient With {.BaseAddress = New Uri(site.Address)}
    End Sub

    Public Function [Get](url As String) As String
        Return Client.GetStringAsync(url).Result
    End Function

    ''' <summary>Posts the page's form back to url with its fields, the named button, and the given
    ''' field values as pairs of the control's ID and its value.</summary>
    Public Function Submit(page As String, url As String, button As String, ParamArray values() As String) As String
        Dim fields As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(page, "<input [^>]*>")
            Dim name = Attribute(input.Value, "name"), type = Attribute(input.Value, "type")
            ' AndAlso binds tighter than OrElse: non-button fields and checked radios are sent,
            ' and of the buttons only the named one.
            If type <> "submit" AndAlso (type <> "radio" OrElse input.Value.Contains("checked")) OrElse name.EndsWith("$" & button) Then
                fields(name) = Attribute(input.Value, "value")
            End If
        Next
        For i = 0 To values.Length - 1 Step 2
            Dim id = "$" & values(i)
            ' Single throws when no field or more than one field ends with the ID, so a mistyped
            ' ID fails the test.
            fields(fields.Keys.Single(Function(k) k.EndsWith(id))) = values(i + 1)
        Next
        Dim response = Client.PostAsync(url, New FormUrlEncodedContent(fields)).Result
        ' The body returned is the one after any redirect; an error status throws.
        Return response.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
    End Function

    Public Shared Function Attribute(tag As String, name As String) As String
        ' A leading space keeps the name from matching inside a longer attribute name; a missing
        ' attribute gives an empty string.
        Return WebUtility.HtmlDecode(Regex.Match(tag, " " & name & "=""([^""]*)""").Groups(1).Value)
    End Function
End Class
