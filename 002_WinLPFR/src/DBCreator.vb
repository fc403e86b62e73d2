''' <summary>
''' Prepares the SQLite database for the current device, or writes the current settings back into
''' the shared Registri.db template. With False, the per-device file named after ESDC_UID is copied
''' from Registri.db when absent and emptied of device data, then tax rates, notifications and
''' predefined settings are loaded from it into globals. With True, UpdateOldDB stores connection
''' settings in Registri.db and then points LigtPath back at the per-device file.
''' </summary>
Public Class DBCreator

    ' to create new DB from Registri.db
    Sub New(bToRegDB As Boolean)
        ' The True path loads nothing; it only stores settings.
        If bToRegDB Then
            UpdateOldDB()
        Else
            If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\" & ESDC_UID & ".db") = True Then
                ' vec ga ima
            Else
                ' KREIRAMO
                My.Computer.FileSystem.CopyFile(My.Application.Info.DirectoryPath & "\Registri.db", My.Application.Info.DirectoryPath & "\" & ESDC_UID & ".db")

                ' The clearing below runs while LigtPath names the copy, never Registri.db.
                LigtPath = "Data Source = " & My.Application.Info.DirectoryPath & "/" & ESDC_UID & ".db"
                Dim oSQL As New SQLLManipulation
                Call oSQL.DeleteTaxRates()
                Call oSQL.DeleteAllFromWebSaobracaj()
                Call oSQL.DeleteNeposlate("")
                Call oSQL.ClearAudit("")
                Call oSQL.DeleteLSI("")


            End If
            ' Set again for the case where the device file already existed.
            LigtPath = "Data Source = " & My.Application.Info.DirectoryPath & "/" & ESDC_UID & ".db"
            Dim iSQL As New SQLLManipulation

            oNotifications.Clear()
            ' Column 0 is the key and column 1 the text of each notification.
            For Each rw As DataRow In iSQL.GetNotifications.Rows
                oNotifications.Add(CStr(rw(0)), CStr(rw(1)))
            Next

            oTaxRates.Clear()
            ' Clear empties the old collection, then the field is replaced by the one GetTaxRates
            ' returns; the three sets below follow the same pattern.
            oTaxRates = iSQL.GetTaxRates

            oTaxRatesPortal.Clear()
            oTaxRatesPortal = iSQL.GetTaxRatesPortal

            oTaxRatesPortalElse.Clear()
            oTaxRatesPortalElse = iSQL.GetTaxRatesPortalElse

            oTaxCategoryCategoryId.Clear()
            oTaxCategoryCategoryId = iSQL.GetTaxRatesPortalCategoryID

            ' update uz pomoc predefinisano
            Dim iSQL2 As New SQLLManipulation
            ' TaxCoreURL is written before the read loop, so the loop reads back the current
            ' in-memory value rather than a stale stored one.
            Call iSQL2.UpdatePredefinisano("TaxCoreURL", E_SDC_TaxCoreURL, "")
            For Each rwp As DataRow In iSQL.GetPredefinisano.Rows
                Select Case rwp(0)
                    Case "UpdateVerificationURL"
                        UpdateVerificationURL = rwp(1).ToString
                    Case "CertificatePAC"
                        _CertificatePAC = rwp(1).ToString
                    Case "CertificateCN"
                        _CertificateCN = rwp(1).ToString
                    Case "E_SDC_TaxCoreAuthenticationToken"
                        E_SDC_TaxCoreAuthenticationToken = CStr(rwp(1))
                    Case "TaxCoreURL"
                        E_SDC_TaxCoreURL = CStr(rwp(1))
                    Case "ESDC"
                        _ESDC = CInt(rwp(1))
                End Select
            Next

            ' Any V_E_SDC other than 0, 1 or 2 leaves sESDCVSDC unchanged.
            Select Case V_E_SDC
                Case 0
                    sESDCVSDC = "LPFR"
                Case 1
                    sESDCVSDC = "VPFR"
                Case 2
                    sESDCVSDC = "VPFR/LPFR"
            End Select
        End If
    End Sub

    Sub UpdateOldDB()
        ' When LigtPath already names Registri.db the method does nothing, not even switching
        ' LigtPath to the device file.
        If LigtPath.Contains("Registri.db") Then
            Exit Sub
        End If
        ' The updates below run while LigtPath names Registri.db; numeric settings are stored as
        ' text through CStr.
        LigtPath = "Data Source = " & My.Application.Info.DirectoryPath & "/Registri.db"
        Dim oSQL As New SQLLManipulation
        Call oSQL.UpdatePredefinisano("V_E_SDC", CStr(V_E_SDC), "")
        Call oSQL.UpdatePredefinisano("Socket_or_Printer_or_Files", CStr(Socket_or_Printer_or_Files), "")
        Call oSQL.UpdatePredefinisano("Files_FileExtension", Files_FileExtension, "")
        Call oSQL.UpdatePredefinisano("Files_FilePath", Files_FilePath, "")
        Call oSQL.UpdatePredefinisano("Port1", _PORT1, "")
        Call oSQL.UpdatePredefinisano("Port2", _PORT2, "")
        Call oSQL.UpdatePredefinisano("BaudRate1", CStr(_BaudRate1), "")
        Call oSQL.UpdatePredefinisano("BaudRate2", CStr(_BaudRate2), "")
        Call oSQL.UpdatePredefinisano("SocketIP", SocketIP, "")

        ' Switches back to the per-device database so later queries do not touch the template.
        LigtPath = "Data Source = " & My.Application.Info.DirectoryPath & "/" & ESDC_UID & ".db"

    End Sub


End Class
