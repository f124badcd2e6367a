' Stands in for the web portal's HTTP API that the program calls (PortailVALVOBEXManager.vb): login and client
' tokens, the cloud (SFTP) credentials of getPWD, the client list, the active machines, and the week settings and
' events the program exports. It serves plain HTTP on 127.0.0.1 only; tests/cloud/setup.sh puts the portal's HTTPS
' host names in front of it (nginx on 127.0.0.1:443 to port 5080). Start it with:
'   mono PortalApi.exe --port 5080 --store DIR --sftp host,port,user,password,folder
'                      --account email,password[,disabled] --client id,name --machine ID   (each as often as needed)
' setSettings and insert keep what they receive in DIR/<client, or account e-mail>/: settings.txt holds the last
' query string, insert-<n>.json each body.
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Public Class Portal
    Implements IDisposable

    ' The key the program decrypts the cloud password with (FTP/DESEncryption.vb).
    Private Const DES_KEY As String = "YOUR_ENCRYPTION_KEY_HERE"

    Private Class Account
        Public Email, Password As String
        Public Disabled As Boolean
    End Class

    ''' <summary>
    ''' What a token was issued for: an account, and the client it was scoped to by requestClient.
    ''' </summary>
    Private Class Session
        Public Account As Account
        Public Client As String
    End Class

    Private ReadOnly _accounts As New List(Of Account)
    Private ReadOnly _clients As New List(Of Dictionary(Of String, String))
    Private ReadOnly _machines As New List(Of String)
    Private ReadOnly _sessions As New Dictionary(Of String, Session)
    Private ReadOnly _listener As New HttpListener
    Private _sftp As String()
    Private _store As String

    ''' <summary>
    ''' Starts listening at once; requests are answered one at a time on a background thread.
    ''' </summary>
    Public Sub New(args As String())
        Dim port = "5080"
        For i = 0 To args.Length - 2 Step 2
            Dim values = args(i + 1).Split(","c)
            Select Case args(i)
                Case "--port" : port = args(i + 1)
                Case "--store" : _store = args(i + 1)
                Case "--sftp" : _sftp = values
                Case "--account" : _accounts.Add(New Account With {.Email = values(0), .Password = values(1), .Disabled = values.Length > 2 AndAlso values(2) = "disabled"})
                Case "--client" : _clients.Add(New Dictionary(Of String, String) From {{"id", values(0)}, {"name", values(1)}})
                Case "--machine" : _machines.Add(args(i + 1))
                Case Else : Throw New ArgumentException("Unknown option " & args(i))
            End Select
        Next
        _listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        _listener.Start()
        Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Serve()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch When Not _listener.IsListening
                Return
            End Try
            Dim body = "", status = 500
            Try
                status = Answer(context.Request, body)
            Catch ex As Exception
                body = JsonConvert.SerializeObject(ex.Message)
            End Try
            Try
                Dim bytes = Encoding.UTF8.GetBytes(body)
                context.Response.StatusCode = status
                context.Response.ContentType = "application/json; charset=utf-8"
                context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                context.Response.Close()
            Catch ex As ObjectDisposedException
                ' Mono's listener has answered this request itself (411 to a POST without a length).
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Returns the status code and sets the body. Every call but login needs a token this portal issued (401
    ''' otherwise); a disabled account gets its tokens but every other call answers 403 "Compte désactivé".
    ''' </summary>
    Private Function Answer(request As HttpListenerRequest, ByRef body As String) As Integer
        Dim endpoint = request.HttpMethod & " " & request.Url.AbsolutePath
        If endpoint = "POST /api/Auth/login" Then
            Dim form = Web.HttpUtility.ParseQueryString(New StreamReader(request.InputStream).ReadToEnd())
            Dim account = _accounts.FirstOrDefault(Function(a) a.Email.Equals(form("email"), StringComparison.OrdinalIgnoreCase) AndAlso a.Password = form("password"))
            If account Is Nothing Then Return 401
            body = NewTokens(account, Nothing)
            Return 200
        End If

        Dim session As Session = Nothing
        Dim authorization = If(request.Headers("Authorization"), "")
        If Not authorization.StartsWith("Bearer ") OrElse Not _sessions.TryGetValue(authorization.Substring(7), session) Then Return 401
        If session.Account.Disabled Then
            body = JsonConvert.SerializeObject("Compte désactivé")
            Return 403
        End If

        Select Case endpoint
            Case "GET /api/Auth/requestClient"
                Dim client = request.QueryString("client")
                If Not _clients.Any(Function(c) c("id") = client) Then Return 404
                body = NewTokens(session.Account, client)
            Case "GET /api/Auth/getPWD"
                body = String.Join(vbCrLf, _sftp(0), _sftp(1), _sftp(2), Encrypt(_sftp(3)), _sftp(4))
            Case "GET /api/Clients/getClients"
                body = JsonConvert.SerializeObject(_clients)
            Case "GET /api/Machines/getActiveMachines"
                body = JsonConvert.SerializeObject(_machines.Select(Function(m) New With {.ID = m}))
            Case "POST /api/Dashboard/ValvobexLogEvents/setSettings"
                File.WriteAllText(Path.Combine(StoreFolder(session), "settings.txt"), request.Url.Query.TrimStart("?"c))
            Case "POST /api/Dashboard/ValvobexLogEvents/insert"
                Dim folder = StoreFolder(session)
                Dim name = $"insert-{Directory.GetFiles(folder, "insert-*.json").Length + 1}.json"
                File.WriteAllText(Path.Combine(folder, name), New StreamReader(request.InputStream).ReadToEnd())
            Case Else
                Return 404
        End Select
        Return 200
    End Function

    Private Function NewTokens(account As Account, client As String) As String
        Dim token = Guid.NewGuid().ToString("N")
        _sessions.Add(token, New Session With {.Account = account, .Client = client})
        Return JsonConvert.SerializeObject(New With {.accessToken = token, .refreshToken = Guid.NewGuid().ToString("N")})
    End Function

    Private Function StoreFolder(session As Session) As String
        Return Directory.CreateDirectory(Path.Combine(_store, If(session.Client, session.Account.Email))).FullName
    End Function

    ''' <summary>
    ''' DES in ECB mode with the first 8 UTF-8 bytes of the key, Base64 (what the program decrypts).
    ''' </summary>
    Private Shared Function Encrypt(password As String) As String
        Using algorithm = DES.Create()
            algorithm.Key = Encoding.UTF8.GetBytes(DES_KEY).Take(8).ToArray()
            algorithm.Mode = CipherMode.ECB
            Dim bytes = Encoding.UTF8.GetBytes(password)
            Return Convert.ToBase64String(algorithm.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class

Module Program
    Sub Main(args As String())
        Using New Portal(args)
            Console.WriteLine("Portal stand-in listening on 127.0.0.1; stop it with Ctrl+C.")
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub
End Module
