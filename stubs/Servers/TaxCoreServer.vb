' Stand-in for the tax authority's server (its API under /api/v3/sdc), which commands many
' devices and is not rebuilt here. It hands out tokens (kept in <commands file>.tokens, so that
' they outlive a restart as the real server's do), keeps the commands pending for the device
' (read from a data file, taxcore.json), marks them done when the device acknowledges them,
' takes audit packages and proofs of audit, and answers a proof with an EndProofOfAudit command.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Module TaxCoreServer

    Private ReadOnly Tokens As New Dictionary(Of String, DateTime)
    Private Pending As New List(Of JObject)
    Private TokenSeconds As Integer = 3600
    Private TokensFile As String

    ' Serves 127.0.0.1:port until the process ends; tokens live tokenSeconds.
    Sub Run(ByVal port As Integer, ByVal commandsFile As String, Optional ByVal tokenSeconds As Integer = 3600)
        TaxCoreServer.TokenSeconds = tokenSeconds
        Load(commandsFile)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("tax authority on 127.0.0.1:" & port)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Serve(context)
            Catch ex As Exception
                Answer(context, 500, ex.Message)
            End Try
        Loop
    End Sub

    ' (Re)reads the pending commands, a JSON array of {commandId, type, payload, uid}.
    Sub Load(ByVal commandsFile As String)
        SyncLock Tokens
            Pending = JArray.Parse(File.ReadAllText(commandsFile)).Cast(Of JObject)().ToList()
            TokensFile = commandsFile & ".tokens"
            If File.Exists(TokensFile) Then
                For Each line As String In File.ReadAllLines(TokensFile)
                    Tokens(line.Split(" "c)(0)) = New DateTime(CLng(line.Split(" "c)(1)))
                Next
            End If
        End SyncLock
    End Sub

    Private Sub Serve(ByVal context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim raw As New MemoryStream()
        request.InputStream.CopyTo(raw)
        ' The device sends its bodies in UTF-16 (Encoding.Unicode), some without saying so.
        Dim body As String = If(raw.ToArray().Contains(0), Encoding.Unicode, Encoding.UTF8).GetString(raw.ToArray())
        Dim path As String = request.Url.AbsolutePath.TrimEnd("/"c)
        Console.WriteLine(request.HttpMethod & " " & path & " " & body)
        SyncLock Tokens
            If path = "/api/v3/sdc/token" Then
                Dim token As String = Guid.NewGuid().ToString()
                Tokens(token) = Now.AddSeconds(TokenSeconds)
                File.AppendAllText(TokensFile, token & " " & Tokens(token).Ticks & vbLf)
                Answer(context, 200, New JObject(New JProperty("token", token), New JProperty("expiresAt", Tokens(token).ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture))).ToString())
                Return
            End If
            Dim given As String = request.Headers("TaxCoreAuthenticationToken")
            If given Is Nothing OrElse Not Tokens.ContainsKey(given) OrElse Tokens(given) < Now Then
                Answer(context, 401, "{""message"":""Authorization has been denied for this request.""}")
                Return
            End If
            Select Case request.HttpMethod & " " & path
                Case "GET /api/v3/sdc/commands", "PUT /api/v3/sdc/status"
                    Answer(context, 200, New JArray(Pending).ToString())
                Case "POST /api/v3/sdc/audit"
                    Dim package As JObject = JObject.Parse(body)
                    Dim complete As Boolean = {"key", "iv", "payload"}.All(Function(k) package(k) IsNot Nothing AndAlso package(k).ToString() <> "")
                    Answer(context, 200, New JObject(New JProperty("status", If(complete, "4", "2")), New JProperty("commands", New JArray(Pending))).ToString())
                Case "POST /api/v3/sdc/audit-proof"
                    Dim proof As Byte() = Convert.FromBase64String(JObject.Parse(body)("auditRequestPayload").ToString())
                    Dim uid As String = If(Pending.Count > 0, Pending(0)("uid").ToString(), "")
                    Pending.Add(New JObject(New JProperty("commandId", Guid.NewGuid().ToString()), New JProperty("type", 5), New JProperty("uid", uid),
                                            New JProperty("payload", Convert.ToBase64String(Global.System.Security.Cryptography.SHA256.Create().ComputeHash(proof)))))
                    Answer(context, 200, "")
                Case Else
                    If request.HttpMethod = "PUT" AndAlso path.StartsWith("/api/v3/sdc/commands/") Then
                        Dim id As String = path.Substring("/api/v3/sdc/commands/".Length)
                        Pending.RemoveAll(Function(c) c("commandId").ToString() = id)
                        Answer(context, 200, "")
                    Else
                        Answer(context, 404, "")
                    End If
            End Select
        End SyncLock
    End Sub
End Module
