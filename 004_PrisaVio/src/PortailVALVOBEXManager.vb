' Connects to a web portal over HTTPS. It logs in with credentials kept in the user settings,
' keeps the resulting bearer token on one shared HttpClient, and uses it to fetch a password and
' the active machine IDs, to upload log events, and to push week settings. Stored passwords are
' protected with the Windows data protection API for the current user, and DecryptStringToPlain
' turns them back into plain text just before each login. GetPWD, GetActiveMachineIDs,
' ExportValvobexLogEvents and SetWorkEventSettings call SetupToken first when the shared header is
' empty, and a settings-change handler empties that header so the next call logs in again. On a
' 401 those four retry once by calling themselves with refreshToken set to True, and the first two
' can fall back to values cached in the settings when token setup fails at the transport level.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Policy
Imports System.Text
Imports System.Windows.Input
Imports Newtonsoft.Json
Imports EvneTia
Imports PrisaVio.Data

''' <summary>
''' Every member is Shared, so all callers in the process use the same HttpClient and the same
''' token.
''' </summary>
Public Class PortailVALVOBEXManager
    ''' <summary>
    ''' Chooses which portal host requests go to. A value other than Prod only takes effect when
    ''' CanUseTestEnvironments is True.
    ''' </summary>
    Public Enum Environment
        Prod
        Dev
        Prototype
    End Enum

    Private Const PROD_HOST As String = "portal.example"
    Private Const DEV_HOST As String = "portal-dev.example"
    Private Const PROTO_HOST As String = "portal-prototype.example"
    ''' <summary>
    ''' Resolves an environment to a host name. When the user is not on the test domain, Prod is
    ''' returned whatever is asked. For example, asking for Dev from any other domain still yields
    ''' PROD_HOST. Values outside the three named cases also fall back to Prod.
    ''' </summary>
    Public Shared ReadOnly Property Host(environment As Environment) As String
        Get
            If Not CanUseTestEnvironments Then
                Return PROD_HOST
            End If
            Select Case environment
                Case Environment.Prod
                    Return PROD_HOST
                Case Environment.Dev
                    Return DEV_HOST
                Case Environment.Prototype
                    Return PROTO_HOST
                Case Else
                    Return PROD_HOST
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Reads the saved environment setting on every access. Each URL built from it therefore
    ''' follows the current setting, and none of the per-environment hosts is cached.
    ''' </summary>
    Public Shared ReadOnly Property Host As String
        Get
            Return Host(My.Settings.PortailVALVOBEXEnvironment)
        End Get
    End Property
    ''' <summary>
    ''' Upper-cases the Windows user domain before the comparison, so the domain's letter case does
    ''' not matter. Any other domain pins Host to production.
    ''' </summary>
    Public Shared ReadOnly Property CanUseTestEnvironments As Boolean
        Get
            Return System.Environment.UserDomainName.ToUpper = "EXAMPLECORP"
        End Get
    End Property
    ''' <summary>
    ''' The JSON shape returned by both the login and the requestClient endpoints. The methods here
    ''' read only accessToken from it.
    ''' </summary>
    Private Class AuthResponse
        Public Property accessToken As String
        Public Property refreshToken As String
    End Class

    ''' <summary>
    ''' An item returned by getClients. The properties are read-only, so Json.NET fills them through
    ''' the constructor, matching the parameters id and name to the JSON fields by name.
    ''' </summary>
    Public Class Client
        Public ReadOnly Property Id As String
        Public ReadOnly Property Name As String
        Public Sub New(id As String, name As String)
            Me.Id = id
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' One entry of the getActiveMachines response. Only ID is read, and repeated IDs are removed
    ''' in GetActiveMachineIDs.
    ''' </summary>
    Public Class Machine
        Public Property ID As String
    End Class

    ''' <summary>
    ''' One shared client for every request. Its DefaultRequestHeaders.Authorization holds the
    ''' current token, and the methods check it for Nothing to decide whether a login is needed. A
    ''' header set on a single HttpRequestMessage takes precedence over it for that request only.
    ''' </summary>
    Shared ReadOnly _httpClient As New HttpClient
    ''' <summary>
    ''' The same bytes must be passed to both Protect and Unprotect. If they change, passwords saved
    ''' earlier no longer decrypt, and DecryptStringToPlain returns Nothing.
    ''' </summary>
    Shared ReadOnly _entropy As Byte() = Encoding.Unicode.GetBytes("PrisaVio")

    ''' <summary>
    ''' Runs once, before the first use of any Shared member, and hooks the settings so that a
    ''' change of credentials discards the token.
    ''' </summary>
    Shared Sub New()
        AddHandler My.Settings.PropertyChanged, Sub(sender, args)
                                                    ' Clearing the default header is enough to force a
                                                    ' new login: each of the four token-using methods
                                                    ' calls SetupToken when the header is Nothing.
                                                    If args.PropertyName = "PortailVALVOBEXUsername" OrElse args.PropertyName = "PortailVALVOBEXPassword" Then
                                                        ' Reset token
                                                        _httpClient.DefaultRequestHeaders.Authorization = Nothing
                                                    End If
                                                    ' For the fixed admin account, SetupToken swaps the
                                                    ' login token for a client-scoped one, using the
                                                    ' client ID from FTP.FTPManager. A change of
                                                    ' DataLocation therefore drops the token so that the
                                                    ' next call obtains a new one.
                                                    If My.Settings.PortailVALVOBEXUsername.ToLower = "admin@portal.example" AndAlso args.PropertyName = "DataLocation" Then
                                                        ' Reset token
                                                        _httpClient.DefaultRequestHeaders.Authorization = Nothing
                                                    End If
                                                End Sub
    End Sub

    ''' <summary>
    ''' Converts the SecureString to plain text, encodes it as UTF-16, protects it for the current
    ''' Windows user with the fixed entropy, and Base64-encodes the result for storage. Only the
    ''' same Windows user, with the same entropy, can reverse it through DecryptStringToPlain.
    ''' </summary>
    Public Shared Function EncryptString(input As System.Security.SecureString) As String
        Return Convert.ToBase64String(
            ProtectedData.Protect(
                Encoding.Unicode.GetBytes(ToInsecureString(input)),
                _entropy,
                DataProtectionScope.CurrentUser))
    End Function
    ''' <summary>
    ''' Reverses EncryptString. The Catch turns every failure into a Nothing return: bad Base64,
    ''' data protected by another user, or other entropy. Callers therefore receive a Nothing
    ''' password instead of an exception, and the following login is sent with it.
    ''' </summary>
    Public Shared Function DecryptStringToPlain(encryptedData As String) As String
        Try
            If String.IsNullOrEmpty(encryptedData) Then
                Return Nothing
            End If
            Dim decrypted = ProtectedData.Unprotect(
               Convert.FromBase64String(encryptedData),
               _entropy,
               DataProtectionScope.CurrentUser)
            Return Encoding.Unicode.GetString(decrypted)
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the characters one by one and then makes the SecureString read-only, so no code that
    ''' receives it can append to it or change it.
    ''' </summary>
    Public Shared Function ToSecureString(input As String) As SecureString
        Dim secure = New SecureString()
        For Each c In input
            secure.AppendChar(c)
        Next
        secure.MakeReadOnly()
        Return secure
    End Function
    ''' <summary>
    ''' Copies the secure content into an unmanaged BSTR and reads that into a managed string. The
    ''' Finally zeroes and frees the BSTR even when the read throws.
    ''' </summary>
    Public Shared Function ToInsecureString(input As SecureString) As String
        Dim ret As String = String.Empty
        Dim ptr = System.Runtime.InteropServices.Marshal.SecureStringToBSTR(input)
        Try
            ret = System.Runtime.InteropServices.Marshal.PtrToStringBSTR(ptr)
        Finally
            System.Runtime.InteropServices.Marshal.ZeroFreeBSTR(ptr)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Only checks that both settings are non-empty. It does not contact the portal; ValidateLogin
    ''' performs the network check.
    ''' </summary>
    Public Shared Function IsPortailVALVOBEXLoginValid() As Boolean
        Return Not String.IsNullOrEmpty(My.Settings.PortailVALVOBEXUsername) AndAlso Not String.IsNullOrEmpty(My.Settings.PortailVALVOBEXPassword)
    End Function

    ''' <summary>
    ''' Reads the username and the decrypted password from the settings on each call, so a
    ''' credential changed since the last login is picked up.
    ''' </summary>
    Public Shared Async Function SetupToken() As Task
        Await SetupToken(My.Settings.PortailVALVOBEXUsername, DecryptStringToPlain(My.Settings.PortailVALVOBEXPassword))
    End Function

    ''' <summary>
    ''' Posts the email and password as form fields to the login endpoint of the current Host and
    ''' returns only the access token. It does not touch the shared header.
    ''' </summary>
    Private Shared Async Function GetToken(username As String, password As String) As Task(Of String)
        Dim url = New Uri($"https://{Host}/api/Auth/login")

        Dim values = New Dictionary(Of String, String) From {
            {"email", username},
            {"password", password}
        }
        Dim content = New FormUrlEncodedContent(values)

        ' Declared as Object, so StatusCode and Content below are resolved by late binding at run
        ' time.
        Dim response As Object

        Try
            ' A transport failure is rewrapped with the original as its inner exception. The
            ' exception filters in GetPWD and GetActiveMachineIDs rely on that to recognise it
            ' through InnerException.
            response = Await _httpClient.PostAsync(url, content)
        Catch ex As HttpRequestException
            Throw New ApplicationException(ex.InnerException.Message, ex)
        End Try

        Dim responseContent As String
        ' A 401 means the credentials were refused. A 200 carries the token. Every other status
        ' gives the generic connection message.
        Select Case response.StatusCode
            Case System.Net.HttpStatusCode.Unauthorized
                Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEXAvecLesInformationsSpécifiésVeuillezVérifierVotreNomDUsagerEtVotreMotDePasse)

            Case System.Net.HttpStatusCode.OK
                responseContent = Await response.Content.ReadAsStringAsync()
            Case Else
                Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)

        End Select

        Return JsonConvert.DeserializeObject(Of AuthResponse)(responseContent).accessToken

    End Function
    ''' <summary>
    ''' Exchanges a general token for one scoped to the given client. The client value is appended
    ''' to the query string unchanged.
    ''' </summary>
    Private Shared Async Function GetClientSpecificToken(token As String, client As String) As Task(Of String)
        Dim url = New Uri($"https://{Host}/api/Auth/requestClient?client=" & client)

        Using request As New HttpRequestMessage(HttpMethod.Get, url)
            ' The token goes on this request only; the shared default header stays as it was until
            ' SetupToken assigns the final token.
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)

            Dim response As HttpResponseMessage = Await _httpClient.SendAsync(request)

            Select Case response.StatusCode
                Case System.Net.HttpStatusCode.Unauthorized
                    Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEXAvecLesInformationsSpécifiésVeuillezVérifierVotreNomDUsagerEtVotreMotDePasse)
                Case System.Net.HttpStatusCode.OK
                    Dim responseContent = Await response.Content.ReadAsStringAsync
                    Return JsonConvert.DeserializeObject(Of AuthResponse)(responseContent).accessToken
                Case Else
                    Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
            End Select
        End Using
    End Function
    ''' <summary>
    ''' Logs in and, for the admin account, exchanges the token for a client-scoped one. Only after
    ''' both steps succeed is the shared header replaced. If any step throws, the header keeps its
    ''' previous value, which may be Nothing after a reset.
    ''' </summary>
    Public Shared Async Function SetupToken(username As String, password As String) As Task
        Dim token As String = Await GetToken(username, password)
        If username.ToLower = "admin@portal.example" Then
            ' The admin token must be tied to a client, so the configured client ID is mandatory
            ' here. An empty value stops the login before the header is replaced.
            Dim client As String = FTP.FTPManager.GetClientID()

            If String.IsNullOrEmpty(client) Then
                Throw New ApplicationException("Vous devez spécifier le client dans la configuration.")
            End If
            token = Await GetClientSpecificToken(token, client)
        End If
        _httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
    End Function

    ''' <summary>
    ''' Returns the cloud password and caches each successful result in PortailVALVOBEXLastPWD. On 401 it
    ''' sets up a new token and retries once, and a second 401 throws.
    ''' </summary>
    Public Shared Async Function GetPWD(Optional refreshToken As Boolean = False) As Task(Of String)
        Dim url As Uri, response As HttpResponseMessage

        ' Get token first
        If _httpClient.DefaultRequestHeaders.Authorization Is Nothing OrElse refreshToken Then
            Try
                Await SetupToken()
            Catch ex As Exception When TypeOf ex Is Net.Http.HttpRequestException OrElse TypeOf ex.InnerException Is Net.Http.HttpRequestException
                ' The cached password is returned only when token setup fails with a
                ' transport error and a cached value exists.
                If Not String.IsNullOrEmpty(My.Settings.PortailVALVOBEXLastPWD) Then
                    ' Use Cached Password
                    Return My.Settings.PortailVALVOBEXLastPWD
                Else
                    Throw
                End If
            End Try
        End If

        ' This request carries no header of its own and relies on the shared token set by
        ' SetupToken.
        url = New Uri($"https://{Host}/api/Auth/getPWD")
        Using request As New HttpRequestMessage(HttpMethod.Get, url)
            response = Await _httpClient.SendAsync(request)

            Select Case response.StatusCode
                Case System.Net.HttpStatusCode.Forbidden
                    Dim responseContent = Await response.Content.ReadAsStringAsync()
                    ' The body is compared exactly, including its JSON quotes. A 403 with exactly
                    ' that body maps to the inactive-account message; any other 403 body maps to
                    ' the missing-rights message.
                    If responseContent = """Compte désactivé""" Then
                        Throw New ApplicationException(My.Resources.Resources.VotreCompteEstInactifSurLePortailVALVOBEX)
                    Else
                        Throw New ApplicationException(My.Resources.Resources.VotreCompteNeDisposePasDesDroitsNécessairesPourSeConnecterAuCloud)
                    End If

                Case System.Net.HttpStatusCode.OK
                    Dim responseContent = Await response.Content.ReadAsStringAsync()
                    ' Saving each successful result provides the fallback that the transport-error
                    ' branch above returns.
                    My.Settings.PortailVALVOBEXLastPWD = responseContent
                    Return responseContent

                Case System.Net.HttpStatusCode.Unauthorized
                    If refreshToken Then
                        Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
                    Else
                        ' The recursive call passes True, which makes it run SetupToken again at
                        ' its start, so this path logs in twice before the retry.
                        Await SetupToken()
                        Return Await GetPWD(True)
                    End If

                Case Else
                    Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
            End Select
        End Using
    End Function
    ''' <summary>
    ''' Both tokens come from the host set in the settings. Only the getPWD request goes to
    ''' environmentOverride when one is given. Neither the shared header nor PortailVALVOBEXLastPWD is
    ''' changed.
    ''' </summary>
    Public Shared Async Function GetClientPWD(clientID As String, Optional environmentOverride As Environment? = Nothing) As Task(Of String)

        ' Logs in with the stored credentials and then requests a token for the given client. Both
        ' calls go to the settings-based Host.
        Dim token As String = Await GetToken(My.Settings.PortailVALVOBEXUsername, DecryptStringToPlain(My.Settings.PortailVALVOBEXPassword))
        token = Await GetClientSpecificToken(token, clientID)

        Dim HostUsed As String
        ' Host(environmentOverride) still applies CanUseTestEnvironments. For example, an override
        ' of Dev from a domain other than the test one resolves to the production host.
        If environmentOverride.HasValue Then
            HostUsed = Host(environmentOverride)
        Else
            HostUsed = Host
        End If

        Dim url = New Uri($"https://{HostUsed}/api/Auth/getPWD")

        Using request As New HttpRequestMessage(HttpMethod.Get, url)
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)

            Dim response As HttpResponseMessage = Await _httpClient.SendAsync(request)

            Select Case response.StatusCode
                Case System.Net.HttpStatusCode.Forbidden
                    Dim responseContent = Await response.Content.ReadAsStringAsync()
                    If responseContent = """Compte désactivé""" Then
                        Throw New ApplicationException(My.Resources.Resources.VotreCompteEstInactifSurLePortailVALVOBEX)
                    Else
                        Throw New ApplicationException(My.Resources.Resources.VotreCompteNeDisposePasDesDroitsNécessairesPourSeConnecterAuCloud)
                    End If

                Case System.Net.HttpStatusCode.OK
                    ' The result is returned without being written to PortailVALVOBEXLastPWD,
                    ' unlike GetPWD.
                    Return Await response.Content.ReadAsStringAsync()

                ' Both tokens were obtained moments earlier in this call, so a 401 is not retried.
                Case System.Net.HttpStatusCode.Unauthorized
                    Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)

                Case Else
                    Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
            End Select
        End Using
    End Function

    ''' <summary>
    ''' The request body for the insert endpoint. Json.NET serializes its public properties under
    ''' the property names.
    ''' </summary>
    Private Class InsertValvobexLogEventsRequest
        Public ReadOnly Property GsflogEventValues As List(Of Dictionary(Of String, Object))
        Public ReadOnly Property StartTimeStamp As Date
        Public ReadOnly Property EndTimeStamp As Date

        Public Sub New(gsflogEventValues As List(Of Dictionary(Of String, Object)), startTimeStamp As Date, endTimeStamp As Date)
            Me.GsflogEventValues = gsflogEventValues
            Me.StartTimeStamp = startTimeStamp
            Me.EndTimeStamp = endTimeStamp
        End Sub
    End Class

    ''' <summary>
    ''' Checks a username and password against the host of the given environment without storing a
    ''' token. For accounts other than the fixed admin account, it also confirms that getPWD answers
    ''' 200. The method returns normally on success and throws ApplicationException with a
    ''' user-facing message otherwise.
    ''' </summary>
    Public Shared Async Function ValidateLogin(username As String, password As String, environment As Environment) As Task
        Dim url As Uri, response As HttpResponseMessage, token As String

        ' The host comes from the environment argument, not from the saved setting, so credentials
        ' can be tested against another environment before they are saved.
        url = New Uri($"https://{PortailVALVOBEXManager.Host(environment)}/api/Auth/login")

        Dim values = New Dictionary(Of String, String) From {
            {"email", username},
            {"password", password}
        }
        Dim content = New FormUrlEncodedContent(values)

        ' An ApplicationException is rethrown as is. Any other failure of the post is reported
        ' with the generic connection message.
        Try
            response = Await _httpClient.PostAsync(url, content)
        Catch ex As ApplicationException
            Throw
        Catch
            Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
        End Try

        Dim responseContent As String
        Select Case response.StatusCode
            Case System.Net.HttpStatusCode.Unauthorized
                Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEXAvecLesInformationsSpécifiésVeuillezVérifierVotreNomDUsagerEtVotreMotDePasse)
            Case System.Net.HttpStatusCode.OK
                responseContent = Await response.Content.ReadAsStringAsync()
            Case Else
                Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
        End Select

        token = JsonConvert.DeserializeObject(Of AuthResponse)(responseContent).accessToken

        ' The admin account is only checked at login, because its password request would need a
        ' client-scoped token.
        If username.ToLower <> "admin@portal.example" Then

            url = New Uri($"https://{Host(environment)}/api/Auth/getPWD")
            Using request As New HttpRequestMessage(HttpMethod.Get, url)
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)
                response = Await _httpClient.SendAsync(request)

                Select Case response.StatusCode
                    Case System.Net.HttpStatusCode.Forbidden
                        responseContent = Await response.Content.ReadAsStringAsync()
                        If responseContent = """Compte désactivé""" Then
                            Throw New ApplicationException(My.Resources.Resources.VotreCompteEstInactifSurLePortailVALVOBEX)
                        Else
                            Throw New ApplicationException(My.Resources.Resources.VotreCompteNeDisposePasDesDroitsNécessairesPourSeConnecterAuCloud)
                        End If

                    ' An empty case is the success path: the method simply completes.
                    Case System.Net.HttpStatusCode.OK
                        ' Success, both username/password and PWD are correct
                    Case Else
                        Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
                End Select
            End Using
        End If
    End Function

    ''' <summary>
    ''' Uses the stored credentials with a host name given by the caller. The host is not resolved
    ''' through Environment, so CanUseTestEnvironments does not apply.
    ''' </summary>
    Public Shared Async Function GetClients(host As String) As Task(Of List(Of Client))
        Return Await GetClients(My.Settings.PortailVALVOBEXUsername, DecryptStringToPlain(My.Settings.PortailVALVOBEXPassword), host)
    End Function
    ''' <summary>
    ''' Logs in and fetches the client list against the same explicit host, using a token local to
    ''' this call; the shared header is untouched. The outer Try passes ApplicationException through
    ''' and turns any other failure, including JSON errors, into the generic message.
    ''' </summary>
    Private Shared Async Function GetClients(username As String, password As String, host As String) As Task(Of List(Of Client))
        Dim url As Uri, response As HttpResponseMessage, token As String

        Try
            url = New Uri($"https://{host}/api/Auth/login")

            Dim values = New Dictionary(Of String, String) From {
                {"email", username},
                {"password", password}
            }
            Dim content = New FormUrlEncodedContent(values)

            response = Await _httpClient.PostAsync(url, content)

            Dim responseContent As String
            Select Case response.StatusCode
                Case System.Net.HttpStatusCode.Unauthorized
                    Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEXAvecLesInformationsSpécifiésVeuillezVérifierVotreNomDUsagerEtVotreMotDePasse)
                Case System.Net.HttpStatusCode.OK
                    responseContent = Await response.Content.ReadAsStringAsync()
                Case Else
                    Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
            End Select

            ' The login endpoint is called directly here, instead of through GetToken, because
            ' GetToken always targets the settings-based Host.
            token = JsonConvert.DeserializeObject(Of AuthResponse)(responseContent).accessToken

            url = New Uri($"https://{host}/api/Clients/getClients")
            Using request As New HttpRequestMessage(HttpMethod.Get, url)

                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)

                response = Await _httpClient.SendAsync(request)

                Select Case response.StatusCode
                    Case System.Net.HttpStatusCode.Forbidden
                        responseContent = Await response.Content.ReadAsStringAsync()
                        If responseContent = """Compte désactivé""" Then
                            Throw New ApplicationException(My.Resources.Resources.VotreCompteEstInactifSurLePortailVALVOBEX)
                        Else
                            Throw New ApplicationException(My.Resources.Resources.VotreCompteNeDisposePasDesDroitsNécessairesPourSeConnecterAuCloud)
                        End If

                    Case System.Net.HttpStatusCode.OK
                        responseContent = Await response.Content.ReadAsStringAsync()
                        ' Each JSON object becomes a Client through its constructor, as described
                        ' on the Client class.
                        Return JsonConvert.DeserializeObject(Of List(Of Client))(responseContent)

                    Case Else
                        Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
                End Select
            End Using
        Catch ex As ApplicationException
            Throw
        Catch
            Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
        End Try
    End Function
    ''' <summary>
    ''' Returns the distinct IDs of the active machines and caches them in the settings. The retry
    ''' call passes True as refreshToken, which forces a new login at the start of that call.
    ''' </summary>
    Public Shared Async Function GetActiveMachineIDs(Optional refreshToken As Object = False) As Task(Of List(Of String))
        Dim url As Uri, response As HttpResponseMessage

        ' Get token first
        If _httpClient.DefaultRequestHeaders.Authorization Is Nothing OrElse refreshToken Then
            Try
                Await SetupToken()
            Catch ex As Exception When TypeOf ex Is Net.Http.HttpRequestException OrElse TypeOf ex.InnerException Is Net.Http.HttpRequestException
                ' Falls back to the cached IDs only when token setup fails with a
                ' transport error and the cache holds at least one string.
                If My.Settings.PortailVALVOBEXLastMachineIDs IsNot Nothing AndAlso My.Settings.PortailVALVOBEXLastMachineIDs.OfType(Of String).Any Then
                    ' Use Cached Data
                    Return My.Settings.PortailVALVOBEXLastMachineIDs.OfType(Of String).ToList()
                Else
                    Throw
                End If
            End Try
        End If

        ' Sent with the shared default header, like GetPWD.
        url = New Uri($"https://{Host}/api/Machines/getActiveMachines")
        Using request As New HttpRequestMessage(HttpMethod.Get, url)
            response = Await _httpClient.SendAsync(request)

            Select Case response.StatusCode
                Case System.Net.HttpStatusCode.Forbidden
                    Dim responseContent = Await response.Content.ReadAsStringAsync()
                    If responseContent = """Compte désactivé""" Then
                        Throw New ApplicationException(My.Resources.Resources.VotreCompteEstInactifSurLePortailVALVOBEX)
                    Else
                        Throw New ApplicationException(My.Resources.Resources.VotreCompteNeDisposePasDesDroitsNécessairesPourSeConnecterAuCloud)
                    End If

                Case System.Net.HttpStatusCode.OK
                    Dim responseContent = Await response.Content.ReadAsStringAsync()

                    Dim machines As List(Of Machine) = JsonConvert.DeserializeObject(Of List(Of Machine))(responseContent)


                    ' Distinct keeps the first occurrence of each ID, in order. For example, A, B,
                    ' A gives A, B.
                    Dim uniqueMachineIDs As List(Of String) = machines.Select(Function(m) m.ID).Distinct.ToList()

                    ' The settings value is a StringCollection, so the list is copied into one.
                    ' The fallback branch above reads it back through OfType(Of String).
                    Dim strCollection As New System.Collections.Specialized.StringCollection()
                    strCollection.AddRange(uniqueMachineIDs.ToArray())
                    My.Settings.PortailVALVOBEXLastMachineIDs = strCollection
                    Return uniqueMachineIDs

                Case System.Net.HttpStatusCode.Unauthorized
                    If Not refreshToken Then
                        Await SetupToken()
                        Return Await GetActiveMachineIDs(True)
                    Else
                        Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
                    End If

                ' A 404 returns Nothing rather than an empty list, and the cache is left
                ' unchanged.
                Case System.Net.HttpStatusCode.NotFound
                    Return Nothing

                Case Else
                    Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
            End Select
        End Using
    End Function

    ''' <summary>
    ''' Turns the events and adjustments into rows of key/value pairs, adds the UTC bounds of the
    ''' covered days, and posts them as JSON. Token setup here has no cached fallback, so its errors
    ''' reach the caller.
    ''' </summary>
    Public Shared Async Function ExportValvobexLogEvents(gsflogEvents As List(Of ValvobexLogEvent), gsflogEventAdjustments As List(Of ValvobexLogEventAdjustment), dbWeek As DbWeek, dbMachine As DbMachine, startTimeStamp As Date, endTimeStamp As Date, timeZone As TimeZoneInfo, Optional refreshToken As Boolean = False) As Task
        Dim url As Uri, response As HttpResponseMessage

        If _httpClient.DefaultRequestHeaders.Authorization Is Nothing OrElse refreshToken Then
            Await SetupToken()
        End If


        Dim values As List(Of Dictionary(Of String, Object)) = gsflogEvents.Select(Function(gsflogEvent)
                                                                                       ' Converts to UTC before the date is taken, so the
                                                                                       ' "date" field is the UTC calendar day. For example,
                                                                                       ' 22:00 local time at UTC-5 becomes 03:00 UTC, and
                                                                                       ' the date is the following day.
                                                                                       Dim ts As Date = gsflogEvent.TimeStamp.ToUniversalTime
                                                                                       Dim paid
                                                                                       ' IsApproved is a three-state value: Nothing maps to
                                                                                       ' Undefined, True to Paid, and False to Unpaid.
                                                                                       If gsflogEvent.IsApproved Is Nothing Then
                                                                                           paid = ValvobexLogEventViewModel.ApprobationValues.Undefined
                                                                                       ElseIf gsflogEvent.IsApproved Then
                                                                                           paid = ValvobexLogEventViewModel.ApprobationValues.Paid
                                                                                       ElseIf Not gsflogEvent.IsApproved Then
                                                                                           paid = ValvobexLogEventViewModel.ApprobationValues.Unpaid
                                                                                       End If

                                                                                       ' The keys are the field names sent to the server.
                                                                                       ' Week approval and machine details are repeated on
                                                                                       ' every row. dbMachine may be Nothing, which leaves
                                                                                       ' contractor, supervisor and machine type empty,
                                                                                       ' while dbWeek is read directly.
                                                                                       Dim result = New Dictionary(Of String, Object) From {
                                                                                           {"machine_id", gsflogEvent.MachineID},
                                                                                           {"machine_name", gsflogEvent.MachineName},
                                                                                           {"timeStamp", ts},
                                                                                           {"date", ts.Date},
                                                                                           {"type", gsflogEvent.EventType},
                                                                                           {"comment", gsflogEvent.Comment},
                                                                                           {"interval_as_decimal_hours", gsflogEvent.EventIntervalAsDecimalHours},
                                                                                           {"paid", paid},
                                                                                           {"worksite", gsflogEvent.Worksite},
                                                                                           {"operator", gsflogEvent.Operator},
                                                                                           {"client", gsflogEvent.Client},
                                                                                           {"verification", dbWeek.Approbation.ToString},
                                                                                           {"verified_by", dbWeek.ApprovedBy},
                                                                                           {"contractor", dbMachine?.Contractor?.Name},
                                                                                           {"supervisor", dbMachine?.Supervisor?.Name},
                                                                                           {"machine_type", dbMachine?.Type}
                                                                                       }
                                                                                       Return result
                                                                                   End Function).ToList

        ' Adjustment rows always carry Paid, and their "date" holds the full UTC timestamp rather
        ' than only its day part, unlike event rows.
        values.AddRange(gsflogEventAdjustments.Select(Function(valvobexLogEventAdjustment)
                                                          Dim ts As Date = valvobexLogEventAdjustment.Date.ToUniversalTime

                                                          Dim result = New Dictionary(Of String, Object) From {
                                                              {"machine_id", valvobexLogEventAdjustment.MachineID},
                                                              {"machine_name", valvobexLogEventAdjustment.MachineName},
                                                              {"timeStamp", ts},
                                                              {"date", ts},
                                                              {"type", valvobexLogEventAdjustment.EventType},
                                                              {"comment", valvobexLogEventAdjustment.Comment},
                                                              {"interval_as_decimal_hours", valvobexLogEventAdjustment.EventIntervalAsDecimalHours},
                                                              {"paid", ValvobexLogEventViewModel.ApprobationValues.Paid},
                                                              {"worksite", valvobexLogEventAdjustment.Worksite},
                                                              {"operator", valvobexLogEventAdjustment.Operator},
                                                              {"client", valvobexLogEventAdjustment.Client},
                                                              {"verification", dbWeek.Approbation.ToString},
                                                              {"verified_by", dbWeek.ApprovedBy},
                                                              {"contractor", dbMachine?.Contractor?.Name},
                                                              {"supervisor", dbMachine?.Supervisor?.Name},
                                                              {"machine_type", dbMachine?.Type}
                                                          }
                                                          Return result
                                                      End Function))

        ' The start is midnight of the first day and the end is 23:59:59 of the last day, both in
        ' timeZone and then converted to UTC. For example, at UTC-5 the start becomes 05:00 UTC of
        ' the same day and the end becomes 04:59:59 UTC of the next day.
        Dim startUTC As Date = TimeZoneInfo.ConvertTimeToUtc(startTimeStamp.Date, timeZone)
        Dim endUTC As Date = TimeZoneInfo.ConvertTimeToUtc(endTimeStamp.Date.AddDays(1).AddSeconds(-1), timeZone)

        url = New Uri($"https://{Host}/api/Dashboard/ValvobexLogEvents/insert")
        Using request As New HttpRequestMessage(HttpMethod.Post, url)

            ' Create the JSON content to be sent in the request body
            Dim valvobexLogEventsRequest As New InsertValvobexLogEventsRequest(values, startUTC, endUTC)
            Dim content As New StringContent(JsonConvert.SerializeObject(valvobexLogEventsRequest), Encoding.UTF8, "application/json")

            ' Set the content to the request
            request.Content = content

            ' Only HttpRequestException is caught. The ApplicationExceptions thrown for the status
            ' codes below pass straight to the caller.
            Try
                response = Await _httpClient.SendAsync(request)

                Select Case response.StatusCode
                    Case System.Net.HttpStatusCode.Forbidden
                        Dim responseContent = Await response.Content.ReadAsStringAsync()
                        If responseContent = """Compte désactivé""" Then
                            Throw New ApplicationException(My.Resources.Resources.VotreCompteEstInactifSurLePortailVALVOBEX)
                        Else
                            Throw New ApplicationException(My.Resources.Resources.VotreCompteNeDisposePasDesDroitsNécessairesPourSeConnecterAuCloud)
                        End If

                    ' An empty case is the success path: nothing more is done.
                    Case System.Net.HttpStatusCode.OK

                    Case System.Net.HttpStatusCode.Unauthorized
                        If Not refreshToken Then
                            Await SetupToken()
                            ' The retry passes True, so a second 401 throws. Any
                            ' status not listed here also throws.
                            Await ExportValvobexLogEvents(gsflogEvents, gsflogEventAdjustments, dbWeek, dbMachine, startTimeStamp, endTimeStamp, timeZone, True)
                        Else
                            Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
                        End If

                    ' The body is read, but only the generic operation-error message is reported.
                    Case System.Net.HttpStatusCode.InternalServerError
                        Dim responseContent = Await response.Content.ReadAsStringAsync
                        Throw New ApplicationException(My.Resources.Resources.ErrorDuringOperation)

                    Case Else
                        Throw New ApplicationException(My.Resources.Resources.ErrorDuringOperation)
                End Select
            Catch ex As Net.Http.HttpRequestException
                ' Keeps only the inner exception's message; the original exception is not
                ' attached.
                Throw New ApplicationException(ex.InnerException.Message)
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Pushes two week settings to the portal as query parameters on a POST with no body, logging
    ''' in first when no token is held.
    ''' </summary>
    Public Shared Async Function SetWorkEventSettings(Optional refreshToken As Boolean = False) As Task
        Dim url As Uri, response As HttpResponseMessage


        If _httpClient.DefaultRequestHeaders.Authorization Is Nothing OrElse refreshToken Then
            Await SetupToken()
        End If

        ' Set values
        Dim values As New Dictionary(Of String, String) From {
            {"firstDayOfWeek", My.Settings.FirstDayOfWeek},
            {"weekOffset", -My.Settings.WeekNumberAjustment}
        }

        ' Builds the query by joining key=value pairs with '&'. For example, a week adjustment of
        ' 2 produces "...setSettings?firstDayOfWeek=<value>&weekOffset=-2".
        url = New Uri($"https://{Host}/api/Dashboard/ValvobexLogEvents/setSettings" & "?" & String.Join("&", values.Select(Function(v) v.Key & "=" & v.Value)))
        Using request As New HttpRequestMessage(HttpMethod.Post, url)

            Try
                response = Await _httpClient.SendAsync(request)

                Select Case response.StatusCode
                    Case System.Net.HttpStatusCode.Forbidden
                        Dim responseContent = Await response.Content.ReadAsStringAsync()
                        If responseContent = """Compte désactivé""" Then
                            Throw New ApplicationException(My.Resources.Resources.VotreCompteEstInactifSurLePortailVALVOBEX)
                        Else
                            Throw New ApplicationException(My.Resources.Resources.VotreCompteNeDisposePasDesDroitsNécessairesPourSeConnecterAuCloud)
                        End If

                    ' An empty case is the success path: the method completes.
                    Case System.Net.HttpStatusCode.OK

                    Case System.Net.HttpStatusCode.Unauthorized
                        ' The retry passes True, so a second 401 throws. Other
                        ' unlisted statuses also throw.
                        If Not refreshToken Then
                            Await SetupToken()
                            Await SetWorkEventSettings(True)
                        Else
                            Throw New ApplicationException(My.Resources.Resources.ImpossibleDeSeConnecterAuPortailVALVOBEX)
                        End If

                    ' The body is read, but only the generic operation-error message is reported.
                    Case System.Net.HttpStatusCode.InternalServerError
                        Dim responseContent = Await response.Content.ReadAsStringAsync
                        Throw New ApplicationException(My.Resources.Resources.ErrorDuringOperation)

                    Case Else
                        Throw New ApplicationException(My.Resources.Resources.ErrorDuringOperation)
                End Select
            Catch ex As Net.Http.HttpRequestException
                ' Keeps only the inner exception's message. ApplicationExceptions thrown by the
                ' cases above are not caught here.
                Throw New ApplicationException(ex.InnerException.Message)
            End Try
        End Using
    End Function

End Class
