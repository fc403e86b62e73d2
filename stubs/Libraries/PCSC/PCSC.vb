' Stand-in for the PCSC smart-card library (namespaces PCSC, PCSC.Exceptions, PCSC.Utils): the
' members the program calls, with the stand-in card of Card.vb in the one reader.
Namespace PCSC

    Public Enum SCardScope
        User = 0
        Terminal = 1
        System = 2
    End Enum

    Public Enum SCardShareMode
        Exclusive = 1
        [Shared] = 2
        Direct = 3
    End Enum

    <Flags>
    Public Enum SCardProtocol
        Unset = 0
        T0 = 1
        T1 = 2
        Raw = 4
    End Enum

    Public Enum SCardReaderDisposition
        Leave = 0
        Reset = 1
        Unpower = 2
        Eject = 3
    End Enum

    Public Enum SCardError
        Success = 0
        InvalidHandle = &H80100003
        NoSmartcard = &H8010000C
        UnknownReader = &H80100009
        RemovedCard = &H80100069
    End Enum

    Public Interface ISCardContext
        Inherits IDisposable
        Sub Establish(ByVal scope As SCardScope)
        Function GetReaders() As String()
        Sub Release()
    End Interface

    Public Class SCardContext
        Implements ISCardContext

        Public Property IsValid As Boolean

        Public Sub Establish(ByVal scope As SCardScope) Implements ISCardContext.Establish
            IsValid = True
        End Sub

        ''' <summary>
        ''' The scope is ignored and the list is just the Reader setting of card.txt, so it holds at
        ''' most one name.
        ''' </summary>
        Public Function GetReaders() As String() Implements ISCardContext.GetReaders
            If Not IsValid Then Throw New Exceptions.PCSCException(SCardError.InvalidHandle)
            Dim name As String = Card.ReaderName()
            Return If(name = "", New String() {}, New String() {name})
        End Function

        Public Sub Release() Implements ISCardContext.Release
            If Not IsValid Then Throw New Exceptions.PCSCException(SCardError.InvalidHandle)
            IsValid = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            IsValid = False
        End Sub
    End Class

    Public Interface IContextFactory
        Function Establish(ByVal scope As SCardScope) As ISCardContext
    End Interface

    Public Class ContextFactory
        Implements IContextFactory

        Public Shared ReadOnly Property Instance As IContextFactory = New ContextFactory()

        Public Function Establish(ByVal scope As SCardScope) As ISCardContext Implements IContextFactory.Establish
            Dim context As New SCardContext()
            context.Establish(scope)
            Return context
        End Function
    End Class
End Namespace

Namespace PCSC.Exceptions
    Public Class PCSCException
        Inherits Exception

        Public ReadOnly Property SCardError As SCardError

        Public Sub New(ByVal [error] As SCardError)
            MyBase.New(Utils.SCardHelper.StringifyError([error]))
            SCardError = [error]
        End Sub
    End Class
End Namespace

Namespace PCSC.Utils
    Public Class SCardHelper
        ''' <summary>
        ''' This gives the enum member's name as the exception message, whereas the library gives a
        ''' descriptive sentence for each error.
        ''' </summary>
        Public Shared Function StringifyError(ByVal [error] As SCardError) As String
            Return [error].ToString()
        End Function
    End Class
End Namespace
