Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The tray program inside the test process: its own start, Program.Main, runs in an application
''' domain whose base is the program folder (bin/Debug), as if started from there. A test reaches
''' into that domain through Program().
''' </summary>
Public Class ProgramHost
    Inherits MarshalByRefObject

    ' Where the receipt printer's stand-in keeps the jobs that the CUPS queue XPOS sends it.
    Public Shared ReadOnly Printed As String = "/tmp/LPFR/printer"
    Public Shared ReadOnly Folder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "bin", "Debug"))
    Private Shared Domain As AppDomain

    ' Starts the program once for the test run and answers the object that reaches into it.
    Public Shared Function Program() As ProgramHost
        If Domain Is Nothing Then
            ' The stand-ins of the outside servers, at the addresses the program's settings name.
            Dim licence As New Threading.Thread(Sub() Servers.LicenceServer.Run(8887)) With {.IsBackground = True}
            licence.Start()
            Dim printer As New Threading.Thread(Sub() Servers.PrinterServer.Run(9100, Printed)) With {.IsBackground = True}
            printer.Start()
            Dim vsdc As New Threading.Thread(Sub() Servers.VsdcServer.Run(8886)) With {.IsBackground = True}
            vsdc.Start()
            TaxAuthority()
            Domain = Start(Folder, "RALVIDEXGear.exe")
            Request("GET /api/v3/attention HTTP/1.1" & vbCrLf & vbCrLf)
            ' Up, as a user finds it: the timer's first status check has seen the card and the
            ' connection.
            WaitFor(Function() Reach(Of ProgramHost)(Domain).Field("_INTERNET") = "X", 10)
        End If
        Return Reach(Of ProgramHost)(Domain)
    End Function

    ' Runs a program of the folder on its own STA thread, in a domain whose base is that folder.
    Public Shared Function Start(ByVal programFolder As String, ByVal exe As String, ParamArray args() As String) As AppDomain
        Dim d As AppDomain = AppDomain.CreateDomain(exe, Nothing, New AppDomainSetup With {.ApplicationBase = programFolder, .ConfigurationFile = Path.Combine(programFolder, exe & ".config")})
        Dim t As New Threading.Thread(Sub() d.ExecuteAssembly(Path.Combine(programFolder, exe), args)) With {.IsBackground = True}
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        Return d
    End Function

    ' An object of this test assembly made inside the domain, to call into it.
    Public Shared Function Reach(Of T)(ByVal d As AppDomain) As T
        Return CType(d.CreateInstanceFromAndUnwrap(GetType(T).Assembly.Location, GetType(T).FullName), T)
    End Function

    ' Puts the stand-in card in the reader or takes it out, through its settings file. Put back,
    ' it waits until a status check (every three seconds) begun after has seen it, as a user waits
    ' for the tray before giving the PIN: one begun before would drop that PIN.
    Public Shared Sub Card(ByVal inserted As Boolean)
        Dim file As String = Path.Combine(Folder, "card.txt")
        ' Written whole beside it and put in its place at once: the card reads it meanwhile, and
        ' Mono refuses a writer while a reader has it open.
        IO.File.WriteAllText(file & ".new", IO.File.ReadAllText(file).Replace("Inserted=" & If(inserted, 0, 1), "Inserted=" & If(inserted, 1, 0)))
        IO.File.Replace(file & ".new", file, Nothing)
        If inserted Then
            Threading.Thread.Sleep(3500)
            WaitFor(Function() Not Program().Field("bPreviousState").StartsWith("-"), 10)
        End If
    End Sub

    ' Posts the PIN as the point of sale does and answers the body of the reply.
    Public Shared Function Pin(ByVal code As String, Optional ByVal port As Integer = 8888) As String
        Return Body(Post("/api/v3/pin", code, port:=port))
    End Function

    ' Posts a body as the point of sale does, with its PAC and RequestId headers.
    Public Shared Function Post(ByVal path As String, ByVal body As String, Optional ByVal requestId As String = "r1", Optional ByVal port As Integer = 8888) As String
        Return Request("POST " & path & " HTTP/1.1" & vbCrLf & "PAC: ABCDEF" & vbCrLf & "RequestId: " & requestId & vbCrLf & "Content-Length: " & Encoding.UTF8.GetByteCount(body) & vbCrLf & vbCrLf & body, port)
    End Function

    ' The body of an answer, after its headers.
    Public Shared Function Body(ByVal answer As String) As String
        Return answer.Substring(answer.IndexOf(vbCrLf & vbCrLf) + 4)
    End Function

    ' The jobs the printer received since a moment, oldest first, each as text of its bytes
    ' (Latin-1, one character a byte).
    Public Shared Function PrintJobs(ByVal since As Date) As String()
        Return New DirectoryInfo(Printed).GetFiles("*.prn").Where(Function(f) f.LastWriteTime >= since).OrderBy(Function(f) f.LastWriteTime).Select(Function(f) Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(f.FullName))).ToArray()
    End Function

    ' Starts the tax authority's stand-in on 127.0.0.1:8885, the card's tax-authority URL, once,
    ' with its pending commands read afresh. Its tokens live 15 seconds, so that tests see them
    ' expire.
    Public Shared Sub TaxAuthority()
        If Not TaxAuthorityStarted Then
            TaxAuthorityStarted = True
            Dim t As New Threading.Thread(Sub() Servers.TaxCoreServer.Run(8885, Path.Combine(Folder, "taxcore.json"), 15)) With {.IsBackground = True}
            t.Start()
            Threading.Thread.Sleep(500)
        End If
        Servers.TaxCoreServer.Load(Path.Combine(Folder, "taxcore.json"))
    End Sub
    Private Shared TaxAuthorityStarted As Boolean

    ' The program with the PIN given and the tax authority's commands (tax rates, verification URL,
    ' environment) carried out, as after a point of sale's first PIN.
    Public Shared Function Ready() As ProgramHost
        Dim started As ProgramHost = Program()
        TaxAuthority()
        Dim answer As String = Pin("1234")
        If answer <> """0100""" Then Throw New InvalidOperationException("PIN: " & answer)
        If Not WaitFor(Function() PendingCommands() = "[]", 20) Then Throw New InvalidOperationException("commands")
        Return started
    End Function

    ' What the tax authority's stand-in still holds for the device, asked with a token of its own.
    Public Shared Function PendingCommands() As String
        Using client As New Net.WebClient()
            Dim token As String = Newtonsoft.Json.Linq.JObject.Parse(client.DownloadString("http://127.0.0.1:8885/api/v3/sdc/token"))("token").ToString()
            client.Headers.Add("TaxCoreAuthenticationToken", token)
            Return client.DownloadString("http://127.0.0.1:8885/api/v3/sdc/commands")
        End Using
    End Function

    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        For i As Integer = 1 To seconds * 5
            If condition() Then Return True
            Threading.Thread.Sleep(200)
        Next
        Return condition()
    End Function

    ' The text of a file that the program in this process writes, read leaving it free to write:
    ' Mono refuses a writer while a reader holds the file, and the refused write of notif.txt in
    ' the timer's tick ends the program's message loop.
    Public Shared Function ReadShared(ByVal file As String) As String
        Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            Return reader.ReadToEnd()
        End Using
    End Function

    ' The rows sqlite3 gives for the query on a database of the program folder (or of another
    ' folder), one a line; it waits up to ten seconds while the program holds the database.
    Public Shared Function Query(ByVal database As String, ByVal sql As String, Optional ByVal inFolder As String = Nothing) As String
        Dim info As New ProcessStartInfo("sqlite3", "-cmd "".timeout 10000"" " & database & " """ & sql & """") With {.WorkingDirectory = If(inFolder, Folder), .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using p As Process = Process.Start(info)
            Dim rows As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return rows
        End Using
    End Function

    ' Sends one request to the listener on localhost:8888 and answers all that comes back.
    Public Shared Function Request(ByVal text As String, Optional ByVal port As Integer = 8888) As String
        For i As Integer = 1 To 60
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Dim bytes() As Byte = Encoding.UTF8.GetBytes(text)
                    client.GetStream().Write(bytes, 0, bytes.Length)
                    Return New StreamReader(client.GetStream(), Encoding.UTF8).ReadToEnd()
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(500)
            End Try
        Next
        Return ""
    End Function

    ' Copies the files of the program folder to a new folder and sets its listener's port; its
    ' registration service is out of reach.
    Public Shared Function CopyOfProgram(ByVal port As Integer) As String
        Dim copy As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(copy)
        For Each f As String In Directory.GetFiles(Folder)
            File.Copy(f, Path.Combine(copy, Path.GetFileName(f)))
        Next
        Query("settings.db", "UPDATE Predefinisano SET Value = 'localhost:" & port & "' WHERE Key = 'SocketIP'", copy)
        Dim config As String = Path.Combine(copy, "RALVIDEXGear.exe.config")
        File.WriteAllText(config, File.ReadAllText(config).Replace("127.0.0.1:8887", "127.0.0.1:1"))
        For Each old As String In Directory.GetFiles(copy, "ecnn*.txt")
            File.Delete(old)
        Next
        Return copy
    End Function

    ' Starts a program of the folder as its own process through the runtime copy named
    ' RalviDexGear, as the README says.
    Public Shared Function Run(ByVal programFolder As String, ByVal exe As String, Optional ByVal args As String = "") As Process
        Dim info As New ProcessStartInfo(Path.Combine(programFolder, "RalviDexGear"), exe & " " & args) With {.WorkingDirectory = programFolder, .UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ' The rest runs inside the program's domain.

    Public Sub SetRegistered(ByVal registered As Boolean)
        WinLPFR.Main.isAllReg = registered
    End Sub

    Public Sub SetField(ByVal name As String, ByVal value As Object)
        GetType(WinLPFR.AppContext).Assembly.GetType("WinLPFR.Main").GetField(name).SetValue(Nothing, value)
    End Sub

    ' The program taking its requests from a folder, joined as its start does it when the
    ' setting Socket_or_Printer_or_Files is 2.
    Public Sub WatchFolder(ByVal extension As String, ByVal path As String)
        WinLPFR.Main.Files_FileExtension = extension
        WinLPFR.Main.Files_FilePath = path
        Dim startme As New WinLPFR.SynchronousSocketListener()
    End Sub

    Public Sub CloseSerial()
        WinLPFR.Main.spFP600Status.Close()
        WinLPFR.Main.spFP600Printer.Close()
    End Sub

    ' The FP600 lines toward the point of sale (Port1) and the printer (Port2), opened as the start
    ' opens them when Socket_or_Printer_or_Files is 1.
    Public Sub OpenSerial(ByVal port1 As String, ByVal port2 As String)
        WinLPFR.Main.spFP600Status = New IO.Ports.SerialPort(port1, WinLPFR.Main._BaudRate1, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
        WinLPFR.Main.spFP600Status.Open()
        WinLPFR.Main.spFP600Printer = New IO.Ports.SerialPort(port2, WinLPFR.Main._BaudRate2, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
        WinLPFR.Main.spFP600Printer.Open()
    End Sub

    ' A field of module Main, as text.
    Public Function Field(ByVal name As String) As String
        Return CStr(GetType(WinLPFR.AppContext).Assembly.GetType("WinLPFR.Main").GetField(name, Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
    End Function

    Public Function Tray() As Windows.Forms.NotifyIcon
        Return WinLPFR.Main.xAppContext.Tray
    End Function

    ' The texts of the tray menu's items, with "-" for a disabled one, as the menu opens.
    Public Function Menu() As String()
        GetType(WinLPFR.AppContext).GetMethod("MainMenu_Opening", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(WinLPFR.Main.xAppContext, {Nothing, Nothing})
        Return Tray().ContextMenuStrip.Items.Cast(Of Windows.Forms.ToolStripItem)().Select(Function(i) If(i.Enabled, "", "-") & i.Text).ToArray()
    End Function

    ' Opens the tray menu and clicks an item on a thread of its own, as a modal window it opens
    ' stays open.
    Public Sub Click(ByVal item As String)
        Menu()
        Dim t As New Threading.Thread(Sub() Tray().ContextMenuStrip.Items.Cast(Of Windows.Forms.ToolStripItem)().First(Function(i) i.Text = item).PerformClick())
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        t.Join(2000)
    End Sub

    Public Sub DoubleClickTray()
        GetType(WinLPFR.AppContext).GetMethod("Tray_DoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(WinLPFR.Main.xAppContext, {Nothing, Nothing})
    End Sub

    ' The windows shown, taken while other threads open and close theirs.
    Private Function Shown() As Windows.Forms.Form()
        Do
            Try
                Return Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(f) f.Visible).ToArray()
            Catch ex As InvalidOperationException
            End Try
        Loop
    End Function

    ' The windows shown as "name:text", waiting up to a few seconds for one whose text holds wanted.
    Public Function Forms(Optional ByVal wanted As String = Nothing) As String()
        Dim open As Func(Of String()) = Function() Shown().Select(Function(f) f.Name & ":" & f.Text).ToArray()
        If wanted IsNot Nothing Then WaitFor(Function() open().Any(Function(f) f.Contains(wanted)), 5)
        Return open()
    End Function

    ' Closes the open windows of that name (all shown windows for Nothing), waiting until they
    ' are gone.
    Public Sub CloseForms(Optional ByVal name As String = Nothing)
        For i As Integer = 1 To 50
            Dim open As Windows.Forms.Form() = Shown().Where(Function(x) name Is Nothing OrElse x.Name = name).ToArray()
            If open.Length = 0 Then Exit Sub
            For Each f As Windows.Forms.Form In open.Where(Function(x) x.IsHandleCreated)
                f.BeginInvoke(New Action(AddressOf f.Close))
            Next
            Threading.Thread.Sleep(100)
        Next
    End Sub

    ' Types the PIN into the shown PIN window and presses OK, on the window's thread.
    Public Sub EnterPin(ByVal pin As String)
        Dim f As Windows.Forms.Form = Shown().First(Function(x) x.Name = "frmCertPWD")
        f.Invoke(Sub()
                     f.Controls("txtPIN").Text = pin
                     CType(f.Controls("btnOK"), Windows.Forms.Button).PerformClick()
                 End Sub)
    End Sub

    Public Function Setting(ByVal key As String) As String
        Return New WinLPFR.settingsSQLLManipulation().GetPredefinisano().Select("Key = '" & key & "'")(0)("Value").ToString()
    End Function

    Public Sub Alert(ByVal title As String, ByVal text As String)
        WinLPFR.Main.oAlerts.Enqueue(New WinLPFR.AlertBase(title, WinLPFR.frmAlert.enmType.eInfo, text, Drawing.Color.Blue))
    End Sub
End Class
