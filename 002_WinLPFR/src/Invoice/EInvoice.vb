Imports WinLPFR.Invoice

Namespace Invoice

''' <summary>
''' Explicit values fix the integer each document kind maps to when stored or sent.
''' </summary>
Public Enum InvoiceType
    Normal = 0
    ProForma = 1
    Copy = 2
    Training = 3
End Enum


Public Enum TransactionType
    Sale = 0
    Refund = 1
End Enum

''' <summary>
''' Payment method codes 0 to 6, with Other as the zero default.
''' </summary>
Public Enum PaymentType
    Other = 0
    Cash = 1
    Card = 2
    Check = 3
    WireTransfer = 4
    Voucher = 5
    MobileMoney = 6
End Enum

End Namespace
