Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Text
Imports J2
Imports J2.J2Errors
Imports J2.ByteExtensions

''' <summary>
''' Definizione delle strutture byte dei messaggi scambiati e dei comandi ammessi
''' </summary>
Public Class CashmaticMessage

#Region " Constants "
    Const K_Address As Byte = &H32
    Const K_Password = "password_di_24_caratteri"
#End Region

#Region " Enumerations "

#End Region

#Region " Properties "

    Private _MessageType As enumMessageType = enumMessageType.NotSetYet
    Private _CommandResponse As enumCommandOrResponse = enumCommandOrResponse.NotYetSet
    Private _TransactionStatus As enumTransactionStatus = enumTransactionStatus.NotApplicable
    Private _DeviceStatus As enumDeviceStatus = enumDeviceStatus.NotApplicable
    Private _bMessage() As Byte = {}
    Private _bUnusedMessage() As Byte = {}

    Private _Amount As Decimal = 0
    Private _TransactionRequestedAmount As Decimal = 0
    Private _TransactionInsertedAmount As Decimal = 0
    Private _TransactionDispensedAmount As Decimal = 0
    Private _TransactionNotDispensedAmount As Decimal = 0
    Private _enuCurrency As enumCurrency = enumCurrency.EUR

#End Region

    ''' <summary>
    ''' Ritorno delle proprietà come sola lettura
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property MessageType As enumMessageType
        Get
            Return _MessageType
        End Get
    End Property
    Public ReadOnly Property CommandResponse As enumCommandOrResponse
        Get
            Return _CommandResponse
        End Get
    End Property
    Public ReadOnly Property TransactionStatus As enumTransactionStatus
        Get
            Return _TransactionStatus
        End Get
    End Property
    Public ReadOnly Property DeviceStatus As enumDeviceStatus
        Get
            Return _DeviceStatus
        End Get
    End Property
    Public ReadOnly Property bMessage As Byte()
        Get
            Return _bMessage
        End Get
    End Property
    Public ReadOnly Property bUnusedMessage As Byte()
        Get
            Return _bUnusedMessage
        End Get
    End Property
    ''' <summary>
    ''' Dati validi nella risposta del dispositivo
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property bData As Byte()
        Get
            Dim b() As Byte = {}
            ' Skips STX, ADDR, ID and LEN, and drops the 19 trailing bytes (16 HMAC characters, 2
            ' CRC characters and ETX). A 24-byte frame yields 1 data byte. A frame shorter than 23
            ' bytes gives an empty array, since Take with a negative count returns nothing.
            Try
                ' STX + ADDR + ID + LEN + DATA + K_CRC
                b = bMessage.Skip(4).Take(bMessage.Count - 4 - 19).ToArray
            Catch ex As Exception

            End Try
            Return b
        End Get
    End Property
    ''' <summary>
    ''' la lunghezza del messaggio ricevuto (0 se non è stato ancora ricevuto)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DataLength As Byte
        Get
            Dim bReturn As Byte = 0, iPosition As Byte = 3
            Try
                ' LEN carries the data length plus 0x20, so 0x2E means 14. A byte below 0x20
                ' overflows the Byte conversion and, like a frame shorter than four bytes, ends in
                ' the catch and returns 0.
                bReturn = (bMessage(iPosition) - &H20)
            Catch ex As Exception
            End Try
            Return bReturn
        End Get
    End Property

#Region " Dati della risposta "
    Public ReadOnly Property Amount As Decimal
        Get
            Return _Amount
        End Get
    End Property
    Public ReadOnly Property TransactionRequestedAmount As Decimal
        Get
            Return _TransactionRequestedAmount
        End Get
    End Property
    Public ReadOnly Property TransactionInsertedAmount As Decimal
        Get
            Return _TransactionInsertedAmount
        End Get
    End Property
    Public ReadOnly Property TransactionDispensedAmount As Decimal
        Get
            Return _TransactionDispensedAmount
        End Get
    End Property
    Public ReadOnly Property TransactionNotDispensedAmount As Decimal
        Get
            Return _TransactionNotDispensedAmount
        End Get
    End Property
    Public ReadOnly Property enuCurrency As enumCurrency
        Get
            Return _enuCurrency
        End Get
    End Property
#End Region

    Public ReadOnly Property FriendlyMessage As String
        Get
            Return bMessage.ToFriendlyHexString(False)
        End Get
    End Property

#Region " Set messages "
    ''' <summary>
    ''' Each request object is built only once: a second Set call, or a Set on a received message,
    ''' throws. iMessageID is advanced for the caller by GetRequest.
    ''' </summary>
    Public Sub SetAsSyncRequest(ByRef iMessageID As Byte)
        ' Verifica che l'oggetto non sia già stato impostato
        If Not Me.MessageType.Equals(enumMessageType.NotSetYet) Then
            Trace.WriteLine($"Error: This message is already set for '{Me.MessageType.GetDescription}'", "Cashmatic")
            Throw New ConstraintException($"This message is already set for '{Me.MessageType.GetDescription}'")
        End If
        ' Verifica che non sia già stata elaborata una risposta
        If Not Me.CommandResponse.Equals(enumCommandOrResponse.NotYetSet) Then
            Trace.WriteLine($"Error: This message is already consumed for '{Me.CommandResponse.GetDescription}'", "Cashmatic")
            Throw New ConstraintException($"This message is already consumed for '{Me.CommandResponse.GetDescription}'")
        End If
        ' Imposta la tipologia di operazione
        _CommandResponse = enumCommandOrResponse.Sync
        ' imposta la tipologia di messaggio
        _MessageType = enumMessageType.Sent
        ' Imposta il messaggio da inviare al dispositivo
        ' STX+ADDR+ID+LEN+DATA+K_CRC+ETX
        _bMessage = Me.GetRequest(iMessageID, New Byte() {CommandResponse.GetByteReference})
    End Sub
    Public Sub SetAsGetStatus(ByRef iMessageID As Byte)
        ' Verifica che l'oggetto non sia già stato impostato
        If Not Me.MessageType.Equals(enumMessageType.NotSetYet) Then
            Trace.WriteLine($"Error: This message is already set for '{Me.MessageType.GetDescription}'", "Cashmatic")
            Throw New ConstraintException($"This message is already set for '{Me.MessageType.GetDescription}'")
        End If
        ' Verifica che non sia già stata elaborata una risposta
        If Not Me.CommandResponse.Equals(enumCommandOrResponse.NotYetSet) Then
            Trace.WriteLine($"Error: This message is already consumed for '{Me.CommandResponse.GetDescription}'", "Cashmatic")
            Throw New ConstraintException($"This message is already consumed for '{Me.CommandResponse.GetDescription}'")
        End If
        ' Imposta la tipologia di operazione
        _CommandResponse = enumCommandOrResponse.Status
        ' imposta la tipologia di messaggio
        _MessageType = enumMessageType.Sent
        ' Imposta il messaggio da inviare al dispositivo
        ' STX+ADDR+ID+LEN+DATA+K_CRC+ETX
        _bMessage = Me.GetRequest(iMessageID, New Byte() {CommandResponse.GetByteReference})
    End Sub

    Public Sub SetAsCancelTransaction(ByRef iMessageID As Byte)
        ' Verifica che l'oggetto non sia già stato impostato
        If Not Me.MessageType.Equals(enumMessageType.NotSetYet) Then
            Trace.WriteLine($"Error: This message Is already set for '{Me.MessageType.GetDescription}'", "Cashmatic")
            Throw New ConstraintException($"This message is already set for '{Me.MessageType.GetDescription}'")
        End If
        ' Verifica che non sia già stata elaborata una risposta
        If Not Me.CommandResponse.Equals(enumCommandOrResponse.NotYetSet) Then
            Trace.WriteLine($"Error: This message is already consumed for '{Me.CommandResponse.GetDescription}'", "Cashmatic")
            Throw New ConstraintException($"This message is already consumed for '{Me.CommandResponse.GetDescription}'")
        End If
        ' Imposta la tipologia di operazione
        _CommandResponse = enumCommandOrResponse.CancelTransaction
        ' imposta la tipologia di messaggio
        _MessageType = enumMessageType.Sent
        ' Imposta il messaggio da inviare al dispositivo
        ' STX+ADDR+ID+LEN+DATA+K_CRC+ETX
        _bMessage = Me.GetRequest(iMessageID, New Byte() {CommandResponse.GetByteReference})
    End Sub


    ''' <summary>
    ''' With lReturns set, the request becomes StartWithdrawal and its body drops the trailing
    ''' four-character field, so it is 10 bytes instead of 14.
    ''' </summary>
    Public Sub SetAsStartTransaction(ByRef iMessageID As Byte, Amount As Decimal, enuCurrency As enumCurrency, lReturns As Boolean)
        ' Verifica che l'oggetto non sia già stato impostato
        If Not Me.MessageType.Equals(enumMessageType.NotSetYet) Then
            Throw New ConstraintException($"This message is already set for '{Me.MessageType.GetDescription}'")
        End If
        ' Verifica che non sia già stata elaborata una risposta
        If Not Me.CommandResponse.Equals(enumCommandOrResponse.NotYetSet) Then
            Throw New ConstraintException($"This message is already consumed for '{Me.CommandResponse.GetDescription}'")
        End If
        ' Imposta la tipologia di operazione
        _CommandResponse = If(lReturns, enumCommandOrResponse.StartWithdrawal, enumCommandOrResponse.StartTransaction)
        ' imposta la tipologia di messaggio
        _MessageType = enumMessageType.Sent
        _Amount = Amount
        _enuCurrency = enuCurrency

        ' Imposta il messaggio da inviare al dispositivo
        ' STX+ADDR+ID+LEN+DATA+K_CRC+ETX
        Dim bbody() As Byte = {Me.CommandResponse.GetByteReference}
        ' The amount goes out as eight ASCII digits of cents, so 12.50 becomes "00001250".
        ' Fractions of a cent are rounded by the format, and 1,000,000.00 or more yields more than
        ' eight digits.
        bbody = bbody.Append((Me.Amount * 100).ToString("00000000").ToByteArray(System.Text.Encoding.UTF8))
        bbody = bbody.Append({Me.enuCurrency.GetByteReference})
        If Not lReturns Then
            ' 0.ToString("0255") yields the four characters "0255", since only the first 0 is a
            ' digit placeholder and the rest are literals.
            bbody = bbody.Append(0.ToString("0255").ToByteArray(System.Text.Encoding.UTF8))
        End If
        _bMessage = GetRequest(iMessageID, bbody)
    End Sub
#End Region

    ''' <summary>
    ''' Aggiunge i dati ricevuti al messaggio in fase di costruzione
    ''' </summary>
    ''' <param name="DataReceived">Dati ricevuti su seriale e da aggiungere</param>
    ''' <remarks></remarks>
    Public Sub ReceivedData(DataReceived() As Byte)
        ' Verifica se è possibile elaborare questi dati
        If Not Me.MessageType.EqualsAny({enumMessageType.NotSetYet, enumMessageType.Received}) Then
            ' Il messaggio è già stato inviato
            Throw New ConstraintException($"This message is already set for '{Me.MessageType.GetDescription}'")
        End If
        ' Verifica che non sia già stata elaborata una risposta
        If Not Me.CommandResponse.Equals(enumCommandOrResponse.NotYetSet) Then
            Throw New ConstraintException($"This message is already consumed for '{Me.CommandResponse.GetDescription}'")
        End If
        ' Aggiungi i dati ricevuti al messaggio in fase di costruzione
        _bMessage = Me.bMessage.Append(DataReceived)
        ' Fragments from the serial line accumulate here until Validate. A message that was sent
        ' cannot take data.
        _MessageType = enumMessageType.Received
    End Sub

    ''' <summary>
    ''' Verifica se il messaggio è stato ricevuto per intero
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AllDataReceived() As Boolean
        ' The message counts as complete when the buffer starts with STX and currently ends with
        ' ETX. An empty buffer makes First throw rather than return False.
        If Me.bMessage.First = &H2 Then
            Return Me.bMessage.Last = &H3
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Verifica la correttezza dei dati ricevuti
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Validate(Optional WithStatus As Boolean = False)
        ' Verifica che il messaggio sia stato ricevuto
        If Not AllDataReceived() Then Throw New myAppException("Not all data received!")
        ' Copia il messaggio interno all'interno
        Dim lAfterETX As Boolean = False 'Cleanup second ESC CashMatic bug (CashMatic BUG)
        ' Keeps bytes up to and including the first ETX. Later bytes belong to the next reply and
        ' are moved to bUnusedMessage for the caller.
        Dim b() As Byte = bMessage.TakeWhile(Function(f)
                                                 If lAfterETX Then
                                                     Return False
                                                 End If
                                                 lAfterETX = f.Equals(J2.enumASCII.ETX.GetByteReference)
                                                 Return True
                                             End Function).ToArray
        ' Se ci sono dati non utilizzabili, vengono restituiti a parte
        If b.Count < bMessage.Count Then
            ' This is set only when extra bytes exist; otherwise it keeps its earlier value.
            _bUnusedMessage = bMessage.Skip(b.Count).ToArray
        End If
        ' From here on, bData and DataLength read the trimmed frame. The length check needs at
        ' least one data byte. That first byte is stored as the response code, which also makes
        ' any further ReceivedData call throw.
        _bMessage = b
        ' Verifica la lunghezza
        If (Not bData.Count > 0) OrElse (Not bData.Count = DataLength) Then Throw New myAppException("Data length is invalid")
        ' Imposta i dati con lo status
        Me._CommandResponse = bData(0)
        ' The status layout needs 35 data bytes: code, transaction status, device status, then
        ' four 8-digit amounts in cents at offsets 3, 11, 19 and 27.
        If WithStatus Then
            ' "0" + TYPE + SYSSTATUS + "0" + AMOUNT 
            Me._TransactionStatus = bData(1)
            Me._DeviceStatus = bData(2)
            ' "00001250" divided by 100 gives 12.50.
            Me._TransactionRequestedAmount = CDec(bData.Skip(3).Take(8).ToArray.ToStringUTF8) / 100
            Me._TransactionInsertedAmount = CDec(bData.Skip(11).Take(8).ToArray.ToStringUTF8) / 100
            Me._TransactionDispensedAmount = CDec(bData.Skip(19).Take(8).ToArray.ToStringUTF8) / 100
            Me._TransactionNotDispensedAmount = CDec(bData.Skip(27).Take(8).ToArray.ToStringUTF8) / 100

            ' The amounts are already stored when this throws, so the caller can still read them
            ' and DeviceStatus.
            If Not DeviceStatus.Equals(enumDeviceStatus.NoErrors) Then
                Throw New Exception($"Error: {DeviceStatus.GetDescription}")
            End If
        End If
    End Sub

#Region " Private Functions "
    ''' <summary>
    ''' Calcolo della firma HMAC
    ''' </summary>
    ''' <param name="bPassword">Password</param>
    ''' <param name="bBytesToSign">Messaggio da validare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CalculateHMAC(ByVal bPassword() As Byte, ByVal bBytesToSign() As Byte) As Byte()
        Dim oHMACSHA256 As New HMACSHA256(bPassword)
        Dim bComputedHash() As Byte = oHMACSHA256.ComputeHash(bBytesToSign)
        Dim bMAC64bits(7) As Byte
        ' The signature is the last 8 bytes of the HMAC-SHA256 hash, written as 16 uppercase hex
        ' characters with the high nibble first, so 0x3A becomes "3A".
        System.Array.Copy(bComputedHash, bComputedHash.Length - 8, bMAC64bits, 0, 8)
        Dim szHash As Byte() = New Byte(15) {}
        For bCnt As Integer = 0 To 7
            szHash(bCnt * 2 + 1) = Convert.ToByte("0123456789ABCDEF"(bMAC64bits(bCnt) And &HF))
            szHash(bCnt * 2) = Convert.ToByte("0123456789ABCDEF"(bMAC64bits(bCnt) >> 4 And &HF))
        Next
        Return szHash
    End Function
    ''' <summary>
    ''' The CRC is the XOR of the seed with every byte, sent as two uppercase hex characters. A
    ''' result of 0x0F goes out as "0F", that is bytes 0x30 0x46.
    ''' </summary>
    Private Function CalculateCRC(ByVal bBytesForCRC() As Byte, ByVal bSeed As Byte) As Byte()
        'Company's communication protocol say the calculation seed must be 0x55 = 85
        Dim bChecksum As Byte = bSeed
        Dim bCRC() As Byte = {}
        For Each b As Byte In bBytesForCRC
            bChecksum = bChecksum Xor b
        Next
        For Each szTemp As String In bChecksum.ToString("X2").SplitByLength(1)
            bCRC = bCRC.Append({CByte(Asc(szTemp))})
        Next
        Return bCRC
    End Function
    Private Function GetRequest(ByRef iMessageID As Byte, ByRef bBody() As Byte) As Byte()
        ' LEN is the body length plus 0x20, so a body longer than 223 bytes would overflow the
        ' Byte header.
        Dim bReturn() As Byte = {}
        ' STX+ADDR+ID+LEN+DATA+K_CRC+ETX
        Dim bHead() As Byte = {K_Address, iMessageID, bBody.Count + &H20}
        ' The header takes the current ID before the caller's counter moves on. After 0xFF the
        ' counter restarts at 0x20, so the increment never overflows.
        If iMessageID = &HFF Then
            iMessageID = &H20
        Else
            iMessageID += 1
        End If
        bReturn = bReturn.Append(bHead)
        bReturn = bReturn.Append(bBody)
        ' Order matters here. The HMAC covers ADDR, ID, LEN and body, and the CRC is then computed
        ' over those bytes plus the HMAC. STX and ETX are outside both.
        bReturn = bReturn.Append(Me.CalculateHMAC(K_Password.ToByteArray(System.Text.Encoding.ASCII), bReturn))
        bReturn = bReturn.Append(Me.CalculateCRC(bReturn, &H55))
        ' The final frame is STX, 3 header bytes, body, 16 HMAC bytes, 2 CRC bytes and ETX. A
        ' one-byte command therefore gives 24 bytes, matching the 4 and 19 that bData strips.
        Return (New Byte() {&H2}).Append(bReturn).Append({&H3})
    End Function
#End Region
End Class
