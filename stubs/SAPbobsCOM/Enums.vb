' Stand-in for the ERP's DI API, which is a COM server of the ERP and is not to be had here. It
' holds only the enum names that Sapb1.vb uses; the values are this stand-in's own.

Public Enum BoObjectTypes
    oBusinessPartners
    oInvoices
    oOrders
    oDrafts
    oIncomingPayments
    oJournalEntries
    oStockTransfer
    oStockTransferDraft
End Enum

Public Enum BoYesNoEnum
    tNO
    tYES
End Enum

Public Enum BoDocumentTypes
    dDocument_Items
End Enum

' Zero, the default, stands for a plain document.
Public Enum BoDocumentSubType
    bod_DebitMemo = 1
End Enum

Public Enum BoRcptTypes
    rCustomer
End Enum

Public Enum BoSuppLangs
    ln_English
    ln_Spanish
    ln_Spanish_La
End Enum

Public Enum BoDataServerTypes
    dst_MSSQL2005
    dst_MSSQL2008
    dst_MSSQL2012
    dst_MSSQL2014
End Enum

Public Enum BoDepositTypeEnum
    dtCash
End Enum

Public Enum ServiceTypes
    DepositsService
End Enum

Public Enum DepositsServiceDataInterfaces
    dsDeposit
End Enum
