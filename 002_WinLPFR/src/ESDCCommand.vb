Imports PCSC
Imports PCSC.Iso7816

''' <summary>
''' Builds one HTTPS request to a server endpoint chosen by a numeric code and sends it with a
''' client certificate. The class also holds helpers for finding a smart-card certificate,
''' encrypting a string and exchanging an APDU with a card reader.
''' </summary>
Public Class ESDCCommand

    ''' <summary>
    ''' Holds the HTTP verb set by the constructor; ExecuteCommandWeb sends a POST only when this
    ''' equals "POST" and a GET in every other case.
    ''' </summary>
    Property Method As String
    ''' <summary>
    ''' Holds the full request address, which is the server prefix followed by the endpoint name, so
    ''' prefix "X/" and code 2 give "X/status".
    ''' </summary>
    Property Command As String
    Sub New(iTip As Integer, Optional newVSDC_Server As String = "")

        ' A code outside 1 to 4 matches no case, so Method stays Nothing and Command ends up as
        ' just the server prefix.
        Select Case iTip
            Case 1 'Attention
                Command = "attention"
                Method = "GET"
            Case 2 'status
                Command = "status"
                Method = "GET"
            Case 3 'pin
                Command = "pin"
                Method = "GET"
            Case 4 'Invoces
                Command = "invoices"
                Method = "POST"
        End Select

        ' The prefix is joined with no separator, so it must already end in whatever the endpoint
        ' path needs; an empty argument falls back to Main.VSDC_Server.
        If newVSDC_Server <> "" Then
            Command = newVSDC_Server & Command
        Else
            Command = Main.VSDC_Server & Command
        End If

        SetTrayIcon(My.Resources.icons8_globe_1)

    End Sub

    ''' <summary>
    ''' Has the shape of a server-certificate validation callback; it accepts a certificate only
    ''' when no policy errors were reported, and logs the issuer and any errors to the console.
    ''' </summary>
    Public Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        Console.WriteLine("Validating certificate {0}", certificate.Issuer)
        If sslPolicyErrors = System.Net.Security.SslPolicyErrors.None Then
            Return True
        End If
        Console.WriteLine("Certificate error: {0}", sslPolicyErrors)
        Return False
    End Function
    ''' <summary>
    ''' Opens the card key container through the named smart-card provider, passing _PIN when it is
    ''' not empty, then returns the first certificate in the current user's store whose private key
    ''' sits on a hardware device under that same provider; it returns Nothing when opening the
    ''' container throws or nothing matches.
    ''' </summary>
    Public Function GetDefaultCertificateStoredOnTheCard2() As Security.Cryptography.X509Certificates.X509Certificate2
        Dim provider As String = "Microsoft Base Smart Card Crypto Provider"
        ' With the container left empty, the constructors that take no container name are used, so
        ' the provider's default container is opened.
        Dim container As String = ""
        Dim pin As String = _PIN
        Dim returnCert As Security.Cryptography.X509Certificates.X509Certificate2
        Dim spin As Security.SecureString


        'connecting to card key container using desired provider and bringing up PIN prompt
        Dim cspParams As Security.Cryptography.CspParameters
        If pin.ToString <> "" Then
            spin = GetSecurePin(pin)
            If container = "" Then
                ' Provider type 1 is the full RSA provider type, and setting KeyPassword hands the
                ' PIN to the provider instead of asking the user for it.
                cspParams = New Security.Cryptography.CspParameters(1, provider) With {.KeyPassword = spin}
            Else
                cspParams = New Security.Cryptography.CspParameters(1, provider, container, New Security.AccessControl.CryptoKeySecurity, spin)
            End If
            Try

                ' Constructing the provider is what acquires the card's key container, so a wrong
                ' PIN, a missing card or a missing provider shows up here as an exception.
                Dim rsaFromCspKeyContainer As New Security.Cryptography.RSACryptoServiceProvider(cspParams)

            Catch ex As Exception

                MessageBox.Show("Crypto greska: " & ex.Message)
                Return Nothing
            End Try
        Else
            If container = "" Then
                cspParams = New Security.Cryptography.CspParameters(1, provider)
            Else
                ' With no PIN supplied, the provider itself is left to ask for one if the key
                ' needs it.
                cspParams = New Security.Cryptography.CspParameters(1, provider, container, New Security.AccessControl.CryptoKeySecurity, System.IntPtr.Zero)
            End If

            Try
                Dim rsaKeyProvider As New Security.Cryptography.RSACryptoServiceProvider(cspParams)
            Catch ex As Exception

                MessageBox.Show("Crypto greska: " & ex.Message)
                Return Nothing
            End Try
        End If
        'returning public certificate
        Dim store As System.Security.Cryptography.X509Certificates.X509Store =
    New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
        ' The constructor that takes only a location uses the personal ("My") store.
        store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)

        returnCert = Nothing
        ' Only the first match is returned, because the loop exits as soon as it finds one.
        For Each certificate As Security.Cryptography.X509Certificates.X509Certificate2 In store.Certificates
            If certificate.HasPrivateKey = True Then
                Try
                    ' Reading PrivateKey can throw, and assigning a non-RSA key to this variable
                    ' throws a cast error; the empty Catch simply skips such certificates.
                    Dim rsase As Security.Cryptography.RSACryptoServiceProvider = certificate.PrivateKey
                    If rsase Is Nothing Then Continue For
                    If rsase.CspKeyContainerInfo.HardwareDevice Then
                        If rsase.CspKeyContainerInfo.ProviderName = provider Then
                            returnCert = certificate
                            Exit For
                        End If
                    End If
                Catch ex As Exception

                End Try

            End If
        Next
        Return returnCert
    End Function

    ''' <summary>
    ''' The key comes from the SHA-256 of the ASCII password: hash bytes 0–15 go to key positions
    ''' 0–15, then the same 16 bytes go to positions 15–30. Position 15 therefore ends up holding
    ''' hash byte 0, and position 31 stays zero.
    ''' </summary>
    Public Function AES_Encrypt(ByVal input As String, ByVal pass As String) As String
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.SHA256CryptoServiceProvider
        Dim encrypted As String = ""
        ' Any exception is swallowed, and the function then ends without a Return, giving Nothing.
        Try
            Dim hash(31) As Byte
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            ' ECB uses no IV, and the default PKCS7 padding rounds the output up to 16-byte
            ' blocks, so a 5-character input gives 16 bytes and 24 Base64 characters.
            AES.Mode = Security.Cryptography.CipherMode.ECB
            Dim DESEncrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateEncryptor
            ' ASCII encoding replaces non-ASCII characters with "?" before encryption.
            Dim Buffer As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(input)
            encrypted = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
            Return encrypted
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Takes an APDU as hex text with optional spaces and returns the card's reply as contiguous
    ''' uppercase hex, so reply bytes 90 00 come back as "9000". It returns "Error" when conversion
    ''' or transmission throws, and Nothing when the reply is empty.
    ''' </summary>
    Private Function PrepareAndExecuteAPDU(sAPDU As String, APDUcase As IsoCase) As String


        Dim oSCard As New SmartPCSC
        Dim cleanAPDU As String = sAPDU.Replace(" ", "")
        Dim myCommandByteArray As Byte()

        Try
            myCommandByteArray = oSCard.getByteArrayfromString(cleanAPDU)
        Catch ex As Exception
            oAlerts.Enqueue(New AlertBase("APDU Greska", frmAlert.enmType.eError, ex.Message, Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
            Return "Error"
        End Try


        Dim commandHexString As String = BitConverter.ToString(myCommandByteArray)
        commandHexString = commandHexString.Replace("-", " ")

        Dim response As Object
        Try
            ' The reader name is fixed here, so only a reader with exactly this name is addressed.
            response = oSCard.trasmitAPDU("Gemplus USB SmartCard Reader 0", myCommandByteArray, APDUcase)

            ' The result is used late-bound, and its first element is read as the reply bytes.
            If response(0) IsNot Nothing Then
                If response(0).Length > 0 Then

                    'This is for response
                    Dim respBytes As Byte() = response(0)
                    Dim responseHexString As String = BitConverter.ToString(respBytes)
                    ' Dashes become spaces and the spaces are then removed, so the hex digits end
                    ' up joined with no separators.
                    responseHexString = responseHexString.Replace("-", " ").Replace(" ", "").Trim
                    Return responseHexString
                End If

            End If
        Catch ex As Exception
            oAlerts.Enqueue(New AlertBase("APDU Greska", frmAlert.enmType.eError, ex.Message, Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
            Return "Error"
        End Try


    End Function

    ''' <summary>
    ''' Posts sBody as JSON to a fixed path under sTaxCoreURL, using a client certificate built from
    ''' GetDefaultCertificateStoredOnTheCard and _PIN. There is no Try here, so failures reach the
    ''' caller.
    ''' </summary>
    Public Function ExecuteCommandSubmitAuditData(sTaxCoreURL As String, sBody As String)


        ' Encoding.Unicode sends the body as UTF-16 and labels its charset accordingly.
        Dim content = New Net.Http.StringContent(sBody, System.Text.Encoding.Unicode, "application/json")
        Dim sResult As String = ""


        Using handler As New Net.Http.WebRequestHandler()

            handler.ClientCertificateOptions = Net.Http.ClientCertificateOption.Manual

            Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(GetDefaultCertificateStoredOnTheCard, _PIN, System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.PersistKeySet)
            handler.ClientCertificates.Add(cert)
            Using client = New Net.Http.HttpClient(handler)
                ' The request path starts with "/", so it replaces any path already in the base
                ' address rather than being appended to it.
                client.BaseAddress = New Uri(sTaxCoreURL)
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("Accept", "application/json")

                ' Each .Result blocks the calling thread until the response arrives, and the
                ' status code is not checked, so an error body is returned like any other result.
                sResult = client.PostAsync("/api/SDC/SubmitAuditData", content).Result.Content.ReadAsStringAsync().Result
            End Using
        End Using


        Return sResult


    End Function
    ''' <summary>
    ''' Sends Command with the verb in Method, using the certificate found by _CertificateCN. It
    ''' returns "error 1" when no certificate is found, "error 2" for the PAC rejection message,
    ''' "error" after any exception, and the response body otherwise.
    ''' </summary>
    Public Function ExecuteCommandWeb(sJson As String, Optional sPAC As String = "")

        Dim content = New Net.Http.StringContent(sJson, System.Text.Encoding.Unicode, "application/json")


        If sPAC Is Nothing Then sPAC = ""

        Try

            Dim sResult As String = ""
            Using handler As New Net.Http.WebRequestHandler
                handler.ClientCertificateOptions = Net.Http.ClientCertificateOption.Manual
                Dim cert = LoadMyCertificate(_CertificateCN)
                If cert IsNot Nothing Then
                    handler.ClientCertificates.Add(cert)
                    Using client = New Net.Http.HttpClient(handler)
                        client.DefaultRequestHeaders.Accept.Clear()
                        client.DefaultRequestHeaders.Accept.Add(New Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
                        client.DefaultRequestHeaders.Add("Accept", "application/json")
                        ' An empty sPAC falls back to _CertificatePAC for the PAC header.
                        client.DefaultRequestHeaders.Add("PAC", IIf(sPAC = "", _CertificatePAC, sPAC))
                        If Method = "POST" Then
                            sResult = client.PostAsync(Command, content).Result.Content.ReadAsStringAsync().Result
                        Else
                            sResult = client.GetAsync(Command).Result.Content.ReadAsStringAsync().Result
                        End If

                        ' The comparison includes the surrounding quote marks, because the
                        ' server's message arrives as a JSON string literal.
                        If sResult = """You have to provide valid PAC value""" Then
                            oAlerts.Enqueue(New AlertBase("Web audit", frmAlert.enmType.eError, "Sertifikat pronadjen. Problem prilikom iščitavanja PAC-a sertifikata.", Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
                            Return "error 2"
                        End If

                    End Using
                Else
                    oAlerts.Enqueue(New AlertBase("Web audit", frmAlert.enmType.eError, "Problem prilikom iščitavanja sertifikata.", Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
                    Return "error 1"
                End If
                Return sResult
            End Using

        Catch ex As Exception


            oAlerts.Enqueue(New AlertBase("Web audit", frmAlert.enmType.eError, ex.Message, Color.Red, If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))

        End Try
        ' Reached only after an exception has been caught and queued as an alert.
        Return "error"

    End Function
    ''' <summary>
    ''' Returns the first certificate in the current user's personal store whose subject name
    ''' contains cn, or Nothing if there is none. OpenExistingOnly makes Open throw when the store
    ''' does not exist, and passing True to Find keeps only certificates that pass chain validation.
    ''' </summary>
    Private Function LoadMyCertificate(cn As String) As System.Security.Cryptography.X509Certificates.X509Certificate2

        Dim certStore As New Security.Cryptography.X509Certificates.X509Store(Security.Cryptography.X509Certificates.StoreName.My, Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
        certStore.Open(Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)
        Dim certs As Security.Cryptography.X509Certificates.X509Certificate2Collection = certStore.Certificates.Find(Security.Cryptography.X509Certificates.X509FindType.FindBySubjectName, cn, True)
        Return If(certs.Count > 0, certs(0), Nothing)
    End Function

End Class
