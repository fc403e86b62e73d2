Imports System.Drawing.Text

Partial Module Main

    ''' <summary>
    ''' The start of the tray program. Sub Main stands in a class of its own, since inside module
    ''' Main a Sub Main would take the name Main.X from the module.
    ''' </summary>
    Class Program

        <STAThread()>
        Shared Sub Main()
            AddHandler Application.ThreadException, AddressOf Application_ThreadException
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
            ' Allowed only before the first window; FreeText draws with it.
            Application.SetCompatibleTextRenderingDefault(False)
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
            IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "/LOG")
            ' The JSON the program writes takes its numbers from the culture: "." as the separator.
            SetDefaultCulture(Globalization.CultureInfo.InvariantCulture)

            APPNAME = "WinLPFR"
            sDateFormat = "ddMMyyyyHHmm"
            RUNTIMER = True
            SE_VERSION = ""
            _PIN = ""
            sCurVersion = ""
            tStartTime = Now
            ' The timer's schedule, as a PIN sets it.
            dLastTime_ExecuteCommandNotifyOnlineStatus = Now
            IDUCI_AUDIT = Now.AddMinutes(10)
            IDUCI_POA = Now.AddMinutes(20)
            LigtPath = "Data Source = " & My.Application.Info.DirectoryPath & "/Registri.db"

            oAlerts = Queue.Synchronized(New Queue())
            oUniqueAlert = New List(Of String)
            aDailyCheckOverso = New List(Of String)
            aDailyCheckMoreThan5Days = New List(Of String)
            aHourlyCheckDemo = New List(Of String)
            oTaxRatesPortal = New SortedList(Of String, Decimal)
            oTaxRatesPortalElse = New SortedList(Of String, String)
            oTaxCategoryCategoryId = New SortedList(Of String, Integer)
            oTaxRates = New SortedList(Of String, String)
            oNotifications = New SortedList(Of String, String)
            oPaymentType = New SortedList(Of Integer, String)
            oPaymentTypeSR = New SortedList(Of String, String)
            oPaymentTyper = New SortedList(Of String, Integer)
            oTransactionType = New SortedList(Of Integer, String)
            oTransactionTypeR = New SortedList(Of String, Integer)
            oTransactionTypeFull = New SortedList(Of Integer, String)
            oTransactionTypeFullR = New SortedList(Of String, Integer)
            oInvoiceType = New SortedList(Of Integer, String)
            oInvoiceTypeR = New SortedList(Of String, Integer)
            oTaxcategoryType = New SortedList(Of Integer, String)
            oSEAlerts = New SortedList(Of Integer, String)
            oErrorCodes = New SortedList(Of Integer, String)
            oCustomErrors = New SortedList(Of Integer, String)
            oZaglavljeRacuna = New SortedList(Of String, String)
            oExtenzijaRacuna = New SortedList(Of String, String)
            _privateFontCollection = New PrivateFontCollection()
            ' The receipt font: a monospaced face with Cyrillic and its bold (DejaVu Sans Mono, from
            ' Debian's fonts-dejavu-core), which the build puts beside the program.
            For Each sFace As String In {"DejaVuSansMono.ttf", "DejaVuSansMono-Bold.ttf"}
                AddFont(IO.File.ReadAllBytes(IO.Path.Combine(My.Application.Info.DirectoryPath, sFace)))
            Next
            expectedEchoLock = New Object()
            expectedEchoReceived = New Threading.ManualResetEvent(False)
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                Dim serialWatch As New Threading.Thread(AddressOf WatchSerialPorts) With {.IsBackground = True}
                serialWatch.Start()
            End If

            BW = New System.ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}
            AddHandler BW.DoWork, AddressOf BW_DoWork
            AddHandler BW.RunWorkerCompleted, AddressOf BW_RunWorkerCompleted

            xAppContext = New AppContext()
            frmAlert.UiThread = New WindowsFormsSynchronizationContext()
            StartItAll()
            Application.Run(xAppContext)
        End Sub
    End Class
End Module
