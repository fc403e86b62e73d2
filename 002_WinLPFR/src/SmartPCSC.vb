Imports PCSC
Imports PCSC.Iso7816

''' <summary>
''' Sends a command APDU given as bytes to a reader by name, through the PCSC library.
''' </summary>
Public Class SmartPCSC

    ''' <summary>
    ''' Pairs of hex digits to bytes: "00A4" gives {&amp;H00, &amp;HA4}.
    ''' </summary>
    Public Function getByteArrayfromString(ByVal sHex As String) As Byte()
        Dim bytes(sHex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(sHex.Substring(i * 2, 2), 16)
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' The card's answer, its data followed by SW1 SW2, stands at (0).
    ''' </summary>
    Public Function trasmitAPDU(ByVal sReader As String, ByVal bCommand As Byte(), ByVal eCase As IsoCase) As Byte()()
        Using oContext As ISCardContext = ContextFactory.Instance.Establish(SCardScope.System)
            Using oReader As New IsoReader(oContext, False)
                oReader.Connect(sReader, SCardShareMode.Shared, SCardProtocol.T0 Or SCardProtocol.T1)
                Dim oApdu As New CommandApdu(eCase, oReader.ActiveProtocol) With {.CLA = bCommand(0), .INS = bCommand(1), .P1 = bCommand(2), .P2 = bCommand(3)}
                If bCommand.Length > 5 Then oApdu.Data = bCommand.Skip(5).Take(bCommand(4)).ToArray()
                Dim oResponse As Response = oReader.Transmit(oApdu)
                oReader.Disconnect(SCardReaderDisposition.Leave)
                Return New Byte()() {oResponse.GetData().Concat({oResponse.SW1, oResponse.SW2}).ToArray()}
            End Using
        End Using
    End Function
End Class
