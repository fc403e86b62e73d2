' Stand-in for the PCSC library's monitors (namespace PCSC.Monitoring): they watch the stand-in
' card's settings (Card.vb) and raise StatusChanged when the card or the reader comes or goes.
Imports System.Threading

Namespace PCSC.Monitoring

    <Flags>
    Public Enum SCRState
        Unaware = 0
        Ignore = 1
        Empty = &H10
        Present = &H20
    End Enum

    Public Class CardStatusEventArgs
        Inherits EventArgs
        Public Property ReaderName As String
        Public Property Atr As Byte()
        Public Property State As SCRState
    End Class

    Public Class StatusChangeEventArgs
        Inherits EventArgs
        Public Property ReaderName As String
        Public Property Atr As Byte()
        Public Property LastState As SCRState
        Public Property NewState As SCRState
    End Class

    Public Class DeviceChangeEventArgs
        Inherits EventArgs
        Public Property AllReaders As IEnumerable(Of String)
        Public Property AttachedReaders As IEnumerable(Of String)
        Public Property DetachedReaders As IEnumerable(Of String)
    End Class

    Public Class DeviceMonitorExceptionEventArgs
        Inherits EventArgs
        Public Property Exception As Exception
    End Class

    Public Delegate Sub StatusChangeEvent(ByVal sender As Object, ByVal e As StatusChangeEventArgs)
    Public Delegate Sub DeviceChangeEvent(ByVal sender As Object, ByVal e As DeviceChangeEventArgs)

    ' Polls a value every half second on a background thread and reports each change.
    Public MustInherit Class Poller
        Implements IDisposable
        Private timer As Timer
        Private last As String

        ''' <summary>
        ''' A change is seen only by polling every 500 ms, so one that is undone between two reads
        ''' is never reported.
        ''' </summary>
        Protected Sub StartPolling(ByVal read As Func(Of String), ByVal changed As Action(Of String, String))
            last = read()
            timer = New Timer(Sub()
                                  Dim now As String = read()
                                  If now <> last Then
                                      Dim before As String = last
                                      last = now
                                      changed(before, now)
                                  End If
                              End Sub, Nothing, 500, 500)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If timer IsNot Nothing Then timer.Dispose()
        End Sub
    End Class

    Public Interface ISCardMonitor
        Inherits IDisposable
        Event StatusChanged As StatusChangeEvent
        Sub Start(ByVal readerNames As String())
    End Interface

    Public Class SCardMonitor
        Inherits Poller
        Implements ISCardMonitor

        Public Event StatusChanged As StatusChangeEvent Implements ISCardMonitor.StatusChanged

        ''' <summary>
        ''' readerNames is ignored and the one card of card.txt is watched; unlike the library's
        ''' monitor, only StatusChanged is raised, with no event for the initial state and no
        ''' separate CardInserted or CardRemoved events.
        ''' </summary>
        Public Sub Start(ByVal readerNames As String()) Implements ISCardMonitor.Start
            StartPolling(Function() If(Card.IsInserted(), "Present", "Empty"),
                         Sub(before, now) RaiseEvent StatusChanged(Me, New StatusChangeEventArgs With {
                             .ReaderName = Card.ReaderName(), .Atr = New Byte() {},
                             .LastState = [Enum].Parse(GetType(SCRState), before),
                             .NewState = [Enum].Parse(GetType(SCRState), now)}))
        End Sub
    End Class

    Public Class MonitorFactory
        Public Shared ReadOnly Property Instance As MonitorFactory = New MonitorFactory()

        Public Function Create(ByVal scope As SCardScope) As ISCardMonitor
            Return New SCardMonitor()
        End Function
    End Class

    Public Interface IDeviceMonitor
        Inherits IDisposable
        Event StatusChanged As DeviceChangeEvent
        Sub Start()
    End Interface

    Public Class DeviceMonitor
        Inherits Poller
        Implements IDeviceMonitor

        Public Event StatusChanged As DeviceChangeEvent Implements IDeviceMonitor.StatusChanged

        ''' <summary>
        ''' As with the card monitor, only StatusChanged is raised; the library's device monitor
        ''' also raises Initialized when it starts.
        ''' </summary>
        Public Sub Start() Implements IDeviceMonitor.Start
            StartPolling(Function() Card.ReaderName(),
                         Sub(before, now) RaiseEvent StatusChanged(Me, New DeviceChangeEventArgs With {
                             .AllReaders = If(now = "", {}, {now}),
                             .AttachedReaders = If(now = "", {}, {now}),
                             .DetachedReaders = If(before = "", {}, {before})}))
        End Sub
    End Class

    Public Interface IDeviceMonitorFactory
        Function Create(ByVal scope As SCardScope) As IDeviceMonitor
    End Interface

    Public Class DeviceMonitorFactory
        Implements IDeviceMonitorFactory

        Public Shared ReadOnly Property Instance As IDeviceMonitorFactory = New DeviceMonitorFactory()

        Public Function Create(ByVal scope As SCardScope) As IDeviceMonitor Implements IDeviceMonitorFactory.Create
            Return New DeviceMonitor()
        End Function
    End Class
End Namespace
