' Queries an NTP server over UDP, checks the reply, turns its transmit timestamp into local time
' and sets the system clock from it. The constructor shows the clock tray icon and runs the query
' once; results go to the public DateTime and Offset fields, and success or failure is reported by
' enqueueing alerts on Main.oAlerts. The server host is a predefined setting read through
' SQLLManipulation.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography

Public Class NISTVreme
    Public DateTime As DateTime
	Public Offset As Integer

    Public Sub New()
        Main.SetTrayIcon(My.Resources.clock)

        GetNetworkTime()
    End Sub

    Private Function GetNetworkTime() As DateTime
        Dim xSql As New SQLLManipulation()
        Dim url As String = xSql.GetPredefinisanoSingle("UpdateNTPServiceUrl") 

        Dim ntpData = New Byte(47) {}
        ' Leap indicator 0, version 3, mode 3 (client).
        ntpData(0) = &H1B
        Dim nonce = New Byte(7) {}
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(nonce)
        End Using
        ' A random nonce goes in the transmit timestamp field; a real server echoes it into bytes
        ' 24 to 31, which IsValidReply compares.
        Buffer.BlockCopy(nonce, 0, ntpData, 40, 8)
        Dim addresses As IPAddress() = Dns.GetHostEntry(url).AddressList
        ' Only the first resolved address is tried, on the NTP port.
        Dim ipEndPoint As New IPEndPoint(addresses(0), 123)
        Dim socketTemp = New Socket(ipEndPoint.AddressFamily, SocketType.Dgram, ProtocolType.Udp)

        Dim received As Integer
        Try
            Using s = socketTemp
                s.Connect(ipEndPoint)
                s.ReceiveTimeout = 3000
                s.Send(ntpData)
                received = s.Receive(ntpData)
                s.Close()
            End Using
        Catch ex As SocketException
            ' No answer in time or no network: the reply check below raises the alert.
            received = 0
        End Try

        ' A socket failure leaves received at 0, which fails the 48-byte length check.
        If Not IsValidReply(ntpData, received, nonce) Then
            Main.oAlerts.Enqueue(New AlertBase("Time Synch", frmAlert.enmType.eError, "Lokalno vreme nije sinhronizovano!", Color.OrangeRed, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
            Exit Function
        End If

        Dim intpartPtr As UInt64 = BitConverter.ToUInt32(ntpData, 40)
        Dim fractpartPtr As UInt64 = BitConverter.ToUInt32(ntpData, 44)
        intpartPtr = SwapEndianness(intpartPtr)
        fractpartPtr = SwapEndianness(fractpartPtr)

        ' Seconds since 1900 plus fraction/2^32 seconds; a fraction of &H80000000 adds 500 ms.
        Dim milliseconds = (intpartPtr * 1000D) + ((fractpartPtr * 1000D) / &H100000000L)
        Dim networkDateTime = (New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)).AddMilliseconds(CLng(milliseconds))
		
		DateTime = networkDateTime.ToLocalTime()
		' Positive when the local clock is behind the server.
		Offset = DateDiff(DateInterval.Second, Now, DateTime)

        Try
            ' Setting TimeOfDay changes the system clock and can throw without the right
            ' privileges.
            TimeOfDay = DateTime

            Main.oAlerts.Enqueue(New AlertBase("Time Synch", frmAlert.enmType.eSuccess, "Lokalno vreme je sinhronizovano.", Color.Green, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
        Catch xException As Exception
            Main.oAlerts.Enqueue(New AlertBase("Time Synch", frmAlert.enmType.eError, "Lokalno vreme nije sinhronizovano!" & vbNewLine & xException.Message, Color.OrangeRed, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
        End Try
    End Function

    Private Shared Function IsValidReply(ByVal reply As Byte(), ByVal received As Integer, ByVal nonce As Byte()) As Boolean
        If received < 48 Then Return False
        ' Mode 4 means a server reply; the stratum must be 1 to 15.
        If (reply(0) And &H7) <> 4 Then Return False
        If reply(1) = 0 OrElse reply(1) > 15 Then Return False
        For i As Integer = 0 To 7
            If reply(24 + i) <> nonce(i) Then Return False
        Next
        Return BitConverter.ToUInt32(reply, 40) <> 0UI
    End Function

    Private Shared Function SwapEndianness(ByVal x As UInt64) As UInt32
        ' Reverses the byte order of the low 32 bits: &H11223344 becomes &H44332211.
        Return CType(((x And &HFF) << 24) + ((x And &HFF00) << 8) + ((x And &HFF0000) >> 8) + ((x And &HFF000000UL) >> 24), UInt32)
    End Function
End Class
