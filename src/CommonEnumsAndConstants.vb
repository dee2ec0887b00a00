' Enumerations used by the Cashmatic protocol code for cash direction, currency, device and
' transaction status, command and reply codes, log types and message direction.
Imports J2

''' <summary>
''' DispensingCash is set for refunds and makes AbortTransaction ignore cancel requests.
''' </summary>
Public Enum enumCashType
    Unknown = 0
    AcceptingCash = 1
    DispensingCash = 2
End Enum

''' <summary>
''' EUR has the implicit value 0, while its ByteReferenceAttribute holds &amp;H3A.
''' </summary>
Public Enum enumCurrency As Byte
    <ByteReferenceAttribute(&H3A)> EUR
End Enum

Public Enum enumDeviceStatus As Byte
    <ByteReferenceAttribute(&H0)> NotApplicable = &H0
    <ByteReferenceAttribute(&HAA)> NoErrors = &HAA
    <ByteReferenceAttribute(&HAB)> NotesMechanismError = &HAB
    <ByteReferenceAttribute(&HAC)> CoinsMechanismError = &HAC
End Enum

''' <summary>
''' GetAuthorisation refuses to start while the status is Open and polls until it is Closed.
''' </summary>
Public Enum enumTransactionStatus As Byte
    <ByteReferenceAttribute(&H0)> NotApplicable = &H0
    <ByteReferenceAttribute(&H50)> Open = &H50
    <ByteReferenceAttribute(&H51)> Closed = &H51
End Enum

''' <summary>
''' OK is the only reply CashmaticProtocol accepts; any other reply code makes it throw. NotYetSet
''' is the only member without an attribute.
''' </summary>
Public Enum enumCommandOrResponse As Byte
    NotYetSet = &H0

    <ByteReferenceAttribute(&H21)> Sync = &H21
    <ByteReferenceAttribute(&H22)> StartTransaction = &H22
    <ByteReferenceAttribute(&H26)> StartWithdrawal = &H26
    <ByteReferenceAttribute(&H23)> CancelTransaction = &H23
    <ByteReferenceAttribute(&H2C)> Status = &H2C

    <ByteReferenceAttribute(&HF0)> OK = &HF0
    <ByteReferenceAttribute(&HF2)> Unknown = &HF2
    <ByteReferenceAttribute(&HF3)> WrongParameters = &HF3
    <ByteReferenceAttribute(&HF4)> OutOfRange = &HF4
    <ByteReferenceAttribute(&HF5)> CannotBeProcessed = &HF5
    <ByteReferenceAttribute(&HF7)> ChecksumError = &HF7

End Enum

Public Module CommonEnumsAndConstants
    Public Enum enumLogType
        Message = 1
        Warning = 2
        [Error] = 9
    End Enum

    Public Enum enumAuthorisationStatus
        Idle = 1
        Processing = 2
        Authorised = 3
        [Error] = 9

    End Enum
End Module
Public Enum enumMessageType
    NotSetYet = 0
    Sent = 1
    Received = 2
End Enum
