Public Enum FPCommandsEnum
    'FILE: Matrix_CommunicationLibraryTypes.vb
    'GROUP: Common constants GENERAL PURPOSE

    ucsFreeText = 0

    'FILE: Matrix_CommunicationLibraryTypes.vb
    'GROUP: Common constants FISCAL PRINTER COMMANDS

    ucsFpcInitHeaderFooter = 43  '0x2B
    ucsFpcInitDateTime = 61  '0x3D
    ucsFpcInitInvoiceNo = 66  '0x42
    ucsFpcInitDecimals = 83  '0x53
    ucsFpcInitPaymentType = 85  '0x55
    ucsFpcInitDepartment = 87  '0x57
    ucsFpcInitTaxRates = 96  '0x60
    ucsFpcInitBulstat = 98  '0x62
    ucsFpcInitOperatorPassword = 101  '0x65
    ucsFpcInitOperatorName = 102  '0x66
    ucsFpcInitOperatorReset = 104  '0x68
    ucsFpcInitItem = 107  '0x6B
    ucsFpcInitLogo = 115  '0x73
    ucsFpcInitOpenDoor = 106  '0x6A

    ucsFpcNonFiscalOpen = 38  '0x26
    ucsFpcNonFiscalClose = 39  '0x27
    ucsFpcNonFiscalText = 42  '0x2A

    ucsFpcFiscalOpen = 48  '0x30
    ucsFpcFiscalSell = 49  '0x31
    ucsFpcFiscalArticle = 52  '0x34
    ucsFpcFiscalPayment = 53  '0x35
    ucsFpcFiscalText = 54  '0x36
    ucsFpcFiscalClose = 56  '0x38
    ucsFpcFiscalCancel = 60  '0x3C

    ucsFpcAdminCashDebitCredit = 70  '0x46

    ucsFpcPrintDuplicate = 109  '0x6D

    ucsFpcInfoDateTime = 62  '0x3E
    ucsFpcInfoLastFiscalReceipt = 64  '0x40
    ucsFpcInfoStatus = 74  '0x4A
    ucsFpcInfoTransaction = 76  '0x4C
    ucsFpcInfoDepartment = 88  '0x58
    ucsFpcInfoDiagnostics = 90  '0x5A
    ucsFpcInfoTaxRates = 97  '0x61
    ucsFpcInfoBulstat = 99  '0x63
    ucsFpcInfoSums = 103  '0x67
    ucsFpcInfoOperator = 112  '0x70
    ucsFpcInfoLastReceipt = 113  '0x71
    ucsFpcInfoDailyStats = 67  '0x43
    ucsFpcInfoPaperMove = 44  '0x2C
    ucsFpcInfoPaperCut = 45  '0x2D

    ucsFpcPrintPresekStanjaInfo = 69  '0x45
    ucsFpcPrintDiagnostics = 71  '0x47
    ucsFpcPrintReportByNumberDetailed = 73  '0x49
    ucsFpcPrintReportByDateShort = 79  '0x4F
    ucsFpcPrintReportByDateDetailed = 94  '0x5E
    ucsFpcPrintReportByNumberShort = 95  '0x5F
    ucsFpcPrintReportByOperators = 105  '0x69
    ucsFpcPrintDailyReportItems = 108  '0x6C
    ucsFpcPrintDailyReportDepartments = 117  '0x75
    ucsFpcPrintDailyReportItemsDepartments = 118  '0x76
    ucsFpcPrintReportTaxRates = 50  '0x32
    ucsFpcPrintBarCode = 84  '0x54

End Enum


Enum ESDCServerCommandsType
    UpdateTaxRates = 0
    UpdateNTPServiceUrl = 1
    UpdateVerificationURL = 2
    UpdatePAC = 3
    TaxCorePublicKey = 4
    EndProofOfAudit = 5
    EnviromentParameters = 7
    ForwardDirective = 8
End Enum
