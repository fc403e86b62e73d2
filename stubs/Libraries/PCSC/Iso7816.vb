' Stand-in for the PCSC library's ISO 7816 layer (namespace PCSC.Iso7816): a reader connection to
' the stand-in card of Card.vb, command APDUs and their responses.
Imports PCSC.Exceptions

Namespace PCSC.Iso7816

    Public Enum IsoCase
        Case1 = 0
        Case2Short = 1
        Case3Short = 2
        Case4Short = 3
        Case2Extended = 4
        Case3Extended = 5
        Case4Extended = 6
    End Enum

    Public Enum InstructionCode As Byte
        SelectFile = &HA4
        GetResponse = &HC0
        GetData = &HCA
    End Enum

    Public Class CommandApdu
        Public Property [Case] As IsoCase
        Public Property Protocol As SCardProtocol
        Public Property CLA As Byte
        Public Property INS As Byte
        Public Property P1 As Byte
        Public Property P2 As Byte
        Public Property Data As Byte() = New Byte() {}

        Public Sub New(ByVal isoCase As IsoCase, ByVal protocol As SCardProtocol)
            Me.[Case] = isoCase
            Me.Protocol = protocol
        End Sub

        Public Property Instruction As InstructionCode
            Get
                Return CType(INS, InstructionCode)
            End Get
            Set(ByVal value As InstructionCode)
                INS = value
            End Set
        End Property

        ' Header, then Lc and the data (extended: 00 and a two-byte Lc), then Le.
        Public Function ToArray() As Byte()
            Dim bytes As New List(Of Byte) From {CLA, INS, P1, P2}
            Dim extended As Boolean = Me.[Case] >= IsoCase.Case2Extended
            If Data IsNot Nothing AndAlso Data.Length > 0 Then
                If extended Then
                    bytes.AddRange({0, CByte(Data.Length \ 256), CByte(Data.Length Mod 256)})
                Else
                    bytes.Add(CByte(Data.Length))
                End If
                bytes.AddRange(Data)
            End If
            ' Le is a single 00 only for the two short cases that take one; the extended cases get
            ' no Le here, where ISO 7816 gives them a two- or three-byte Le.
            If Me.[Case] = IsoCase.Case2Short OrElse Me.[Case] = IsoCase.Case4Short Then bytes.Add(0)
            Return bytes.ToArray()
        End Function
    End Class

    Public Class Response
        Private ReadOnly bytes As Byte()

        Public Sub New(ByVal received As Byte())
            bytes = received
        End Sub

        Public ReadOnly Property SW1 As Byte
            Get
                Return bytes(bytes.Length - 2)
            End Get
        End Property

        Public ReadOnly Property SW2 As Byte
            Get
                Return bytes(bytes.Length - 1)
            End Get
        End Property

        Public ReadOnly Property HasData As Boolean
            Get
                Return bytes.Length > 2
            End Get
        End Property

        Public Function GetData() As Byte()
            Return bytes.Take(bytes.Length - 2).ToArray()
        End Function

        Public Overrides Function ToString() As String
            Return BitConverter.ToString(bytes)
        End Function
    End Class

    Public Class IsoReader
        Implements IDisposable

        Private ReadOnly context As ISCardContext
        Private card As Card

        Public Property ReaderName As String
        Public Property ActiveProtocol As SCardProtocol = SCardProtocol.Unset

        ''' <summary>
        ''' releaseContextOnDispose is ignored, and Dispose only drops the card, whereas the
        ''' library's reader releases the context on Dispose when that flag is set.
        ''' </summary>
        Public Sub New(ByVal context As ISCardContext, ByVal releaseContextOnDispose As Boolean)
            Me.context = context
        End Sub

        ''' <summary>
        ''' The share mode and requested protocol are ignored: the active protocol is always T1,
        ''' whatever the caller asks for.
        ''' </summary>
        Public Sub Connect(ByVal name As String, ByVal mode As SCardShareMode, ByVal protocol As SCardProtocol)
            If name <> Card.ReaderName() Then Throw New PCSCException(SCardError.UnknownReader)
            If Not Card.IsInserted() Then
                Card.PowerDown()
                Throw New PCSCException(SCardError.NoSmartcard)
            End If
            ReaderName = name
            ActiveProtocol = SCardProtocol.T1
            card = New Card()
        End Sub

        Public Function Transmit(ByVal command As CommandApdu) As Response
            If card Is Nothing OrElse Not Card.IsInserted() Then Throw New PCSCException(SCardError.RemovedCard)
            Return New Response(card.Transmit(command.ToArray()))
        End Function

        Public Sub Disconnect(ByVal disposition As SCardReaderDisposition)
            If disposition <> SCardReaderDisposition.Leave Then Card.PowerDown()
            card = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            card = Nothing
        End Sub
    End Class
End Namespace
