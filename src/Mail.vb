' Sends one plain-text email, optionally with one file attached, through Microsoft Graph as the
' signed-in user, and exposes this as a COM class. SendMail gets a token from
' GetGraphTokenInternal, which blocks on GetAccessTokenAsync. That method tries a silent token for
' the first cached account or the Windows account, and falls back to an interactive broker prompt.
' The JSON body is built with single quotes, which are turned into double quotes just before
' posting. _logBuilder collects progress and MSAL log lines, and _forcePrompt links Logout to the
' next token request.
Imports System.Threading.Tasks.Task
Imports System.Net.Http
Imports System.Text
Imports System.IO
Imports Microsoft.Identity.Client
Imports Microsoft.Identity.Client.Broker
Imports System.Runtime.InteropServices

<ComVisible(True)>
<Guid("146bf812-707e-4870-bc82-172413d0cf5e")>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("ExQL.Mail")>
Public Class Mail
Implements IMail

    ' Geeft het huidige actieve window-handle terug
    Private Declare Function GetForegroundWindow Lib "user32.dll" () As IntPtr

    ''' <summary>
    ''' Identifies the app registration to MSAL each time CreatePublicClient builds a client.
    ''' </summary>
    Private Shared ReadOnly ClientId As String = "YOUR-CLIENT-ID"
    ''' <summary>
    ''' The "common" authority accepts both work or school accounts and personal Microsoft accounts.
    ''' </summary>
    Private Shared ReadOnly TenantId As String = "common"
    ''' <summary>
    ''' Used for both the silent and the interactive requests; Graph's /me/sendMail needs Mail.Send.
    ''' </summary>
    Private Shared ReadOnly Scopes As String() = {"User.Read", "Mail.Send"}

    ''' <summary>
    ''' Cleared at the start of SendMail and Logout, so LastLog shows only the latest such call plus
    ''' any MSAL lines logged since.
    ''' </summary>
    Private _logBuilder As New Text.StringBuilder()
    Public ReadOnly Property LastLog As String Implements IMail.LastLog
        Get
            Return _logBuilder.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Set after each token acquisition, can become Nothing if no result carries a username, and is
    ''' reset to "" by Logout.
    ''' </summary>
    Private _lastUserEmail As String = ""
    Public ReadOnly Property LastUserEmail As String Implements IMail.LastUserEmail
        Get
            Return _lastUserEmail
        End Get
    End Property

    Shared Sub New()
        ' Dependent DLLs are looked for next to this assembly, because the host process probes
        ' only its own folder. The handler is added once for the process, not once for each Mail.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssemblies
    End Sub

    ''' <summary>
    ''' Returns True only on a success status; every failure is raised as a COMException instead, so
    ''' callers never see False.
    ''' </summary>
    Public Function SendMail(recipient As String, subject As String, body As String, attachmentPath As String, saveToSentItems As Boolean) As Boolean Implements IMail.SendMail
        _logBuilder.Clear()
        _logBuilder.AppendLine($"--- SendMail gestart: {DateTime.Now} ---")

        Try
            ' The token is fetched before the attachment is read, so a sign-in failure or cancel
            ' ends the call without touching the file.
            Dim token = GetGraphTokenInternal()
            Dim json = New StringBuilder()

            ' JSON opbouw
            json.AppendLine("{")
            json.AppendLine("  'message': {")
            json.AppendLine($"    'subject': '{JsonEscape(subject)}'")
            json.AppendLine("    , 'body': {")
            json.AppendLine("      'contentType': 'Text'")
            json.AppendLine($"      , 'content': '{JsonEscape(body)}'")
            json.AppendLine("    }")
            json.AppendLine("    , 'toRecipients': [")
            json.AppendLine("      {")
            json.AppendLine("        'emailAddress': {")
            json.AppendLine($"          'address': '{JsonEscape(recipient)}'")
            json.AppendLine("        }")
            json.AppendLine("      }")
            json.AppendLine("    ]")

            ' A null or empty path leaves out the whole attachments array.
            If Not String.IsNullOrEmpty(attachmentPath) Then
                Dim fileName As String = IO.Path.GetFileName(attachmentPath)
                Dim bytes As Byte()
                ' FileShare.ReadWrite lets the file be read even while another process has it open
                ' for writing.
                Using fs As New IO.FileStream(attachmentPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    ' ReDim to Length - 1 gives exactly Length bytes; an empty file gives a
                    ' zero-length array and empty Base64 content.
                    ReDim bytes(fs.Length - 1)
                    fs.Read(bytes, 0, CInt(fs.Length))
                End Using
                json.AppendLine("    , 'attachments': [")
                json.AppendLine("      {")
                json.AppendLine("        '@odata.type': '#microsoft.graph.fileAttachment'")
                json.AppendLine($"        , 'name': '{JsonEscape(fileName)}'")
                ' Base64 output contains no quotes, backslashes or control characters, so it is
                ' added without JsonEscape.
                json.AppendLine("        , 'contentBytes': '" & Convert.ToBase64String(bytes) & "'")
                json.AppendLine("      }")
                json.AppendLine("    ]")

            End If
            json.AppendLine("  }")
            ' Boolean.ToString gives "True" or "False"; lowering it yields the JSON literals true
            ' and false.
            json.AppendLine("  , 'saveToSentItems': " & saveToSentItems.ToString().ToLower())
            json.AppendLine("}")


            Using http As New HttpClient()
                http.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", token)
                Dim content = New StringContent(json.ToString().Replace("'", """"), Text.Encoding.UTF8, "application/json")

                ' Blocking on Task.Run keeps the COM caller synchronous without awaiting on the
                ' caller's own thread context.
                Dim response = Run(Function() http.PostAsync("https://graph.microsoft.com/v1.0/me/sendMail", content)).GetAwaiter.GetResult

                If response.IsSuccessStatusCode Then Return True

                Dim err = Run(Function() response.Content.ReadAsStringAsync()).GetAwaiter.GetResult
                ' Thrown inside the Try so the catch below logs it and rewraps it as a
                ' COMException.
                Throw New Exception($"Graph API Error: {response.StatusCode} - {err}")
            End Using

        Catch ex As Exception
            ' Only one level of InnerException is unwrapped.
            Dim rootMsg = If(ex.InnerException, ex).Message ' Pakt de onderliggende oorzaak (vaak de MSAL 'ErrorCode')
            _logBuilder.AppendLine($"[SENDMAIL ERROR] {rootMsg}")
            ' The message is also left in LastLog, so it can still be read after the COM error is
            ' handled.
            Throw New COMException("SendMail Error: " & rootMsg, -2147220991)
        End Try

    End Function

    Private Function GetGraphTokenInternal() As String
        ' This assignment is process-wide and replaces any protocols set earlier, affecting every
        ' later connection in the host.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Try
            Dim token = Run(Function() GetAccessTokenAsync()).GetAwaiter.GetResult
            If String.IsNullOrEmpty(token) Then
                Throw New Exception("Geen Access Token.")
            End If
            Return token
        Catch ex As Exception
            ' Rethrows the inner exception when there is one, otherwise the caught exception.
            Throw If(ex.InnerException, ex)
        End Try
    End Function

    ''' <summary>
    ''' A new client is built for every token, account-list and logout call, with the Windows broker
    ''' enabled and MSAL logging at Info routed to MsalLogger.
    ''' </summary>
    Private Function CreatePublicClient() As IPublicClientApplication
        Dim options = New BrokerOptions(BrokerOptions.OperatingSystems.Windows)
        Return PublicClientApplicationBuilder.Create(ClientId) _
            .WithAuthority(AzureCloudInstance.AzurePublic, TenantId, True) _
            .WithDefaultRedirectUri() _
            .WithBroker(options) _
            .WithLogging(AddressOf MsalLogger, LogLevel.Info, False) _
            .Build()
    End Function

    ''' <summary>
    ''' Null or empty input gives "". Example: a"b/c with a tab becomes a\"b\/c\t.
    ''' </summary>
    Private Function JsonEscape(input As String) As String
        If String.IsNullOrEmpty(input) Then Return ""
        Dim sb As New StringBuilder(input.Length + 10)
        For Each c As Char In input
            Select Case c
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case "/"c : sb.Append("\/")
                ' A raw apostrophe would be turned into a double quote by SendMail's swap and end
                ' the JSON string early, so it is written as a Unicode escape.
                Case "'"c : sb.Append("\u0027")
                Case ControlChars.Back : sb.Append("\b")
                Case ControlChars.FormFeed : sb.Append("\f")
                Case ControlChars.Lf : sb.Append("\n")
                Case ControlChars.Cr : sb.Append("\r")
                Case ControlChars.Tab : sb.Append("\t")
                Case Else
                    If Char.IsControl(c) Then
                        sb.Append("\u" & Convert.ToUInt16(c).ToString("X4"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' containsPii is ignored; the builder turns PII logging off.
    ''' </summary>
    Private Sub MsalLogger(level As LogLevel, message As String, containsPii As Boolean)
        _logBuilder.AppendLine($"[{level}] {message}")
    End Sub

    ''' <summary>
    ''' Runs for every assembly load the runtime cannot satisfy, in any code in the process. It
    ''' returns Nothing when the matching DLL is not next to this assembly, and swallows its own
    ''' errors.
    ''' </summary>
    Private Shared Function ResolveAssemblies(sender As Object, args As ResolveEventArgs) As Reflection.Assembly
        Try
            ' Haal de naam op van de gevraagde assembly (bijv. "System.Text.Json")
            Dim assemblyName As New Reflection.AssemblyName(args.Name)
            ' AssemblyName.Name drops the version, culture and key token, leaving only the simple
            ' name for the file lookup.
            Dim fileName = assemblyName.Name & ".dll"

            ' Bepaal het pad naar de bin-map waar ExQL.dll staat
            Dim dllPath = System.IO.Path.Combine(
            System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location),
            fileName)

            If System.IO.File.Exists(dllPath) Then
                Return Reflection.Assembly.LoadFrom(dllPath)
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Errors are returned as text instead of thrown, so reading this property from COM does not
    ''' raise.
    ''' </summary>
    Public ReadOnly Property AvailableAccounts As String Implements IMail.AvailableAccounts
        Get
            Try
                Dim accounts = Run(Function() CreatePublicClient().GetAccountsAsync()).GetAwaiter.GetResult
                Dim sb As New Text.StringBuilder()
                sb.AppendLine("--- Beschikbare Accounts in Windows/App Cache ---")

                Dim i As Integer = 0
                For Each account In accounts
                    i += 1
                    sb.AppendLine($"{i}. Gebruikersnaam: {account.Username}")
                    sb.AppendLine($"   Omgeving: {account.Environment}")
                    sb.AppendLine($"   Account ID: {account.HomeAccountId.Identifier}")
                    sb.AppendLine()
                Next

                ' i counts the listed accounts, so zero means the enumeration was empty.
                If i = 0 Then
                    sb.AppendLine("Geen accounts gevonden in de lokale cache.")
                    sb.AppendLine("Windows is momenteel ingelogd via het systeemaccount.")
                End If

                Return sb.ToString()
            Catch ex As Exception
                Return $"Fout bij ophalen accounts: {ex.Message}"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Without _forcePrompt, it gets a silent token for the first cached account, or for the
    ''' Windows account when none is cached. With _forcePrompt set, or on MsalUiRequiredException,
    ''' it goes straight to the interactive prompt.
    ''' </summary>
    Private Async Function GetAccessTokenAsync() As Task(Of String)
        ' De WAM Broker kan soms 'hangen' in COM-omgevingen zonder ShowError-handling.
        ' Deze methode onderscheppt dit en dwingt een veilige aanroep af.

        Dim publicClient = CreatePublicClient()
        Dim authResult As AuthenticationResult = Nothing
        Dim needsInteraction As Boolean = False

        Try
            ' 1. ZOEK STRATEGIE: Eerst kijken of er überhaupt een account in MSAL cache zit.
            Dim accounts = Await publicClient.GetAccountsAsync()
            ' Only the first account is used, even when several are cached.
            Dim firstAccount = accounts.FirstOrDefault()

            If Not _forcePrompt AndAlso firstAccount IsNot Nothing Then
                _logBuilder.AppendLine("GetAccessTokenAsync:firstAccount")
                ' Want minstens 1 account is voorhanden (MSAL of Broker level)
                authResult = Await publicClient.AcquireTokenSilent(Scopes, firstAccount).ExecuteAsync()
            ElseIf Not _forcePrompt Then
                _logBuilder.AppendLine("GetAccessTokenAsync:OperatingSystemAccount")
                ' 2. WAM (OS) BROKER STRATEGIE
                ' Als we GEEN account in MSAL cache hebben, is de kans reëel dat we al op 
                ' machineniveau zijn ingelogd in Windows. Roep daarom ALLEEN DE OS ACCOUNT aan.
                authResult = Await publicClient.AcquireTokenSilent(Scopes, _
                                PublicClientApplication.OperatingSystemAccount).ExecuteAsync()
            Else
                needsInteraction = True
            End If

        Catch ex As MsalUiRequiredException
            ' Any other exception propagates to GetGraphTokenInternal, and no interactive attempt
            ' is made.
            needsInteraction = True
        End Try

        ' 3. INTERACTIEVE INLOG
        ' Voer nu de interactieve flow uit.
        If needsInteraction Then
            ' The current foreground window becomes the prompt's parent, so the prompt attaches to
            ' whichever window is active.
            _logBuilder.AppendLine("GetAccessTokenAsync:needsInteraction")
            ' De Broker moet via WithParentActivityOrWindow UI tonen. Voor DLL/COM
            ' gebruiken we de actieve vensterhandle (GetForegroundWindow)
            Dim acquireTokenInteractive = publicClient.AcquireTokenInteractive(Scopes) _
                                            .WithParentActivityOrWindow(GetForegroundWindow())

            ' The account picker is forced only after Logout, so the user can switch accounts.
            If _forcePrompt Then
                _logBuilder.AppendLine("GetAccessTokenAsync:WithPrompt")
                acquireTokenInteractive = acquireTokenInteractive.WithPrompt(Prompt.SelectAccount)
            End If
            authResult = Await acquireTokenInteractive.ExecuteAsync()
            ' Reset only after an interactive success; if the user cancels, ExecuteAsync throws
            ' and the next call prompts again.
            _forcePrompt = False
        End If

        ' ?. keeps a missing result from throwing here; GetGraphTokenInternal turns a null token
        ' into its own error.
        _lastUserEmail = authResult?.Account?.Username
        Return authResult?.AccessToken
    End Function

    ''' <summary>
    ''' Failures are logged to LastLog, not raised to the COM caller.
    ''' </summary>
    Public Sub Logout() Implements IMail.Logout
        _logBuilder.Clear()
        Try
            Run(Async Function()
                    Dim publicClient = CreatePublicClient()
                    Dim accounts = Await publicClient.GetAccountsAsync()
                    For Each a In accounts
                        Await publicClient.RemoveAsync(a)
                    Next

                    _lastUserEmail = ""
                    ' Set only after every account is removed, so a failed removal leaves the
                    ' earlier prompt behaviour in place.
                    _forcePrompt = True
                End Function).GetAwaiter.GetResult
        Catch ex As Exception
            _logBuilder.AppendLine($"Logout fout: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Set by Logout and cleared after an interactive sign-in succeeds; each Mail instance keeps
    ''' its own flag.
    ''' </summary>
    Private _forcePrompt As Boolean = False

End Class
