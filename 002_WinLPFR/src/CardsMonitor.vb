' Watches smart-card state changes on the PC/SC readers present at construction and refreshes the
' global SE_VERSION from ESDCFixture when the state changes. The constructor lists the readers,
' hooks StatusChanged, starts the monitor, then reads the version once. StatusChanged shares
' sLastStateREADER with ReaderMonitor: a state of "Ignore" hands control to a new ReaderMonitor,
' which in turn builds a new CardsMonitor once a reader is attached.
Imports PCSC
Imports PCSC.Exceptions
Imports PCSC.Monitoring
Imports PCSC.Utils

Public Class CardsMonitor
    ''' <summary>
    ''' Cast to the concrete ContextFactory; only getReaderList uses it to establish contexts.
    ''' </summary>
    Private oContextFactory As ContextFactory = CType(PCSC.ContextFactory.Instance, ContextFactory)

    Sub New()
        Dim readerNames As String() = GetReaderNames()
        Dim monitor As ISCardMonitor = MonitorFactory.Instance.Create(SCardScope.System)
        ' Handlers are attached before Start, so no event raised during Start is missed.
        AttachToAllEvents(monitor)
        ShowUserInfo(readerNames)
        Try
            ' The reader list is fixed at this point, so readers attached later are not watched by
            ' this instance; ReaderMonitor builds a new CardsMonitor for them.
            monitor.Start(readerNames)
        Catch ex As System.Exception
            ' check if the exception was due to an absent system pcsc stack  
        End Try
        Console.WriteLine("prvo ovde")
        Dim oESDC As New ESDCFixture()
        ' Replace removes every "0" character in the version text, not only leading ones, and the
        ' fixture is disposed right after this single read.
        SE_VERSION = oESDC.SecureElemntVersionOnTimer.Replace("0", "")
        oESDC.Dispose()


    End Sub

    Private Shared Sub ShowUserInfo(readerNames As IEnumerable(Of String))
        For Each reader As String In readerNames
            Console.WriteLine("Start monitoring for reader {reader}.")
        Next

        Console.WriteLine("Press Ctrl-Q to exit or any key to toggle monitor.")
    End Sub


    Private Sub AttachToAllEvents(monitor As ISCardMonitor)
        AddHandler monitor.StatusChanged, AddressOf StatusChanged
    End Sub

    Private Shared Sub DisplayEvent(eventName As String, unknown As CardStatusEventArgs)
        Console.WriteLine(">> {0} Event for reader: {1}", eventName, unknown.ReaderName)
        ' A missing ATR is replaced by a zero-length byte array, so the line prints an empty value
        ' instead of failing.
        Console.WriteLine("ATR: {0}", BitConverter.ToString(If(unknown.Atr, New [Byte](-1) {})))
        Console.WriteLine("State: {0}" & vbLf, unknown.State)

    End Sub


    Private Sub StatusChanged(sender As [Object], args As StatusChangeEventArgs)
        ' Only the first flag name of the state text counts, e.g. "A, B" gives "A"; when it equals
        ' the last seen state the event is ignored, so repeated notifications do not read the card
        ' again.
        If sLastStateREADER = args.NewState.ToString.Split(","c)(0).Trim Then
            Exit Sub
        End If

        Console.WriteLine("uso ovde xxxxxxxxxxxxxxxxxxxxxxxxx")

        sLastStateREADER = args.NewState.ToString.Split(","c)(0).Trim()
        If sLastStateREADER = "2Present" Then

        Else
            ' A newly "Present" card gets one second before the fixture reads it; any other new
            ' state is read at once.
            If sLastStateREADER = "Present" Then
                System.Threading.Thread.Sleep(1000)
            End If

            Dim oESDC As New ESDCFixture()
            SE_VERSION = oESDC.SecureElemntVersionOnTimer.Replace("0", "")
            oESDC.Dispose()
            Console.WriteLine("uso i ovde xxxxxxxxxxxxxxxxxxxxxxxxx")
            Console.WriteLine(SE_VERSION)

        End If


        ' The reader monitor reference is dropped on every accepted change and recreated only for
        ' "Ignore", so ReaderMonitor can wait for a reader to be attached again.
        _ReaderMonitor = Nothing
        If sLastStateREADER = "Ignore" Then
            _ReaderMonitor = New ReaderMonitor
        End If

    End Sub

    Private Shared Sub MonitorException(sender As [Object], ex As PCSCException)
        Console.WriteLine("Monitor exited due an error:")
        Console.WriteLine(SCardHelper.StringifyError(ex.SCardError))
    End Sub


    Private Shared Function GetReaderNames() As String()
        ' The context lives only for this listing and is released before the names are returned.
        Dim hContext As New SCardContext()
        hContext.Establish(SCardScope.System)
        Dim rdrs As String() = hContext.GetReaders()
        hContext.Release()
        Return rdrs
    End Function


    Private Shared Function ExitRequested(key As ConsoleKeyInfo) As Boolean
        ' True only for Ctrl+Q with no other modifier, because Modifiers must equal Control
        ' exactly.
        Return key.Modifiers = ConsoleModifiers.Control AndAlso key.Key = ConsoleKey.Q
    End Function


    Private Shared Function IsEmpty(readerNames As ICollection(Of String)) As Boolean
        ' Nothing and a zero-count collection both count as empty.
        Return readerNames Is Nothing OrElse readerNames.Count < 1
    End Function


    Public Function getReaderList() As String()
        ' Using disposes the context after the array is returned, so callers get only the names,
        ' never an open context.
        Using context As ISCardContext = oContextFactory.Establish(SCardScope.System)
            Dim readerNames As String() = context.GetReaders()
            Return readerNames
        End Using
    End Function


    Function Recalc() As String
        Dim sResult As String = Nothing
        Return sResult
    End Function

End Class
