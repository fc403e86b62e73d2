' Watches PC/SC readers being attached or detached and rebuilds the global CardsMonitor when a
' reader appears while no card is in use. It works with CardsMonitor through the shared
' sLastStateREADER, _CardsMonitor and _ReaderMonitor: CardsMonitor creates this class on an
' "Ignore" state, and this class creates a new CardsMonitor on attach.
Imports PCSC
Imports PCSC.Monitoring

Public Class ReaderMonitor

    Sub New()
        Console.WriteLine("Monitor attached/detached readers. Press SPACE key to exit.")
        Console.WriteLine()


        Dim factory As IDeviceMonitorFactory = DeviceMonitorFactory.Instance

        ' Kept running for the program's life, so its events keep arriving.
        Dim monitor As IDeviceMonitor = factory.Create(SCardScope.System)
        AddHandler monitor.StatusChanged, AddressOf OnStatusChanged
        monitor.Start()

        ' When the card state is already "Ignore" or "Empty", the old card monitor reference is
        ' dropped at once.
        If sLastStateREADER = "Ignore" Or sLastStateREADER = "Empty" Then
            _CardsMonitor = Nothing
        End If


    End Sub

    Private Shared Sub OnMonitorException(sender As Object, args As DeviceMonitorExceptionEventArgs)
        Console.WriteLine($"Exception: {args.Exception}")
    End Sub

    Private Shared Sub OnStatusChanged(sender As Object, e As DeviceChangeEventArgs)
        ' Each device event drops the current CardsMonitor; a new one is built only for a blank,
        ' "Ignore" or "Empty" state and only when this event reports at least one attached reader,
        ' so a detach alone leaves none.
        _CardsMonitor = Nothing
        If sLastStateREADER = "" Or sLastStateREADER = "Ignore" Or sLastStateREADER = "Empty" Then
            If (e.AttachedReaders.Count() > 0) Then
                _CardsMonitor = New CardsMonitor
            End If


        End If

    End Sub

    Private Shared Sub OnInitialized(sender As Object, e As DeviceChangeEventArgs)
        Console.WriteLine("Current connected readers:")
    End Sub


End Class
