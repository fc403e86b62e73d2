Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Xml.Schema

Imports System.Net
Imports System.IO

Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates


Public Class frmUpdateExe

    ''' <summary>
    ''' Public fields are filled by the code that opens the form before Load runs: _PUMPID picks the
    ''' PUMPS row, and sWEBLocation holds two parts split on "#", a label shown in Label4 and the
    ''' address that is checked and downloaded.
    ''' </summary>
    Private objMutex As System.Threading.Mutex
    Public _PUMPID As Integer
    Public EXEdate As String
    Public sDate As String
    Public sLenght As String
    Public sVersion As String = ""
    Public sWEBLocation As String = ""
    Dim sname As String

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' When sWEBLocation starts with "1111" the form only restarts the application: it hides
    ''' itself, ends any running RalviDexGear process, starts the executable from the application
    ''' folder again and quits. Otherwise it records the executable's last write time and runs the
    ''' version check at once.
    ''' </summary>
    Private Sub frmUpdateExe_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If sWEBLocation.StartsWith("1111") Then
            Me.Visible = False
            Me.Size = New Size(5, 5)
            ' The process is killed and waited on before the new start, so only the freshly
            ' started instance runs afterwards.
            Dim objProc As Process() = Process.GetProcessesByName("RalviDexGear")
            If objProc.Length > 0 Then
                Dim objChildProc As Process = objProc(0)
                objChildProc.Kill()

                objChildProc.WaitForExit()
            End If

            System.Diagnostics.Process.Start(IO.Path.Combine(My.Application.Info.DirectoryPath, "RALVIDEXGear.exe"))
            Me.Close()
            Application.Exit()
        Else
            Dim dinfo As New FileInfo(My.Application.Info.DirectoryPath + "\RALVIDEXGear.exe")
            ' EXEdate keeps the "dd.MM.yyyy HH:mm:ss" text that PingUpdateServer and GetDate later
            ' turn back into a date with CDate.
            EXEdate = dinfo.LastWriteTime.ToString("dd.MM.yyyy HH:mm:ss")
            Application.EnableVisualStyles()
            Label1.Text = "Trenutni datum aplikacije: " + EXEdate.ToString

            PushButton1_Click(Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Marks this pump's row in the web database's PUMPS table with UpdatedExe=1. An error from
    ''' Open or the command is not caught here and reaches the caller.
    ''' </summary>
    Function UpdateUpdate() As Boolean

        Dim MyConnection As New SqlClient.SqlConnection(My.Settings.CNNWEB.Replace("xxxx", "<password>"))
        MyConnection.Open()

        If MyConnection.State = ConnectionState.Open Then
            Dim MyCommand As New SqlClient.SqlCommand
            With MyCommand
                .Connection = MyConnection
                .CommandType = CommandType.Text
                .CommandText = "Update PUMPS Set UpdatedExe=1 where pumpid=@PUMPID"
                .Parameters.AddWithValue("@PUMPID", _PUMPID)
                .ExecuteNonQuery()
            End With
            MyCommand.Dispose()
            MyConnection.Close()
        End If
    End Function

    ''' <summary>
    ''' Writes the downloaded build's time into the local Settings row named EXEdate, rebuilding the
    ''' text from sname.
    ''' </summary>
    Function UpdateUpdateLocal() As Boolean

        Dim MyConnection As New SqlClient.SqlConnection(My.Settings.CNN)
        MyConnection.Open()

        If MyConnection.State = ConnectionState.Open Then
            Dim MyCommand As New SqlClient.SqlCommand
            With MyCommand
                .Connection = MyConnection
                .CommandType = CommandType.Text
                .CommandText = "Update Settings Set Value=@D where Setting='EXEdate'"
                ' This reverses the encoding in DownLoad, so "dd_MM_yyyyxHH-mm-ss" becomes
                ' "dd.MM.yyyy HH:mm:ss" again. An sname made by PingUpdateServer contains none of
                ' these characters and passes through unchanged.
                Dim sDate As String = sname.Replace("_", ".").Replace("-", ":").Replace("x", " ")
                .Parameters.AddWithValue("@D", sDate)
                .ExecuteNonQuery()
            End With
            MyCommand.Dispose()
            MyConnection.Close()
        End If
    End Function
    ''' <summary>
    ''' Returns True when the UpdatedEXE value stored for this pump differs from the local
    ''' executable's date, and False when EXEdate's year is 1972.
    ''' </summary>
    Function GetDate() As Boolean
        If CDate(EXEdate).Year = 1972 Then
            GetDate = False

            Exit Function
        End If
        Dim MyConnection As New SqlClient.SqlConnection(My.Settings.CNNWEB.Replace("xxxx", "<password>"))
        MyConnection.Open()
        Dim oilsDS As New DataSet

        If MyConnection.State = ConnectionState.Open Then
            Dim MyCommand As New SqlClient.SqlCommand
            With MyCommand
                .Connection = MyConnection
                .CommandType = CommandType.Text


                .CommandText = "SELECT UpdatedEXE from PUMPS where pumpid=@PUMPID"
                .Parameters.AddWithValue("@PUMPID", _PUMPID)
            End With
            Dim MydataAdapter As New SqlClient.SqlDataAdapter(MyCommand)
            MydataAdapter.Fill(oilsDS, "StrucneSpreme") ' Fill the DataSet

            MydataAdapter.Dispose()
            MyCommand.Dispose()
            MyConnection.Close()
        End If
        Try
            ' The first cell of the first row is compared. No row, a null value or a text that
            ' CDate cannot read all raise an exception here and give False, as does an unopened
            ' connection, which leaves the DataSet without tables.
            GetDate = CDate(oilsDS.Tables(0).Rows(0).Item(0)) <> CDate(EXEdate)
        Catch ex As Exception
            GetDate = False
        End Try

    End Function
    ''' <summary>
    ''' Drives the label and the download button from PingUpdateServer. An exception that escapes it
    ''' still shows Button1, so the user can attempt the download anyway.
    ''' </summary>
    Private Sub PushButton1_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If PingUpdateServer() Then
                Label2.Text = "Postoji nova verzija aplikacije."
                Button1.Visible = True
            Else
                Label2.Text = "Vi radite sa poslednjom verzijom."
                Button1.Visible = False
            End If
        Catch ex As Exception
            Label2.Text = "Greška prilikom komunikacije sa serverom."
            Button1.Visible = True
        End Try
    End Sub
    ''' <summary>
    ''' Reads only the response headers of the fixed .dwn address to fill sDate, sLenght and sname.
    ''' The format of sname is the same as in PingUpdateServer.
    ''' </summary>
    Private Sub SizeAndDate()
        Dim client As New WebClient
        client.OpenRead("http://updates.example/Velridor.dwn")
        sDate = CDate(client.ResponseHeaders("Last-Modified")).ToString("dd.MM.yyyy HH:mm:ss")
        sLenght = client.ResponseHeaders("Content-Length")
        sname = sDate.Replace(".", "").Replace(":", "").Replace(" ", "_")
        ProgressBar1.Maximum = sLenght
        client.Dispose()
        client = Nothing

    End Sub

    ''' <summary>
    ''' Starts an asynchronous download into a file named sname in the application folder. Holding
    ''' Shift selects the alternate address. Progress and completion go to ShowDownloadProgress and
    ''' OnDownloadComplete.
    ''' </summary>
    Private Sub PushButton2_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim client As New WebClient
        AddHandler client.DownloadProgressChanged, AddressOf ShowDownloadProgress
        AddHandler client.DownloadFileCompleted, AddressOf OnDownloadComplete

        If Control.ModifierKeys = Keys.Shift Then
            client.DownloadFileAsync(New Uri("http://updates.example/images/Velridor.exe"), My.Application.Info.DirectoryPath + "\" + sname)
            Label5.Text = "images.exe"
        Else
            client.DownloadFileAsync(New Uri("http://updates.example/Velridor.dwn"), My.Application.Info.DirectoryPath + "\" + sname)
            Label5.Text = "root.exe"
        End If
        Label5.Refresh()
        Panel2.Visible = True
        Label3.Text = "Kontaktiram server..."
        Panel2.Refresh()

    End Sub

    Private Sub client_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Converts received bytes to a percentage. For example, 512000 of 2048000 bytes gives 25,
    ''' which becomes the bar value and the label text.
    ''' </summary>
    Private Sub ShowDownloadProgress(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)

        Dim downloaded As Double = e.BytesReceived
        Dim total As Double = e.TotalBytesToReceive
        Dim percentage As Double = downloaded / total * 100

        ProgressBar1.Value = CInt(Math.Truncate(percentage))
        Label3.Text = "Progres " & FormatNumber(percentage) & "%  " & downloaded & " od " & total & ""
    End Sub
    ''' <summary>
    ''' Runs on the download's completion. After a failure it shows the error and keeps the old
    ''' executable. After success it swaps the executables and launches the new one.
    ''' </summary>
    Private Sub OnDownloadComplete(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Panel2.Visible = False
        Label3.Text = "Kontaktiram server..."
        Panel2.Refresh()

        If Not e.Error Is Nothing Then

            MsgBox(e.Error.ToString.ToUpper)

        Else
            ' The running application is ended and waited on first, because Windows will not
            ' rename an executable while its process has the file open.
            Dim objProc As Process() = Process.GetProcessesByName("RALVIDEXGear")
            If objProc.Length > 0 Then
                Dim objChildProc As Process = objProc(0)
                objChildProc.Kill()

                objChildProc.WaitForExit()
            End If


            ' The old executable is renamed to "RALVIDEXGear." plus sname before the new file
            ' takes its name. Reversing these two renames would fail, because the target name
            ' would still be in use.
            My.Computer.FileSystem.RenameFile(My.Application.Info.DirectoryPath + "\RALVIDEXGear.exe", "RALVIDEXGear." + sname) 'oldname
            My.Computer.FileSystem.RenameFile(My.Application.Info.DirectoryPath + "\" + sname, "RALVIDEXGear.exe") 'newname
            System.Diagnostics.Process.Start(IO.Path.Combine(My.Application.Info.DirectoryPath, "RALVIDEXGear.exe"))
            Me.Close()
            Panel2.Visible = False
            ProgressBar1.Value = 0
            Label3.Text = "Kontaktiram server..."
            Panel2.Refresh()
        End If

    End Sub
    ''' <summary>
    ''' Starts a download from a fixed address, deriving sname from sDate and the bar maximum from
    ''' sLenght. Both must already be set by PingUpdateServer or SizeAndDate.
    ''' </summary>
    Sub DownLoad()

        Panel2.Visible = True
        Label3.Text = "Kontaktiram server..."
        Panel2.Refresh()
        Dim sLocation As String = sLenght + "#" + sDate
        ' For example, "dd.MM.yyyy HH:mm:ss" becomes "dd_MM_yyyyxHH-mm-ss", which
        ' UpdateUpdateLocal decodes back.
        sname = sLocation.Split("#")(1).Replace(".", "_").Replace(":", "-").Replace(" ", "x")
        Dim sSerLenght As String = sLocation.Split("#")(0)
        ProgressBar1.Maximum = sSerLenght

        Dim client As New WebClient
        AddHandler client.DownloadProgressChanged, AddressOf ShowDownloadProgress

        AddHandler client.DownloadFileCompleted, AddressOf OnDownloadComplete
        client.DownloadFileAsync(New Uri("http://updates.example/Velridor.exe"), My.Application.Info.DirectoryPath + "\" + sname)

    End Sub
    ''' <summary>
    ''' Contacts the address after "#" in sWEBLocation and reads its Last-Modified and
    ''' Content-Length headers. True means the headers were read and parsed. Any exception puts its
    ''' message in Label4 and returns False.
    ''' </summary>
    Function PingUpdateServer() As Boolean


        ' When EXEdate's year is 1972 no request is made and the result is False.
        If CDate(EXEdate).Year = 1972 Then
            PingUpdateServer = False
            Exit Function
        End If

        Try

            Dim client As New MyWebClient
            If Control.ModifierKeys = Keys.Shift Then

                Label5.Text = "images.exe"

            Else

            End If
            ' These ServicePointManager settings apply process-wide, so every later WebClient
            ' request in the application uses TLS 1.1 or 1.2 and this certificate callback.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
            System.Net.ServicePointManager.Expect100Continue = True
            ' The callback accepts a server certificate only when SslPolicyErrors reports no
            ' error.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = Function(ByVal se As System.Object, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslerror As System.Net.Security.SslPolicyErrors) sslerror = System.Net.Security.SslPolicyErrors.None
            client.OpenRead(sWEBLocation.Split("#")(1))
            Label5.Text = "root.exe"
            Label5.Refresh()
            sDate = CDate(client.ResponseHeaders("Last-Modified")).ToString("dd.MM.yyyy HH:mm:ss")
            sLenght = client.ResponseHeaders("Content-Length")

            ' The date "dd.MM.yyyy HH:mm:ss" becomes "ddMMyyyy_HHmmss", and that text is used as
            ' the name of the downloaded file.
            sname = sDate.Replace(".", "").Replace(":", "").Replace(" ", "_")


            ProgressBar1.Maximum = sLenght
            Label4.Text = "Datum nove verzije(" + sWEBLocation.Split("#")(0) + "): " + sDate
            client.Dispose()
            PingUpdateServer = True

        Catch ex As Exception
            Label4.Text = ex.Message
            PingUpdateServer = False

        End Try

    End Function

    Private Sub PushButton3_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Me.Close()

    End Sub

    ''' <summary>
    ''' Downloads from the fixed .dwn address into sname through the same progress and completion
    ''' handlers, without showing the progress panel first.
    ''' </summary>
    Private Sub PictureBox2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        Dim client As New WebClient
        AddHandler client.DownloadProgressChanged, AddressOf ShowDownloadProgress
        AddHandler client.DownloadFileCompleted, AddressOf OnDownloadComplete
        client.DownloadFileAsync(New Uri("http://updates.example/Velridor.dwn"), My.Application.Info.DirectoryPath + "\" + sname)
    End Sub

    Private Sub Label5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Downloads into a file named sname in the application folder, so PingUpdateServer must have
    ''' run first. Shift selects the alternate address, and otherwise the address after "#" in
    ''' sWEBLocation is used.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim client As New WebClient
        AddHandler client.DownloadProgressChanged, AddressOf ShowDownloadProgress
        AddHandler client.DownloadFileCompleted, AddressOf OnDownloadComplete
        If Control.ModifierKeys = Keys.Shift Then
            client.DownloadFileAsync(New Uri("http://updates.example/images/Velridor.exe"), My.Application.Info.DirectoryPath + "\" + sname)
            Label5.Text = "images.exe"
        Else
            ' Splitting on "#" assumes sWEBLocation holds at least one "#". Without it, index 1
            ' does not exist and an exception is raised.
            client.DownloadFileAsync(New Uri(sWEBLocation.Split("#")(1)), My.Application.Info.DirectoryPath + "\" + sname)
            Label5.Text = "root.exe"
        End If
        Label5.Refresh()
        Panel2.Visible = True
        Label3.Text = "Kontaktiram server..."
        Panel2.Refresh()
    End Sub

    ''' <summary>
    ''' Closes the form without downloading anything.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

End Class
