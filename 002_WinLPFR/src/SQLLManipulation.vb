Imports System.Data.SQLite
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json

''' <summary>
''' Keeps no database handle between calls: the query methods read Main.LigtPath on each call, so
''' changing that value sends every later call to another database. GetLastNumberESDC can also
''' target a per-device file.
''' </summary>
Public Class SQLLManipulation
    Property Path As String
    ''' <summary>
    ''' Makes sure the SocketIP setting has a value. It returns 2 when the value is already set.
    ''' When it is empty, it writes localhost:8888 into the existing row, copies it into
    ''' Main.SocketIP and returns 1. It returns 0 when a step after opening throws, including when
    ''' no SocketIP row exists, because indexing the first row of an empty table throws.
    ''' </summary>
    Public Function SetDefaultSettings() As Integer
        Dim m_dbConnection As SQLiteConnection
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        ' Open sits before the Try, so a database that cannot be opened raises to the caller
        ' instead of producing 0.
        m_dbConnection.Open()
        Dim dataTable As New DataSet()
        Try
            If m_dbConnection.State = ConnectionState.Open Then
                command = New SQLiteCommand
                With command
                    .Connection = m_dbConnection
                    .CommandType = CommandType.Text
                    .CommandText = "Select Value from Predefinisano where Key='SocketIP'"
                End With
                myTableAdapter = New SQLiteDataAdapter(command)
                ' Fill names the result table StrucneSpreme inside the DataSet. It is the only
                ' table, so the code reads it as Tables(0); the same pattern recurs throughout the
                ' class.
                myTableAdapter.Fill(dataTable, "StrucneSpreme")
                myTableAdapter.Dispose()
                command.Dispose()
                m_dbConnection.Close()

            End If
            ' A NULL Value also lands in this branch, because DBNull.ToString returns an empty
            ' string.
            If dataTable.Tables(0)(0)(0).ToString = "" Then
                Dim ssocket = "localhost:8888"
                m_dbConnection = New SQLiteConnection(Main.LigtPath)
                m_dbConnection.Open()
                Try
                    If m_dbConnection.State = ConnectionState.Open Then
                        Dim commandUPDATE As New SQLiteCommand
                        With commandUPDATE
                            .Connection = m_dbConnection
                            .CommandType = CommandType.Text
                            ' The UPDATE only changes an existing SocketIP row and never inserts
                            ' one; the changes() count that ExecuteScalar returns is not read.
                            .CommandText = "Update Predefinisano Set Value='" & ssocket & "' where Key='SocketIP';SELECT changes();"
                        End With
                        commandUPDATE.ExecuteScalar()
                        commandUPDATE.Dispose()
                        m_dbConnection.Close()
                    End If
                    ' Main.SocketIP takes the default right after the update, so the running
                    ' process uses it even when the connection-state check skipped the write.
                    Main.SocketIP = ssocket
                    Return 1
                Catch ex As Exception
                End Try
            Else
                Return 2
            End If

        Catch ex As Exception

        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Creates the Rekapitulacija table on first use. ParseReceipt calls this before inserting, so
    ''' the table exists by the time Rekapitulacija and RekapitulacijaDelete query it. Errors,
    ''' including a failed CREATE, are swallowed.
    ''' </summary>
    Public Sub CreateProdaja()
        Dim m_dbConnection As SQLiteConnection
        Dim command As SQLiteCommand
        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        Try
            If m_dbConnection.State = ConnectionState.Open Then
                command = New SQLiteCommand
                With command
                    .Connection = m_dbConnection
                    .CommandType = CommandType.Text
                    ' Kolicina and Iznos default to 0. The primary key is built from Number
                    ' together with BrojFI, which fits ParseReceipt numbering its rows 0, 1, 2 and
                    ' so on within one BrojFI.
                    .CommandText = "create table if not exists 'Rekapitulacija' ('Number' text, 'BrojFI' text,'Naziv' text,'Kolicina' numeric default 0,'Iznos' numeric default 0, 'Tip' integer, 'invoiceCounterExtension' text, 'Datum' text,    PRIMARY KEY('Number' ,Number,'BrojFI' ))"
                End With
                command.ExecuteNonQuery()
                command.Dispose()
                m_dbConnection.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the ESDCDate of the Tip 0 RequestsWeb row with the highest rowid. The result starts
    ''' as Now, and that value survives only when the query or its conversion to Date throws, for
    ''' example on a NULL ESDCDate.
    ''' </summary>
    Public Function GetLastDateESDC() As Date
        GetLastDateESDC = Now
        Dim m_dbConnection As SQLiteConnection
        Dim command As SQLiteCommand
        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        Try
            If m_dbConnection.State = ConnectionState.Open Then
                command = New SQLiteCommand
                With command
                    .Connection = m_dbConnection
                    .CommandType = CommandType.Text
                    ' The highest rowid picks the row that AddToWebSaobracaj inserted last, as
                    ' long as rowids keep growing.
                    .CommandText = "Select ESDCDate from RequestsWeb where Tip=0 order by rowid DESC LIMIT 1"
                End With
                GetLastDateESDC = command.ExecuteScalar
                command.Dispose()
                m_dbConnection.Close()
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Returns the newest stored Response, either overall or for one POS request ID, converted from
    ''' XML into JSON. An empty string comes back when no matching row exists.
    ''' </summary>
    Public Function GetLastSignedInvoice(sRequestID As String) As String
        GetLastSignedInvoice = ""
        Dim m_dbConnection As SQLiteConnection
        Dim command As SQLiteCommand
        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        Try
            If m_dbConnection.State = ConnectionState.Open Then
                command = New SQLiteCommand
                With command
                    .Connection = m_dbConnection
                    .CommandType = CommandType.Text
                    ' An empty ID means no filter. Otherwise the ID is bound as a parameter and
                    ' the newest row for it wins.
                    If sRequestID = "" Then
                        .CommandText = "Select Response from RequestsWeb order by rowid DESC LIMIT 1"
                    Else
                        .CommandText = "Select Response from RequestsWeb where POSRequestID=@POSRequestID order by rowid DESC LIMIT 1"
                        .Parameters.AddWithValue("@POSRequestID", sRequestID)
                    End If
                End With
                ' With no matching row, ExecuteScalar returns Nothing and ToString throws; the
                ' inner Catch turns that into the empty default.
                Try
                    GetLastSignedInvoice = command.ExecuteScalar.ToString
                Catch ex As Exception

                End Try
                command.Dispose()
                m_dbConnection.Close()
            End If
        Catch ex As Exception
        End Try
        If GetLastSignedInvoice <> "" Then
            ' This conversion runs outside both Try blocks, so a Response that is not well-formed
            ' XML throws out of the method.
            Dim xnd As New Xml.XmlDocument
            xnd.LoadXml(GetLastSignedInvoice)
            GetLastSignedInvoice = JsonConvert.SerializeXmlNode(xnd)
            ' SerializeXmlNode wraps the result in the root element's name. For a root named root,
            ' as the XML built elsewhere in this class uses, the output is {"root":{...}}.
            ' Dropping the 8 characters {"root": and the final brace leaves just the inner object.
            GetLastSignedInvoice = GetLastSignedInvoice.Substring(8)
            GetLastSignedInvoice = GetLastSignedInvoice.Substring(0, GetLastSignedInvoice.Length - 1)
        End If
    End Function
    ''' <summary>
    ''' Keeps a single last-signed-invoice record: DeleteLSI("") empties LSI first, then the JSON is
    ''' stored with its request ID. AddToWebSaobracaj calls this when both a POS request ID and JSON
    ''' are supplied.
    ''' </summary>
    Public Function SetLastSignedInvoice(sRequestID As String, sJSON As String) As String
        Dim sUID As String = ""
        DeleteLSI("")
        Dim m_dbConnection As SQLiteConnection
        Dim command As SQLiteCommand
        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        Try
            If m_dbConnection.State = ConnectionState.Open Then
                command = New SQLiteCommand
                With command
                    .Connection = m_dbConnection
                    .CommandType = CommandType.Text
                    ' INSERT OR REPLACE with the trailing SELECT changes() makes ExecuteScalar
                    ' return the number of rows written, which goes into sUID. Exceptions from the
                    ' insert are swallowed.
                    .CommandText = "Insert or replace into LSI(JSOn,RequestID) values (@JSOn,@RequestID) ;SELECT changes();"
                    .Parameters.AddWithValue("@JSOn", sJSON)
                    .Parameters.AddWithValue("@RequestID", sRequestID)
                End With
                Try
                    sUID = command.ExecuteScalar.ToString
                Catch ex As Exception

                End Try
                command.Dispose()
                m_dbConnection.Close()
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Returns the ESDCNumber of the newest RequestsWeb row, read either from the main database or
    ''' from a per-device file named after sESDC in the application folder. bESDC limits the search
    ''' to Tip 0 rows.
    ''' </summary>
    Public Function GetLastNumberESDC(Optional bESDC As Boolean = True, Optional sESDC As String = "") As String

        Dim m_dbConnection As SQLiteConnection
        Dim command As SQLiteCommand
        Dim sCon As String = ""
        ' A named device file that does not exist returns an empty string without opening any
        ' database.
        If sESDC <> "" Then
            sCon = "Data Source = " & My.Application.Info.DirectoryPath & "/" & sESDC & ".db"
            If File.Exists(My.Application.Info.DirectoryPath & "\" & sESDC & ".db") Then
            Else
                Return ""
            End If
        Else
            sCon = Main.LigtPath
        End If
        m_dbConnection = New SQLiteConnection(sCon)
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        Try
            If m_dbConnection.State = ConnectionState.Open Then
                command = New SQLiteCommand
                With command
                    .Connection = m_dbConnection
                    .CommandType = CommandType.Text
                    If bESDC = True Then
                        .CommandText = "Select ESDCNumber from RequestsWeb where Tip=0 order by rowid DESC LIMIT 1"
                    Else
                        .CommandText = "Select ESDCNumber from RequestsWeb order by rowid DESC LIMIT 1"
                    End If
                End With
                ' A missing row gives Nothing, and a NULL value fails the String conversion inside
                ' the Try. Both leave the result Nothing, which the check below treats as empty.
                GetLastNumberESDC = command.ExecuteScalar
                command.Dispose()
                m_dbConnection.Close()
            End If
        Catch ex As Exception
        End Try
        ' In VB a Nothing string equals "", so this fallback covers both an empty column and a
        ' missing row. When Main.ESDC_UID is set, a zero-counter number is built from it: UID
        ' ABC123 gives ABC123-ABC123-0. Otherwise the empty string is returned.
        If GetLastNumberESDC = "" Then
            GetLastNumberESDC = ""
            If Main.ESDC_UID = "" Then
                Exit Function
            Else
                GetLastNumberESDC = Main.ESDC_UID & "-" & Main.ESDC_UID & "-" & "0"
            End If

        End If
    End Function
    ''' <summary>
    ''' Removes the sqlite_sequence entry for sTable. SQLite then restarts AUTOINCREMENT numbering
    ''' from the highest rowid still in the table, which means from 1 once the table is empty.
    ''' Returns 0.
    ''' </summary>
    Public Function ResetAutoincrement(sTable As String) As Integer
        Dim m_dbConnection As SQLiteConnection
        Dim command As SQLiteCommand
        ResetAutoincrement = 0
        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "delete from sqlite_sequence where name=@name"
                .Parameters.AddWithValue("@name", sTable)
            End With
            command.ExecuteScalar()
            command.Dispose()
            m_dbConnection.Close()
        End If

    End Function
    ''' <summary>
    ''' Empties FiskalniRacun and then resets its AUTOINCREMENT counter. The delete has to come
    ''' first so that the counter restarts at 1 for the next receipt. Returns 0.
    ''' </summary>
    Public Function DeleteFromFiskalni() As Integer
        Dim m_dbConnection As SQLiteConnection
        Dim command As SQLiteCommand
        DeleteFromFiskalni = 0
        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Delete from FiskalniRacun"
            End With
            command.ExecuteScalar()
            command.Dispose()
            m_dbConnection.Close()
        End If
        ResetAutoincrement("FiskalniRacun")
    End Function
    ''' <summary>
    ''' Returns the next requestID for the current year: the year's highest requestID plus one, or 1
    ''' when the year has no rows, because ifnull maps the NULL max to 0. A highest value of 41
    ''' gives 42.
    ''' </summary>
    Public Function GetMaxEvidencijaRacuna() As Integer
        Dim m_dbConnection As SQLiteConnection
        Dim command As SQLiteCommand
        GetMaxEvidencijaRacuna = 0
        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                ' The year is written into the SQL as an integer literal taken from the current
                ' clock, so the counter starts over each calendar year.
                .CommandText = "select ifnull(max(requestID),0)+1 as max from EvidencijaRacuna where Godina=" & Now.Year
            End With
            GetMaxEvidencijaRacuna = command.ExecuteScalar()
            command.Dispose()
            m_dbConnection.Close()
        End If
    End Function
    ''' <summary>
    ''' Logs one exchange in Saobracaj. The raw buffer is decoded as UTF-16 text (Encoding.Unicode),
    ''' and the timestamp is stored as CStr(Now), so its format follows the current culture. Returns
    ''' 0.
    ''' </summary>
    Public Function AddToSaobracaj(sName As String, bBuffer() As Byte) As Integer
        Dim m_dbConnection As SQLiteConnection
        Dim command As SQLiteCommand
        AddToSaobracaj = 0
        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Insert into Saobracaj(FriendlyName,Command,Datum) values(@FriendlyName,@Command,@Datum)"
                .Parameters.AddWithValue("@FriendlyName", sName)
                .Parameters.AddWithValue("@Command", System.Text.Encoding.Unicode.GetString(bBuffer))
                .Parameters.AddWithValue("@Datum", CStr(Now))
            End With
            command.ExecuteScalar()
            command.Dispose()
            m_dbConnection.Close()
        End If
    End Function
    ''' <summary>
    ''' Builds an ASCII reply from the Command 52 rows of FiskalniRacun. The reply is a 10-digit
    ''' remaining amount followed by one +NNNNNNNNN total per tax rate, in the enumeration order of
    ''' Main.oTaxRates keys.
    ''' </summary>
    Public Function Medjuzbir() As Byte()

        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim oSaobracaj As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            Dim command As New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select * from FiskalniRacun where Command=52"
            End With
            Dim myTableAdapter As New SQLiteDataAdapter(command)
            myTableAdapter.Fill(oSaobracaj, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Dim oRacunuOve As New SortedList(Of String, Decimal), oporez As New SortedList(Of String, Decimal)
        ' oporez is keyed by the values of Main.oTaxRates and starts every rate at 0, so rates
        ' with no items still appear in the output as zeros.
        For Each s In Main.oTaxRates.Keys
            oRacunuOve.Add(s, 0)
            oporez.Add(Main.oTaxRates(s), 0)
        Next
        For Each row As DataRow In oSaobracaj.Tables(0).Rows
            Dim xrequest As New XmlDocument
            ' Each stored item JSON is wrapped as {'root': ...} so JsonConvert can turn it into
            ' XML with a single root. A labels array such as ['A','N'] becomes several labels
            ' elements, and only the first label receives the item's totalAmount.
            xrequest.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & row("JSON") & "}").OuterXml)
            ' The first label must be one of the values of Main.oTaxRates. Any other label makes
            ' the SortedList indexer throw KeyNotFoundException.
            oporez(xrequest.GetElementsByTagName("labels")(0).InnerText) += xrequest.GetElementsByTagName("totalAmount")(0).InnerText
        Next


        Dim sVrednosti = ""
        For Each s In Main.oTaxRates.Keys
            ' The custom format 000000000 rounds to a whole number and zero-pads it to nine
            ' digits, so a total of 123.45 becomes +000000123.
            sVrednosti += ",+" & Convert.ToDouble(oporez(Main.oTaxRates(s))).ToString("000000000")
        Next
        ' GetPreostalo is formatted with two decimals, both comma and dot are stripped, ten zeros
        ' are prepended, and the double reverse keeps the last ten characters. 1234.50 formatted
        ' as 1,234.50 becomes 123450, then 0000000000123450, then 0000123450, giving for example
        ' 0000123450,+000000123,+000000000.
        sVrednosti = StrReverse(StrReverse("0000000000" & (FormatNumber(GetPreostalo, 2).ToString.Replace(",", "").Replace(".", ""))).Substring(0, 10)) & sVrednosti
        Medjuzbir = System.Text.ASCIIEncoding.ASCII.GetBytes(sVrednosti)



    End Function
    ''' <summary>
    ''' With a file list, returns an in-memory table of FileName plus a 1-based ID in list order,
    ''' without touching the database. Without one, returns every Neposlato row, highest ID first.
    ''' </summary>
    Public Function GetNeposlateFajlove(Optional oListOfFiles As List(Of String) = Nothing) As DataTable
        If oListOfFiles IsNot Nothing Then
            Dim dtx As New DataTable
            dtx.Columns.Add("FileName", GetType(String))
            dtx.Columns.Add("ID", GetType(Integer))
            Dim ix As Integer = 1
            For Each s In oListOfFiles
                Dim dr = dtx.NewRow
                dr(0) = s
                dr(1) = ix
                ix += 1
                dtx.Rows.Add(dr)
            Next

            Return dtx
        End If

        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dtNeposlato As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select * from Neposlato  order by ID desc"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dtNeposlato, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Return dtNeposlato.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the Request column of the RequestsWeb rows whose Response equals -1.
    ''' </summary>
    Public Function GetNeposlateESDC() As DataTable
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dtNeposlato As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select Request from RequestsWeb where Response=-1"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dtNeposlato, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Return dtNeposlato.Tables(0)
    End Function
    ''' <summary>
    ''' Deletes data older than seven days from Rekapitulacija and RequestsWeb. sdate1 starts empty,
    ''' so the cutoff is always today minus seven days, written as yyyyMMdd.
    ''' </summary>
    Public Sub RekapitulacijaDelete()
        Dim sdate1 = ""
        If sdate1 = "" Then
            Dim sd = Now.AddDays(-7)
            ' Zero-padding the month and day makes the eight-digit string sort as text in date
            ' order. The string comparisons in both DELETEs rely on this.
            sdate1 = sd.Year & sd.Month.ToString("00") & sd.Day.ToString("00")
        End If

        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dtArtikli As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                ' ParseReceipt writes Datum in the same yyyyMMdd form. Rows dated exactly on the
                ' cutoff day are kept, because the test is strictly less than.
                .CommandText = "Delete from Rekapitulacija where Datum<'" & sdate1 & "'"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            ' The DELETE runs through Fill, which executes it and leaves an empty DataSet; no
            ' count is read.
            myTableAdapter.Fill(dtArtikli, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If

        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        dtArtikli = New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                ' ESDCDate is expected to start with a yyyy-MM-dd date. Its first ten characters
                ' with the dashes removed give yyyyMMdd, which compares directly with the cutoff.
                .CommandText = "delete  from RequestsWeb where replace(substr(RequestsWeb.ESDCDate,1,10),'-','')<'" & sdate1 & "'"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dtArtikli, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
    End Sub
    ''' <summary>
    ''' Builds the summary JSON for a date range. It holds items and tax amounts grouped per invoice
    ''' counter extension, a receipt count per extension, and a printable journal sized to
    ''' Main.iPrintLineLength. Empty dates default to today as yyyyMMdd.
    ''' </summary>
    Public Function Rekapitulacija(sdate1 As String, sDate2 As String, iTip As Integer)
        If sdate1 = "" Then
            sdate1 = Now.Year & Now.Month.ToString("00") & Now.Day.ToString("00")
        End If
        If sDate2 = "" Then
            sDate2 = Now.Year & Now.Month.ToString("00") & Now.Day.ToString("00")
        End If
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        Dim dts As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            Dim command As New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                ' Grouping by extension, Tip, name and unit price sums the quantities of one
                ' article sold at one price across receipts. Ordering by Tip puts the Tip 0 item
                ' rows before the Tip 1 tax rows that ParseReceipt writes.
                .CommandText = "SELECT invoiceCounterExtension, Tip, Naziv, Iznos, ROUND(Sum(Kolicina),4) AS SumOfKolicina FROM Rekapitulacija WHERE Datum between @Date1 and @Date2 GROUP BY invoiceCounterExtension, Tip, Naziv, Iznos order by Tip,Naziv"
                .Parameters.AddWithValue("@Date1", sdate1)
                .Parameters.AddWithValue("@Date2", sDate2)
            End With
            Dim myTableAdapter As New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dts, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Dim dictStavke As New SortedList(Of String, String)
        Dim dictPorez As New SortedList(Of String, String)
        Dim dictStavkePrint As New SortedList(Of String, String)
        Dim dictPorezPrint As New SortedList(Of String, String)
        Dim dicdIznos As New SortedList(Of String, Decimal)
        Dim dicdIznosPorez As New SortedList(Of String, Decimal)
        Dim sStavke = ""
        Dim sStavkePorez = ""
        Dim dSuma = 0D
        Dim sRedNeg = ""
        Dim s2 = ""
        Dim sNazivArtikla As String = ""
        Dim iPrintLineLen As Integer = Main.iPrintLineLength
        Dim iStandardCenaLen As Integer = 0
        Dim iStandardKorLen As Integer = 0
        Dim iPocetakCena As Integer = 0
        Dim iKraj As Integer = 0
        Dim iLenPrintCena As Integer = 0
        For Each rowx As DataRow In dts.Tables(0).Rows
            Dim ix As Integer = 0
            ' For each supported width, the unit price, quantity and total fields add up to the
            ' line width: 10+8+14 for 32, 13+9+14 for 36, 12+12+16 for 40 and 16+13+19 for 48. Any
            ' other line length leaves every width at 0.
            Select Case iPrintLineLen
                Case 32
                    iLenPrintCena = 10
                    iStandardKorLen = 8
                    iStandardCenaLen = 14
                    iPocetakCena = 18
                    iKraj = 33
                Case 36
                    iLenPrintCena = 13
                    iStandardKorLen = 9
                    iStandardCenaLen = 14
                    iPocetakCena = 33
                    iKraj = 37
                Case 40
                    iLenPrintCena = 12
                    iStandardKorLen = 12
                    iStandardCenaLen = 16
                    iPocetakCena = 24
                    iKraj = 41
                Case 48
                    iLenPrintCena = 16
                    iStandardKorLen = 13
                    iStandardCenaLen = 19
                    iPocetakCena = 29
                    iKraj = 48
            End Select

            If rowx("Tip") = 0 Then
                sNazivArtikla = ""
                ' The name is padded using the full line width as its size. The price, quantity
                ' and total are then appended directly after it.
                sNazivArtikla &= Manipulation.MyPadLeftOverflow(rowx("Naziv"), iPrintLineLen, iPrintLineLen, ContentAlignment.MiddleRight)


                ' The line total is the summed quantity times the unit price: 2.5 at 120 gives
                ' 300.
                Dim dsum As Decimal = (rowx("SumOfKolicina") * rowx("Iznos"))

                Dim [single] = CStr(Main.SetNumebrFormatSR(rowx("Iznos")).PadLeft(iLenPrintCena))
                ix = 0
                ' A price wider than its field gets a line break after it. The quantity that
                ' follows is then indented by ix, which equals the price field width for the
                ' current line length.
                If [single].Length > iLenPrintCena Then
                    [single] &= vbCrLf
                    Select Case iPrintLineLen
                        Case 32
                            ix = 10
                        Case 36
                            ix = 13
                        Case 40
                            ix = 12
                        Case 48
                            ix = 16
                    End Select
                Else
                    ix = 0

                End If
                ' # marks the gap between price and quantity, and ! marks the gap between quantity
                ' and total. Both are placeholders, replaced below once it is known whether the
                ' values fit their fields.
                Dim b As String = sNazivArtikla & [single] & "#"

                b &= Main.SetNumebrFormatSR(FormatNumber(rowx("SumOfKolicina"), 3)).PadLeft(iStandardKorLen) & "!"
                sNazivArtikla = b & Main.SetNumebrFormatSR(FormatNumber(dsum)).PadLeft(iStandardCenaLen)
                sNazivArtikla = sNazivArtikla & vbCrLf
                If FormatNumber(rowx("SumOfKolicina"), 3).Length > iStandardKorLen Then
                    ' When the quantity does not fit, # becomes a line break plus enough spaces
                    ' for the quantity to end at column iPocetakCena.
                    sNazivArtikla = sNazivArtikla.Replace("#", vbCrLf & Space(iPocetakCena - Main.SetNumebrFormatSR(FormatNumber(rowx("SumOfKolicina"), 3)).Length))
                Else
                    sNazivArtikla = sNazivArtikla.Replace("#", Space(ix))

                End If
                If FormatNumber(dsum, 3).Length > iStandardCenaLen Then
                    ' An over-wide total likewise moves to its own line, padded to end at iKraj;
                    ' otherwise the ! is simply removed.
                    sNazivArtikla = sNazivArtikla.Replace("!", vbCrLf & Space(iKraj - Main.SetNumebrFormatSR(FormatNumber(dsum, 3)).Length))

                Else
                    sNazivArtikla = sNazivArtikla.Replace("!", "")

                End If

                ' Three parallel SortedLists keyed by extension collect the JSON item fragments,
                ' the print text and the running amount. Each JSON fragment starts with a comma,
                ' which Substring(1) strips when the list is closed.
                If dictStavke.ContainsKey(rowx("invoiceCounterExtension")) Then
                    dictStavke.Item(rowx("invoiceCounterExtension")) = dictStavke.Item(rowx("invoiceCounterExtension")) & ",{'name':'" & rowx("Naziv") & "', 'UnitPrice':" & rowx("Iznos") & ",'Quantity':" & rowx("SumOfKolicina") & "}"
                    dictStavkePrint.Item(rowx("invoiceCounterExtension")) = dictStavkePrint.Item(rowx("invoiceCounterExtension")) & sNazivArtikla
                    dicdIznos.Item(rowx("invoiceCounterExtension")) += dsum

                Else
                    dictStavke.Add(rowx("invoiceCounterExtension"), ",{'name':'" & rowx("Naziv") & "', 'UnitPrice':" & rowx("Iznos") & ",'Quantity':" & rowx("SumOfKolicina") & "}")
                    dictStavkePrint.Add(rowx("invoiceCounterExtension"), sNazivArtikla)
                    dicdIznos.Add(rowx("invoiceCounterExtension"), dsum)

                End If

            End If
            If rowx("Tip") = 1 Then

                sNazivArtikla = ""
                ' A tax line has the label on the left and its amount, with two decimals,
                ' right-aligned to fill the rest of the print line.
                sNazivArtikla &= Manipulation.MyPadRight(rowx("Naziv"), rowx("Naziv").Length) & Manipulation.MyPadLeft(Main.SetNumebrFormatSR(FormatNumber(rowx("SumOfKolicina"), 2)), iPrintLineLen - rowx("Naziv").Length) & vbCrLf
                dSuma += rowx("SumOfKolicina")

                If dictPorez.ContainsKey(rowx("invoiceCounterExtension")) Then
                    ' Passing TriState.False for digit grouping keeps thousands separators out of
                    ' the JSON Amount.
                    dictPorez.Item(rowx("invoiceCounterExtension")) = dictPorez.Item(rowx("invoiceCounterExtension")) & ",{'label':'" & rowx("Naziv") & "', 'Amount':" & FormatNumber(rowx("SumOfKolicina"), 2, , , TriState.False) & "}"
                    dictPorezPrint.Item(rowx("invoiceCounterExtension")) = dictPorezPrint.Item(rowx("invoiceCounterExtension")) & sNazivArtikla

                    dicdIznosPorez.Item(rowx("invoiceCounterExtension")) += rowx("SumOfKolicina")
                Else
                    dictPorez.Add(rowx("invoiceCounterExtension"), ",{'label':'" & rowx("Naziv") & "', 'Amount':" & FormatNumber(rowx("SumOfKolicina"), 2, , , TriState.False) & "}")
                    dictPorezPrint.Add(rowx("invoiceCounterExtension"), sNazivArtikla)
                    dicdIznosPorez.Add(rowx("invoiceCounterExtension"), rowx("SumOfKolicina"))
                End If


            End If

        Next

        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        dts = New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            Dim command As New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                ' Counts receipts per extension. Each distinct pair of extension and BrojFI forms
                ' one group, so one row comes back per receipt and the loop below counts them.
                .CommandText = "SELECT invoiceCounterExtension FROM Rekapitulacija GROUP BY invoiceCounterExtension, BrojFI HAVING Datum between @Date1 and @Date2"
                .Parameters.AddWithValue("@Date1", sdate1)
                .Parameters.AddWithValue("@Date2", sDate2)
            End With
            Dim myTableAdapter As New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dts, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Dim dictExtDoc As New SortedList(Of String, Integer)
        ' dictExtDoc is seeded with 0 for every value in Main.oExtenzijaRacuna. Any extension read
        ' back must be one of those values, otherwise the indexer throws KeyNotFoundException.
        For Each s In Main.oExtenzijaRacuna.Keys
            dictExtDoc.Add(Main.oExtenzijaRacuna(s), 0)
        Next
        For Each rowX As DataRow In dts.Tables(0).Rows
            dictExtDoc(rowX(0)) += 1
        Next
        Dim sVratiti = ""
        ' Every extension that has item rows also needs tax rows, because dictPorez(x) is read for
        ' each key in dictStavke.
        For Each x In dictStavke.Keys
            sStavke = "'Items':[" & dictStavke(x).Substring(1) & "]"
            sStavkePorez = "'TaxItems':[" & dictPorez(x).Substring(1) & "]"
            sVratiti &= ",{'invoiceCounterExtension':'" & x & "','receipts':" & dictExtDoc(x) & ", " & sStavke & "," & sStavkePorez & "}"
        Next
        ' The journal starts with a centred heading. Then, per extension, it has a dashed
        ' separator, a header with the receipt count, the items, a total line, the tax lines and
        ' the tax total. SortedList keys are unique, so the s2 check prints each header once.
        sRedNeg = Manipulation.MyPadCeneter("РЕКАПИТУЛАЦИЈА", iPrintLineLen) & vbCrLf
        s2 = ""
        For Each key As String In dictStavkePrint.Keys
            If key <> s2 Then
                s2 = key
                sRedNeg &= Manipulation.PadCentar("", iPrintLineLen, "-"c) & vbCrLf
                ' The count is right-aligned to the line width minus 2, which fills exactly one
                ' line for a two-character key.
                sRedNeg &= key & Manipulation.MyPadLeft("рачуна:" & dictExtDoc(key), iPrintLineLen - 2) & vbCrLf
                sRedNeg &= Manipulation.PadCentar("", iPrintLineLen, "-"c) & vbCrLf
            End If
            sRedNeg &= dictStavkePrint(key)
            sRedNeg &= Manipulation.PadCentar("", iPrintLineLen, "-"c) & vbCrLf
            ' The 7-character label plus an amount padded to iPrintLineLen - 7 fills exactly one
            ' print line.
            sRedNeg &= "УКУПНО:" & Manipulation.MyPadLeft(Main.SetNumebrFormatSR(FormatNumber(dicdIznos(key), 2)), iPrintLineLen - 7) & vbCrLf
            sRedNeg &= Manipulation.PadCentar("", iPrintLineLen, "-"c) & vbCrLf

            sRedNeg &= dictPorezPrint(key)
            sRedNeg &= Manipulation.PadCentar("", iPrintLineLen, "-"c) & vbCrLf
            sRedNeg &= "УКУПНО:" & Manipulation.MyPadLeft(Main.SetNumebrFormatSR(FormatNumber(dicdIznosPorez(key), 2)), iPrintLineLen - 7) & vbCrLf
        Next
        ' The journal's CRLFs become the two-character escape \r\n so the whole text fits into one
        ' JSON string. At least one item row is needed, otherwise Substring(1) on the empty string
        ' throws.
        sVratiti = "{'__napomena__':'LPFR store data for maximum of seven days' ,'recap':[" & sVratiti.Substring(1) & "],'journal':'" & sRedNeg.Replace(vbCrLf, "\r\n") & "'}"

        ' The JSON is assembled with single quotes and converted to double quotes in one pass at
        ' the end, so any apostrophe inside names is converted too.
        Return sVratiti.Replace("'", """")

    End Function

    ''' <summary>
    ''' Stores one request/response pair in RequestsWeb and returns the new rowid. It may then print
    ''' the pair in the background and record the last signed invoice.
    ''' </summary>
    Public Function AddToWebSaobracaj(sRq As String, sRp As String, ESDCNumber As String, iTip As Integer, sSDCDate As String, Optional POSRequestID As String = "", Optional sJSON As String = "") As Integer
        Dim m_dbConnection As SQLiteConnection
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        Dim dataTable As New DataSet()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                ' iTip is written into the SQL as an integer literal, while the text values are
                ' bound parameters. The chained SELECT last_insert_rowid() makes Fill return the
                ' new key, which is read at the end of the method.
                .CommandText = "Insert into RequestsWeb(Request,Response,ESDCNumber,Tip,ESDCDate,PosRequestID) values(@Request,@Response,@ESDCNumber," & iTip & ",@ESDCDate,@PosRequestID);SELECT last_insert_rowid()"
                .Parameters.AddWithValue("@Request", sRq)
                .Parameters.AddWithValue("@Response", sRp)
                .Parameters.AddWithValue("@ESDCNumber", ESDCNumber)
                .Parameters.AddWithValue("@ESDCDate", sSDCDate)
                .Parameters.AddWithValue("@PosRequestID", POSRequestID)
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dataTable, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Try
            If Main._XPOS.Trim <> "" Then
                ' Printing starts only when Main._XPOS matches an installed printer name, compared
                ' trimmed and case-insensitively.
                If Drawing.Printing.PrinterSettings.InstalledPrinters.Cast(Of String)().Any(Function(name) Main._XPOS.ToUpper.Trim = name.ToUpper.Trim) Then
                    Dim PObj = New Main.MyPrint With {.iLen = Main.iPrintLineLength}
                    ' The print job runs on its own thread and is not awaited, so the method
                    ' returns before printing finishes. Errors raised while starting it are
                    ' swallowed; errors inside the thread never reach this method.
                    Dim imThread = New Threading.Thread(New Threading.ThreadStart(Sub() PObj.MainPrint("", sRq, sRp)))
                    imThread.Start()
                End If
            End If
        Catch ex As Exception
        End Try
        ' Both the POS request ID and the JSON must be non-empty for the LSI record to be
        ' replaced.
        If POSRequestID <> "" And sJSON <> "" Then
            SetLastSignedInvoice(POSRequestID, sJSON)
        End If
        ' The first cell of the Fill result is the rowid that last_insert_rowid() produced for
        ' this insert.
        AddToWebSaobracaj = dataTable.Tables(0)(0)(0)

    End Function

    ''' <summary>
    ''' Empties RequestsWeb, then deletes its sqlite_sequence entry so that new rows number from 1
    ''' again. The same connection object is closed and reopened for the second statement. Returns
    ''' 0.
    ''' </summary>
    Public Function DeleteAllFromWebSaobracaj() As Integer
        Dim m_dbConnection As SQLiteConnection
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        DeleteAllFromWebSaobracaj = 0
        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Delete from RequestsWeb"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dataTable, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        m_dbConnection.Open()
        dataTable = New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "DELETE FROM sqlite_sequence WHERE name = 'RequestsWeb'"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dataTable, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
    End Function
    ''' <summary>
    ''' Deletes the RequestsWeb row whose Number equals iNumber. Returns 0.
    ''' </summary>
    Public Function DeleteFromWebSaobracaj(iNumber As Integer) As Integer
        Dim m_dbConnection As SQLiteConnection
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        DeleteFromWebSaobracaj = 0
        m_dbConnection = New SQLiteConnection(Main.LigtPath)
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Delete from RequestsWeb where Number=" & iNumber
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dataTable, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
    End Function
    ''' <summary>
    ''' Returns the Value stored under sKey in Predefinisano. It returns an empty string when the
    ''' key is absent or the value is NULL, since both cases throw inside the Try.
    ''' </summary>
    Public Function GetPredefinisanoSingle(sKey As String) As String
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim dtPredef As New DataSet
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select Value from Predefinisano where Key=@Key"
                .Parameters.AddWithValue("@Key", sKey)
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dtPredef, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Try
            GetPredefinisanoSingle = dtPredef.Tables(0)(0)(0)
        Catch
            GetPredefinisanoSingle = ""
        End Try
    End Function
    ''' <summary>
    ''' Returns every Predefinisano row as a DataTable.
    ''' </summary>
    Public Function GetPredefinisano() As DataTable
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dataTable As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select * from Predefinisano"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dataTable, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Return dataTable.Tables(0)
    End Function
    ''' <summary>
    ''' Returns every Notifications row as a DataTable.
    ''' </summary>
    Public Function GetNotifications() As DataTable
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dataTable As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select * from Notifications"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dataTable, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Return dataTable.Tables(0)
    End Function
    ''' <summary>
    ''' Returns every Artikli row as a DataTable.
    ''' </summary>
    Public Function GetArtikle(sNaziv As String) As DataTable
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dtArtikli As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select * from Artikli"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dtArtikli, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Return dtArtikli.Tables(0)
    End Function
    ''' <summary>
    ''' Builds an ASCII article record for one PLU in the form
    ''' P&lt;PLU&gt;,&lt;rate&gt;,&lt;price&gt;,0.00,0.00,,&lt;name padded to 22 characters&gt;. The
    ''' bytes from Main.StatusBytes are appended after it.
    ''' </summary>
    Public Function GetSingleArtikleLikeRegister(iPLU As Integer) As Byte()
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dtArtikli As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select * from Artikli where PLU=" & iPLU
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dtArtikli, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Dim sVraceno = ""
        If dtArtikli.Tables(0).Rows.Count = 1 Then
            ' FormatNumber with -1 uses the regional default number of decimals, and commas are
            ' removed afterwards. Under a culture with comma grouping and two default decimals,
            ' PLU 5 at 1234.5 with rate A gives P5,A,1234.50,0.00,0.00,, and the name. Space
            ' throws for a name longer than 22 characters.
            sVraceno = "P" & iPLU & "," & dtArtikli.Tables(0)(0)("Stopa") & "," & FormatNumber(dtArtikli.Tables(0)(0)("Cena"), -1).Replace(",", "") & ",0.00,0.00," & "," & dtArtikli.Tables(0)(0)("Naziv") & Space(22 - Len(dtArtikli.Tables(0)(0)("Naziv")))
        Else
            ' When the PLU matches zero or several rows, a fixed record with rate A, price 10.00
            ' and name TEST is used instead.
            sVraceno = "P" & iPLU & ",A,10.00,0.00,0.00,,TEST" & Space(22 - Len("TEST"))
        End If
        Dim myByte = System.Text.ASCIIEncoding.ASCII.GetBytes(sVraceno)

        Return Main.MergeTwoArrays(myByte, Main.StatusBytes())
    End Function
    ''' <summary>
    ''' Returns an Artikal for the PLU, filled from the single matching row. With zero or several
    ''' matches, the object keeps the values passed to its constructor.
    ''' </summary>
    Public Function GetSingleArtikleFromDB(iPLU As Integer) As Artikal
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dtArtikli As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select * from Artikli where PLU=" & iPLU
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dtArtikli, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Dim sVraceno = ""
        GetSingleArtikleFromDB = New Artikal(iPLU, "", -100, "")


        If dtArtikli.Tables(0).Rows.Count = 1 Then
            GetSingleArtikleFromDB.dCena = dtArtikli.Tables(0)(0)("Cena")
            GetSingleArtikleFromDB.sStopa = dtArtikli.Tables(0)(0)("Stopa")
            GetSingleArtikleFromDB.sNaziv = dtArtikli.Tables(0)(0)("Naziv")
        End If
    End Function
    ''' <summary>
    ''' Works from the Iznos sums per Command above 50. With exactly two Command values it returns
    ''' the first sum minus the second, so 500 and 300 give 200. With one group it returns that sum,
    ''' with none 0, and with three or more only the first group's sum.
    ''' </summary>
    Public Function GetPreostalo() As Decimal
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim ddsPreostalo As New DataSet
        Dim dPreostalo = 0D
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "select Command, sum(iznos) from FiskalniRacun group by Command having Command>50 order by Command"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(ddsPreostalo, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        If ddsPreostalo.Tables(0).Rows.Count = 2 Then
            dPreostalo = ddsPreostalo.Tables(0)(0)(1) - ddsPreostalo.Tables(0)(1)(1)
        Else
            Try
                dPreostalo = ddsPreostalo.Tables(0)(0)(1)
            Catch
                dPreostalo = 0
            End Try
        End If
        Return dPreostalo
    End Function
    ''' <summary>
    ''' Returns the summed Iznos of the Command 52 rows, or 0 when there are none.
    ''' </summary>
    Public Function IznosRacuna() As Decimal
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim ddsPreostalo As New DataSet
        Dim dPreostalo = 0D
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "select sum(iznos) from FiskalniRacun group by Command having Command=52"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(ddsPreostalo, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        If ddsPreostalo.Tables(0).Rows.Count = 1 Then
            Return ddsPreostalo.Tables(0)(0)(0)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Maps each Eng value of TaxRatesEng to the decimal in the table's second column. A duplicate
    ''' Eng value makes Add throw.
    ''' </summary>
    Public Function GetTaxRatesPortal() As SortedList(Of String, Decimal)
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim dts As New DataSet
        m_dbConnection.Open()
        Dim command As SQLiteCommand
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select * from TaxRatesEng"
            End With
            Dim myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dts, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Dim dict As New SortedList(Of String, Decimal)
        For Each r As DataRow In dts.Tables(0).Rows
            dict.Add(r("Eng"), r(1))
        Next
        Return dict
    End Function
    ''' <summary>
    ''' Returns every Audits row as a DataTable.
    ''' </summary>
    Public Function GetAudits() As DataTable
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dtNotifications As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select * from Audits"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dtNotifications, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()

        End If
        Return dtNotifications.Tables(0)
    End Function
    ''' <summary>
    ''' Packs Name, Type and RateID for each Eng label into one string joined by #. Name X, Type 1
    ''' and RateID 3 give X#1#3, for callers to split.
    ''' </summary>
    Public Function GetTaxRatesPortalElse() As SortedList(Of String, String)

        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dts As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select * from TaxRatesEng"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dts, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Dim dict As New SortedList(Of String, String)
        For Each r As DataRow In dts.Tables(0).Rows
            dict.Add(r("Eng"), r("Name") & "#" & r("Type") & "#" & r("RateID"))
        Next
        Return dict

    End Function
    Public Function GetTaxRatesPortalCategoryID() As SortedList(Of String, Integer)

        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dts As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select Eng,CategoryID from TaxRatesEng"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dts, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Dim dict As New SortedList(Of String, Integer)
        For Each r As DataRow In dts.Tables(0).Rows
            ' The column is selected as CategoryID but read as CategoryId. DataRow lookup by name
            ' falls back to a case-insensitive match, so both refer to the same column.
            dict.Add(r("Eng"), r("CategoryId"))
        Next
        Return dict

    End Function
    ''' <summary>
    ''' Maps the first column of TaxRates to its Eng value. A duplicate key in that first column
    ''' makes Add throw.
    ''' </summary>
    Public Function GetTaxRates() As SortedList(Of String, String)

        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dts As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select * from TaxRates"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dts, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Dim dict As New SortedList(Of String, String)
        For Each r As DataRow In dts.Tables(0).Rows
            dict.Add(r(0), r("Eng"))
        Next
        Return dict

    End Function

    ''' <summary>
    ''' Returns groupId from the first TaxRatesEng row. It returns -1 when the table is empty or the
    ''' value cannot be read or converted.
    ''' </summary>
    Public Function TaxGroupRevision() As Integer
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        Dim dts As New DataSet
        m_dbConnection.Open()
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select * from TaxRatesEng"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dts, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        Try
            If dts.Tables(0).Rows.Count = 0 Then Return -1
            Return dts.Tables(0).Rows(0)("groupId")
        Catch
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns, as text, the Command of the first row the query yields. An empty table gives
    ''' Nothing, which CInt turns into 0, so the result is "0".
    ''' </summary>
    Public Function GetLastFromFiskalniRacun() As String
        Dim i As Integer = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select Command from FiskalniRacun LIMIT 1"
            End With
            i = CInt(command.ExecuteScalar)
            command.Dispose()
            m_dbConnection.Close()
        End If
        Return CStr(i)

    End Function
    ''' <summary>
    ''' Builds receipt JSON. Without an argument, it fills a template from FiskalniRacun rows. With
    ''' one, it parses the JSON, maps the numeric invoice, transaction and payment type codes
    ''' through maps on Main, and returns the converted JSON.
    ''' </summary>
    Public Function CreateReceipt(Optional sXML As String = "") As String
        ' #, %, ! and @ are placeholders for the cashier, the invoice type, the payment list and
        ' the item list.
        Dim sReturn = "{ ""cashier"":""#"", ""invoiceType"": ""%"", ""transactionType"": ""Sale"", ""payment"": [!],""PAC"": """ & Main._CertificatePAC & """, ""Items"": [@]}"
        Dim m_dbConnection As SQLiteConnection
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        If sXML = "" Then
            m_dbConnection = New SQLiteConnection(Main.LigtPath)
            Dim dtFiskal As New DataSet
            m_dbConnection.Open()
            If m_dbConnection.State = ConnectionState.Open Then
                command = New SQLiteCommand
                With command
                    .Connection = m_dbConnection
                    .CommandType = CommandType.Text
                    .CommandText = "Select * from FiskalniRacun"
                End With
                myTableAdapter = New SQLiteDataAdapter(command)
                myTableAdapter.Fill(dtFiskal, "StrucneSpreme")
                myTableAdapter.Dispose()
                command.Dispose()
                m_dbConnection.Close()
            End If
            Dim sPayment = ""
            Dim sItems = ""
            For Each row As DataRow In dtFiskal.Tables(0).Rows
                ' A Command 48 row supplies the cashier, Command 52 rows the items and Command 53
                ' rows the payments. Items and payments are joined with a leading comma before
                ' each entry.
                If row("Command") = 48 Then
                    sReturn = sReturn.Replace("#", row("JSON"))
                End If
                If row("Command") = 52 Then
                    sItems &= "," & row("JSON")
                End If
                If row("Command") = 53 Then
                    sPayment &= "," & row("JSON")
                End If
            Next

            ' Substring(1) drops each leading comma, so at least one 52 row and one 53 row must
            ' exist, or it throws on the empty string. The cashier placeholder is replaced inside
            ' the loop, before the payment and item placeholders.
            Return sReturn.Replace("!", sPayment.Substring(1)).Replace("@", sItems.Substring(1)).Replace("%", "Normal")
        Else
            Dim xd As New Xml.XmlDocument
            sXML = "{'cashier':'1','invoiceType':0,'transactionType':0,'payment' : [{'amount':1009.00,'paymentType':'1'}],'options':{'omitQRCodeGen':1,'omitTextualRepresentation':1},'items': [{'name':'donca1','quantity':1.0000,'unitPrice':109.0000,'labels':['A','N'],'totalAmount':109.0000},{'name':'donca2','quantity':1.0000,'unitPrice':109.0000,'labels':['A'],'totalAmount':109.0000}]}"
            ' Wrapping the JSON in {'root': ...} gives the XML a single root element.
            ' ChildNodes(0) is that root, so its serialized form {"root":{...}} is trimmed by 8
            ' leading characters and the final brace, leaving the inner object.
            xd.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & sXML & "}").OuterXml)
            ' Each code is read as an integer and used as the key into Main.oInvoiceType,
            ' Main.oTransactionType or Main.oPaymentType. Each payment is mapped the same way, by
            ' position.
            xd.GetElementsByTagName("invoiceType")(0).InnerText = Main.oInvoiceType(CInt(xd.GetElementsByTagName("invoiceType")(0).InnerText))
            xd.GetElementsByTagName("transactionType")(0).InnerText = Main.oTransactionType(CInt(xd.GetElementsByTagName("transactionType")(0).InnerText))
            For iC = 0 To xd.GetElementsByTagName("paymentType").Count - 1
                xd.GetElementsByTagName("paymentType")(iC).InnerText = Main.oPaymentType(CInt(xd.GetElementsByTagName("paymentType")(iC).InnerText))
            Next
            sReturn = JsonConvert.SerializeXmlNode(xd.ChildNodes(0))
            sReturn = sReturn.Substring(8)
            sReturn = sReturn.Substring(0, sReturn.Length - 1)
            Return sReturn
        End If


    End Function
    ''' <summary>
    ''' Appends one FiskalniRacun row and returns the changes() count, which is 1 after a successful
    ''' insert. Commas and apostrophes are removed from sCommandB before it is stored, and the
    ''' counter iC is written as an integer literal.
    ''' </summary>
    Public Function AddToFiskalniRacun(sCommand As String, sCommandB As String, iC As Integer, dIznos As Decimal, Optional sJSON As String = "") As Integer
        AddToFiskalniRacun = 0
        sCommandB = sCommandB.Replace(",", "")
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Insert into FiskalniRacun(Command,CommandB,Counter,Iznos,JSON) values (@Command,@CommandB," & iC & ",@Iznos,@JSON) ;SELECT changes();"
                .Parameters.AddWithValue("@Iznos", dIznos)
                .Parameters.AddWithValue("@Command", sCommand)
                .Parameters.AddWithValue("@CommandB", sCommandB.Replace("'", ""))
                .Parameters.AddWithValue("@JSON", sJSON)
            End With
            AddToFiskalniRacun = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If

    End Function
    ''' <summary>
    ''' Parses a register article string. After the first character is dropped, the rate is the
    ''' character at index 1, the PLU is the text before the first comma, the price is the third
    ''' comma field, and the name is the sixth, trimmed and without apostrophes. Too few fields
    ''' throws IndexOutOfRangeException before the database is opened.
    ''' </summary>
    Public Function AddArticleFromRegister(sCommand As String) As Integer
        sCommand = sCommand.Substring(1)
        Dim sStopa = sCommand.Substring(1, 1)
        Dim iPLU As Integer = sCommand.Split(",")(0)
        Dim dCena As Decimal = sCommand.Split(",")(2)
        Dim sNaziv As String = sCommand.Split(",")(5).Trim.Replace("'", "")
        AddArticleFromRegister = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                ' INSERT OR REPLACE overwrites an existing row when the new one collides on a
                ' unique key. The chained changes() gives the count that is returned.
                .CommandText = "Insert or replace into Artikli(PLU,Naziv,Stopa,Cena) values (" & iPLU & ",@Naziv,@Stopa,'" & dCena & "') ;SELECT changes();"
                .Parameters.AddWithValue("@Naziv", sNaziv)
                .Parameters.AddWithValue("@Stopa", sStopa)
            End With
            AddArticleFromRegister = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If

    End Function
    ''' <summary>
    ''' Performs the same insert-or-replace as AddArticleFromRegister, with the fields already
    ''' separated by the caller.
    ''' </summary>
    Public Function AddArticle(sStopa As String, iPLU As Integer, dCena As Decimal, sNaziv As String) As Integer
        AddArticle = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Insert or replace into Artikli(PLU,Naziv,Stopa,Cena) values (" & iPLU & ",@Naziv,@Stopa,'" & dCena & "') ;SELECT changes();"
                .Parameters.AddWithValue("@Naziv", sNaziv)
                .Parameters.AddWithValue("@Stopa", sStopa)
            End With
            AddArticle = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If

    End Function
    ''' <summary>
    ''' Returns every FileName value from Neposlato. Rows whose value cannot convert to String, such
    ''' as NULL, are skipped by the Catch.
    ''' </summary>
    Public Function PostojiUNeposlato(sFileName As String) As List(Of String)
        Dim iPostojiUNeposlato = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dtPostojiUNeposlato As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select FileName from neposlato"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dtPostojiUNeposlato, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()

            m_dbConnection.Close()

        End If
        Dim ListR As New List(Of String)
        For Each row As DataRow In dtPostojiUNeposlato.Tables(0).Rows

            Try
                ListR.Add(row(0))
            Catch

            End Try


        Next

        Return ListR
    End Function
    ''' <summary>
    ''' Records the response for a file in Audits under its bare name, since FileInfo.Name drops the
    ''' directory. ClearAudit must therefore be given the bare name to match.
    ''' </summary>
    Public Function AddAudit(sFile As String, sResponse As String, xArr As List(Of String)) As Integer
        AddAudit = 0
        Dim fi As New FileInfo(sFile)
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Insert or replace into Audits(FileName,Response) values (@FileName,@Response) ;SELECT changes();"
                .Parameters.AddWithValue("@FileName", fi.Name)
                .Parameters.AddWithValue("@Response", sResponse)
            End With
            AddAudit = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If

    End Function
    ''' <summary>
    ''' Adds the file's bare name to Neposlato through INSERT OR REPLACE. If FileName is a unique
    ''' key, a repeat replaces the earlier row. Returns the changes() count.
    ''' </summary>
    Public Function AddNeposlat(sFile As String) As Integer
        AddNeposlat = 0
        Dim fi As New FileInfo(sFile)
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Insert or replace into Neposlato(FileName) values (@FileName) ;SELECT changes();"
                .Parameters.AddWithValue("@FileName", fi.Name)
            End With
            AddNeposlat = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If

    End Function
    ''' <summary>
    ''' Stores one receipt in Rekapitulacija. Item quantities from the request XML, merged by name
    ''' and unit price, become Tip 0 rows. Tax amounts from the response XML, merged by label,
    ''' become Tip 1 rows. All rows carry BrojFI, today's date and the extension koitip.
    ''' </summary>
    Public Sub ParseReceipt(sBrojFI As String, koitip As String, sReq As String, sresp As String)
        CreateProdaja()
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        Dim dataTable As New DataSet

        Dim xd As New Xml.XmlDocument
        xd.LoadXml(sReq)
        Dim dictStavke As New SortedList(Of String, Decimal)
        Dim slPorez As New SortedList(Of String, Decimal)
        Console.WriteLine("")
        ' The i-th items node is paired with the i-th name, unitprice and quantity node, so every
        ' item must carry exactly one of each. The element names are lowercase and matched
        ' case-sensitively.
        For iC = 0 To xd.SelectNodes("root/items").Count - 1
            ' The key joins the name and the unit price with a tab. Two Milk lines at 100 with
            ' quantities 1.5 and 2 merge into one Milk<TAB>100 entry of 3.5.
            If dictStavke.ContainsKey(xd.SelectNodes("root/items/name")(iC).InnerText & vbTab & xd.SelectNodes("root/items/unitprice")(iC).InnerText) Then
                dictStavke(xd.SelectNodes("root/items/name")(iC).InnerText & vbTab & xd.SelectNodes("root/items/unitprice")(iC).InnerText) += xd.SelectNodes("root/items/quantity")(iC).InnerText
            Else
                dictStavke.Add(xd.SelectNodes("root/items/name")(iC).InnerText & vbTab & xd.SelectNodes("root/items/unitprice")(iC).InnerText, xd.SelectNodes("root/items/quantity")(iC).InnerText)

            End If
        Next
        xd.LoadXml(sresp)
        Console.WriteLine("")
        ' Tax items are summed per label in the same way: two A amounts of 10 and 5 produce one A
        ' row of 15.
        For iC = 0 To xd.SelectNodes("root/taxItems").Count - 1
            If slPorez.ContainsKey(xd.SelectNodes("root/taxItems/label")(iC).InnerText) Then
                slPorez(xd.SelectNodes("root/taxItems/label")(iC).InnerText) += xd.SelectNodes("root/taxItems/amount")(iC).InnerText
            Else
                slPorez.Add(xd.SelectNodes("root/taxItems/label")(iC).InnerText, xd.SelectNodes("root/taxItems/amount")(iC).InnerText)

            End If
        Next

        Dim d As Date = Now
        ' Assigning the short date string back to a Date drops the time of day before the date is
        ' formatted as yyyyMMdd.
        d = d.ToShortDateString
        Dim sDate = d.ToString("yyyyMMdd")
        Dim iNumber As Integer = 0

        ' iNumber starts at 0 and keeps counting through the tax rows, so each row of this receipt
        ' gets its own Number under the same BrojFI.
        For Each s In dictStavke.Keys
            ' Item inserts swallow their own errors one row at a time, while errors from the tax
            ' inserts below propagate.
            Try
                m_dbConnection = New SQLiteConnection(Main.LigtPath)
                m_dbConnection.Open()
                If m_dbConnection.State = ConnectionState.Open Then
                    command = New SQLiteCommand
                    With command
                        .Connection = m_dbConnection
                        .CommandType = CommandType.Text
                        .CommandText = "Insert into Rekapitulacija(Number,BrojFI,NAziv,Kolicina,Iznos,Tip,Datum,invoiceCounterExtension) values(@Number,@BrojFI,@Naziv,@Kolicina,@Iznos,0,@Datum,@Ext)"
                        .Parameters.AddWithValue("@Kolicina", dictStavke(s))
                        .Parameters.AddWithValue("@Number", iNumber.ToString)
                        .Parameters.AddWithValue("@BrojFI", sBrojFI)
                        .Parameters.AddWithValue("@Naziv", s.Split(vbTab)(0))
                        ' The unit price is split back out of the key after the tab and stored in
                        ' Iznos, which Rekapitulacija multiplies by the summed quantity.
                        .Parameters.AddWithValue("@Iznos", s.Split(vbTab)(1))
                        .Parameters.AddWithValue("@Datum", sDate)
                        .Parameters.AddWithValue("@Ext", koitip)
                    End With
                    command.ExecuteNonQuery()
                    command.Dispose()
                    m_dbConnection.Close()

                End If
            Catch ex As Exception
            End Try
            iNumber += 1
        Next
        For Each ss In slPorez.Keys
            m_dbConnection = New SQLiteConnection(Main.LigtPath)
            m_dbConnection.Open()
            If m_dbConnection.State = ConnectionState.Open Then
                command = New SQLiteCommand
                With command
                    .Connection = m_dbConnection
                    .CommandType = CommandType.Text
                    ' Tax rows keep the amount in Kolicina, 0 in Iznos and 1 in Tip.
                    .CommandText = "Insert into Rekapitulacija(Number,BrojFI,NAziv,Kolicina,Iznos,Tip,Datum,invoiceCounterExtension) values(@Number,@BrojFI,@Naziv,@Kolicina," & 0 & ",1,@Datum,@Ext)"
                    .Parameters.AddWithValue("@Kolicina", slPorez(ss))
                    .Parameters.AddWithValue("@Number", iNumber.ToString)
                    .Parameters.AddWithValue("@BrojFI", sBrojFI)
                    .Parameters.AddWithValue("@Naziv", ss)
                    .Parameters.AddWithValue("@Datum", sDate)
                    .Parameters.AddWithValue("@Ext", koitip)
                End With
                command.ExecuteNonQuery()
                command.Dispose()
                m_dbConnection.Close()
            End If
            iNumber += 1
        Next
        Console.WriteLine("")
    End Sub
    ''' <summary>
    ''' Deletes one Neposlato entry by bare file name, or every entry when sFile is empty.
    ''' </summary>
    Public Function DeleteNeposlate(sFile As String) As Integer
        DeleteNeposlate = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                If sFile = "" Then
                    .CommandText = "Delete from Neposlato"
                Else
                    Dim fi As New FileInfo(sFile)
                    .CommandText = "Delete from Neposlato where FileName=@FileName"
                    .Parameters.AddWithValue("@FileName", fi.Name)
                End If


            End With
            DeleteNeposlate = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If

    End Function
    ''' <summary>
    ''' Inserts a setting only when its key is missing, so an existing value is never overwritten.
    ''' UpdatePredefinisano is the counterpart that only changes keys that already exist.
    ''' </summary>
    Public Function AddToSettings(sKeyName As String, sVal As String) As Integer
        AddToSettings = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "INSERT INTO Predefinisano(Key,Value) SELECT @Key, @Value WHERE NOT EXISTS(SELECT 1 FROM Predefinisano WHERE Key = @Key)"
                .Parameters.AddWithValue("@Key", sKeyName)
                .Parameters.AddWithValue("@Value", sVal)
            End With
            AddToSettings = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If
    End Function
    ''' <summary>
    ''' With a UID, deletes the LSI rows whose RequestID ends with it (LIKE '%UID'); for UID 123,
    ''' both X-123 and 123 match. An empty UID clears the table, which is how SetLastSignedInvoice
    ''' uses it.
    ''' </summary>
    Public Function DeleteLSI(UID As String) As Integer
        DeleteLSI = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                If UID <> "" Then
                    .CommandText = "Delete from LSI where RequestID like @RequestID"
                    .Parameters.AddWithValue("@RequestID", "%" & UID)
                Else
                    .CommandText = "Delete from LSI"

                End If
            End With
            DeleteLSI = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If
    End Function
    Public Function DeleteTaxRates() As Integer
        ' A connection string ending in Settings.db returns 0 at once and leaves TaxRatesEng
        ' untouched.
        If Main.LigtPath.EndsWith("Settings.db") Then Exit Function
        DeleteTaxRates = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        Dim i = 0
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Delete from TaxRatesEng"
            End With
            i = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If
        Return i
    End Function
    ''' <summary>
    ''' Clears all of Audits when sfile is empty, otherwise only the rows with exactly that
    ''' FileName. Only the second branch chains changes() for a count.
    ''' </summary>
    Public Function ClearAudit(sfile As String) As Integer
        ClearAudit = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                If sfile = "" Then
                    .CommandText = "Delete from Audits"
                Else
                    .CommandText = "Delete from Audits where FileName=@FileName;SELECT changes();"
                    .Parameters.AddWithValue("@FileName", sfile)

                End If
            End With
            ClearAudit = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If
    End Function
    ''' <summary>
    ''' Parses a compact article string. The rate is the character at index 1, the PLU runs from
    ''' index 2 up to the first comma, and the price and name are the second and third comma fields.
    ''' XA15,99.50,Juice gives rate A, PLU 15, price 99.50 and name Juice.
    ''' </summary>
    Public Function AddArticle(sCommand As String) As Integer
        Dim sStopa = sCommand.Substring(1, 1)
        Dim iPLU As Integer = sCommand.Substring(2, sCommand.IndexOf(",") - 2)
        Dim dCena As Decimal = sCommand.Split(",")(1)
        Dim sNaziv As String = sCommand.Split(",")(2)
        AddArticle = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Insert or replace into Artikli(PLU,Naziv,Stopa,Cena) values (" & iPLU & ",@Naziv,@Stopa,'" & dCena & "') ;SELECT changes();"
                .Parameters.AddWithValue("@Naziv", sNaziv)
                .Parameters.AddWithValue("@Stopa", sStopa)
            End With
            AddArticle = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If

    End Function
    ''' <summary>
    ''' Returns the number of deleted rows, which is 0 when the PLU does not exist.
    ''' </summary>
    Public Function DeleteArticle(iPlu As Integer) As Integer
        DeleteArticle = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Delete from Artikli where PLU=" & iPlu & " ;SELECT changes();"
            End With
            DeleteArticle = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If

    End Function
    ''' <summary>
    ''' Empties Artikli and returns how many rows were removed.
    ''' </summary>
    Public Function DeleteAllArticle() As Integer
        DeleteAllArticle = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Delete from Artikli;SELECT changes();"
            End With
            DeleteAllArticle = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If

    End Function
    ''' <summary>
    ''' Changes only the price of an existing PLU and inserts nothing. Returns 0 when no row has
    ''' that PLU.
    ''' </summary>
    Public Function UpdateCenuArtikla(iPLU As Integer, dCena As Decimal) As Integer
        UpdateCenuArtikla = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Update Artikli Set Cena=@Cena where PLU=" & iPLU & " ;SELECT changes();"
                .Parameters.AddWithValue("@Cena", dCena)
            End With
            UpdateCenuArtikla = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If
    End Function
    Public Sub SrediDBV2()
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim myTableAdapter As SQLiteDataAdapter
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "PRAGMA table_info (RequestsWeb)"
            End With
            myTableAdapter = New SQLiteDataAdapter(command)
            myTableAdapter.Fill(dataTable, "StrucneSpreme")
            myTableAdapter.Dispose()
            command.Dispose()
            m_dbConnection.Close()
        End If
        If dataTable.Tables(0).Rows.Count > 0 Then
            Dim bRequest = False
            For Each row As DataRow In dataTable.Tables(0).Rows
                If row("name") = "Number" Then
                End If
            Next

        End If

    End Sub
    ''' <summary>
    ''' Sets the value of an existing Predefinisano key and returns the changes() count, which is 0
    ''' when the key does not exist. With an empty Main.LigtPath it returns 0 without opening a
    ''' connection.
    ''' </summary>
    Public Function UpdatePredefinisano(sCommand As String, sVal As String, Optional sOpis As String = "") As Integer
        UpdatePredefinisano = 0
        If Main.LigtPath = "" Then
            Exit Function
        End If
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Update Predefinisano Set Value=@Value where Key=@Key ;SELECT changes();"
                .Parameters.AddWithValue("@Value", sVal)
                .Parameters.AddWithValue("@Key", sCommand)
            End With
            UpdatePredefinisano = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If
    End Function
    ''' <summary>
    ''' Caches a raw response byte array per command number in ResponseFPs. SelectCommand reads it
    ''' back using the same number.
    ''' </summary>
    Public Function AddCommand(iCommand As Integer, b() As Byte) As Integer
        AddCommand = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Insert or replace into ResponseFPs(Command,CommandB ) values(@Command,@CommandB)"
                .Parameters.AddWithValue("@Command", iCommand)
                .Parameters.AddWithValue("@CommandB", b)
            End With
            AddCommand = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If
    End Function
    ''' <summary>
    ''' Returns the Vreme text stored for an ESDC in AuditPeriod, or an empty string when there is
    ''' no row.
    ''' </summary>
    Public Function GetLastTime(sESDC As String) As String
        GetLastTime = ""
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select Vreme from AuditPeriod where ESDC=@ESDC"
                .Parameters.AddWithValue("@ESDC", sESDC)
            End With
            GetLastTime = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If
        If GetLastTime = Nothing Then
            GetLastTime = ""
        End If
    End Function
    ''' <summary>
    ''' Stores the Vreme for an ESDC with INSERT OR REPLACE, which replaces the earlier value when
    ''' ESDC is a unique key.
    ''' </summary>
    Public Function SetLastTime(sESDC As String, sVreme As String) As Integer
        SetLastTime = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Insert or replace into AuditPeriod(ESDC,Vreme) values(@Command,@CommandB)"
                .Parameters.AddWithValue("@Command", sESDC)
                .Parameters.AddWithValue("@CommandB", sVreme)
            End With
            SetLastTime = command.ExecuteScalar
            command.Dispose()
            m_dbConnection.Close()
        End If
    End Function
    ''' <summary>
    ''' Encodes a status reply in code page 1251. The first field is 1 when FiskalniRacun holds more
    ''' than one row and 0 otherwise, followed by fixed zero fields. Three rows give
    ''' 1,0000,+000000000,+000000000, while a single row gives a reply starting with 0.
    ''' </summary>
    Public Function StatusFiskalneTransakcije() As Byte()
        Dim iBroj As Integer = 0
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select Count(*) from FiskalniRacun"
            End With
            iBroj = CInt(command.ExecuteScalar)
            command.Dispose()
            m_dbConnection.Close()
        End If
        Return System.Text.Encoding.GetEncoding(1251).GetBytes(IIf(iBroj > 1, "1", "0") & ",0000,+000000000,+000000000")

    End Function
    ''' <summary>
    ''' Looks up the cached response for a command number and accepts one trailing comma on the
    ''' input. The value is passed through Main.TrueStringValue and the result is encoded in code
    ''' page 1251.
    ''' </summary>
    Public Function SelectCommand(iCommand As String) As Byte()
        If iCommand.EndsWith(",") Then
            iCommand = iCommand.Substring(0, iCommand.Length - 1)
        End If
        Dim sCommand As String = "22"
        SelectCommand = Nothing
        Dim m_dbConnection As New SQLiteConnection(Main.LigtPath)
        Dim command As SQLiteCommand
        m_dbConnection.Open()
        Dim dataTable As New DataSet
        If m_dbConnection.State = ConnectionState.Open Then
            command = New SQLiteCommand
            With command
                .Connection = m_dbConnection
                .CommandType = CommandType.Text
                .CommandText = "Select commandb from ResponseFPs where Command=@Command"
                .Parameters.AddWithValue("@Command", iCommand)
            End With
            sCommand = CStr(command.ExecuteScalar)
            command.Dispose()
            m_dbConnection.Close()
        End If
        SelectCommand = System.Text.Encoding.GetEncoding(1251).GetBytes(Main.TrueStringValue(sCommand))

    End Function

End Class
