Imports System.Security.Cryptography
Imports System.Text
Imports Cashmatic_PI
Imports J2.J2Errors

Public Class CashmaticMessageTests

    <Fact>
    Public Sub RequestFrameHoldsHeaderBodyHmacCrcAndIsSetOnce()
        Dim oMessage As New CashmaticMessage
        Dim iId As Byte = &HFF
        ' iId is passed by reference and advanced by the call, which is why the asserts below see
        ' it changed.
        oMessage.SetAsStartTransaction(iId, 12.5D, enumCurrency.EUR, False)
        Dim b() As Byte = oMessage.bMessage

        ' STX, ADDR, ID, LEN = 14 + 0x20; the counter restarts at 0x20 after 0xFF.
        Assert.Equal(New Byte() {&H2, &H32, &HFF, &H2E}, b.Take(4).ToArray)
        Assert.Equal(&H20, iId)
        ' 12.50 goes on the wire as cents in 8 ASCII digits: 12.5 × 100 = 1250 → "00001250". It
        ' sits at offset 5, just after the command byte at offset 4.
        Assert.Equal("00001250", Encoding.ASCII.GetString(b, 5, 8))
        ' Body: command 0x22, the 8-digit amount, one currency byte and "0255". That is 1 + 8 + 1
        ' + 4 = 14 bytes, which matches LEN 0x2E.
        Assert.Equal(New Byte() {&H22}.Concat(Encoding.ASCII.GetBytes("00001250")).Concat({CByte(&H3A)}).Concat(Encoding.ASCII.GetBytes("0255")), oMessage.bData)
        Assert.Equal(1 + 3 + 14 + 16 + 2 + 1, b.Length)
        Assert.Equal(&H3, b.Last)
        ' The HMAC covers ADDR through the end of the body (17 bytes, STX excluded). Its last 8
        ' bytes are written as 16 hex characters at offsets 18 to 33.
        Dim bSigned() As Byte = b.Skip(1).Take(17).ToArray
        Dim bHash() As Byte = New HMACSHA256(Encoding.ASCII.GetBytes("password_di_24_caratteri")).ComputeHash(bSigned)
        Dim sHmac As String = String.Concat(bHash.Skip(24).Select(Function(x) x.ToString("X2")))
        Assert.Equal(sHmac, Encoding.ASCII.GetString(b, 18, 16))
        ' The checksum starts at 0x55 and XORs the 33 bytes from ADDR through the HMAC. It is
        ' written as two hex characters at offsets 34 and 35.
        Dim bCrc As Byte = b.Skip(1).Take(33).Aggregate(CByte(&H55), Function(c, x) c Xor x)
        Assert.Equal(bCrc.ToString("X2"), Encoding.ASCII.GetString(b, 34, 2))

        ' A message that has already been built refuses a second Set call.
        Assert.Throws(Of ConstraintException)(Sub() oMessage.SetAsSyncRequest(iId))

        ' A withdrawal drops the trailing "0255": 10 body bytes.
        Dim oRefund As New CashmaticMessage
        oRefund.SetAsStartTransaction(iId, 5D, enumCurrency.EUR, True)
        Assert.Equal(&H26, oRefund.bData(0))
        Assert.Equal(10, oRefund.bData.Length)
        ' 10 body bytes + 0x20 = 0x2A.
        Assert.Equal(&H2A, oRefund.bMessage(3))
    End Sub

    ''' <summary>
    ''' A closed status reply holds OK, 0x51 (closed) and the device byte, then four 8-digit cent
    ''' amounts: requested 12.50, inserted 20.00, dispensed 7.50 and not dispensed 0.
    ''' </summary>
    Private Shared Function StatusReply(device As Byte) As Byte()
        Return CashMachine.Frame(&H21, New Byte() {&HF0, &H51, device}.Concat(Encoding.ASCII.GetBytes("00001250" & "00002000" & "00000750" & "00000000")).ToArray)
    End Function

    <Fact>
    Public Sub StatusReplyInFragmentsGivesItsAmounts()
        Dim b() As Byte = StatusReply(&HAA)
        Dim oMessage As New CashmaticMessage
        ' The first 10 bytes contain no ETX, so the message stays incomplete until the rest
        ' arrives.
        oMessage.ReceivedData(b.Take(10).ToArray)
        Assert.False(oMessage.AllDataReceived)
        oMessage.ReceivedData(b.Skip(10).ToArray)
        Assert.True(oMessage.AllDataReceived)

        oMessage.Validate(True)
        Assert.Equal(enumCommandOrResponse.OK, oMessage.CommandResponse)
        Assert.Equal(enumTransactionStatus.Closed, oMessage.TransactionStatus)
        Assert.Equal(12.5D, oMessage.TransactionRequestedAmount)
        Assert.Equal(20D, oMessage.TransactionInsertedAmount)
        Assert.Equal(7.5D, oMessage.TransactionDispensedAmount)
        Assert.Equal(0D, oMessage.TransactionNotDispensedAmount)
        Assert.Empty(oMessage.bUnusedMessage)
        ' Once a message is complete, further bytes are refused.
        Assert.Throws(Of ConstraintException)(Sub() oMessage.ReceivedData({&H2}))
    End Sub

    <Fact>
    Public Sub DeviceFaultThrowsWithTheAmountsKept()
        Dim oMessage As New CashmaticMessage
        oMessage.ReceivedData(StatusReply(&HAB))
        ' Device byte 0xAB makes Validate throw with the enum member's name, yet the parsed
        ' amounts can still be read afterwards.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() oMessage.Validate(True))
        Assert.Equal("Error: NotesMechanismError", ex.Message)
        Assert.Equal(enumDeviceStatus.NotesMechanismError, oMessage.DeviceStatus)
        Assert.Equal(20D, oMessage.TransactionInsertedAmount)
    End Sub

    <Fact>
    Public Sub SecondReplyInOneReadIsLeftUnused()
        Dim bSecond() As Byte = CashMachine.Frame(&H22, {&HF4})
        Dim oMessage As New CashmaticMessage
        ' Two replies arrive in one read. The first (1 data byte + 23 = 24 bytes) becomes the
        ' message, and the whole second frame is kept in bUnusedMessage.
        oMessage.ReceivedData(CashMachine.Frame(&H21, {&HF0}).Concat(bSecond).ToArray)
        oMessage.Validate()
        Assert.Equal(enumCommandOrResponse.OK, oMessage.CommandResponse)
        Assert.Equal(bSecond, oMessage.bUnusedMessage)
        Assert.Equal(24, oMessage.bMessage.Length)
    End Sub

    <Fact>
    Public Sub WrongLengthThrows()
        Dim b() As Byte = CashMachine.Frame(&H21, {&HF0, &H51})
        ' LEN goes from 0x22 (2 data bytes) to 0x23, so the declared length no longer matches the
        ' frame size. The expected error is the length one.
        b(3) = &H23
        Dim oMessage As New CashmaticMessage
        oMessage.ReceivedData(b)
        Assert.Equal("Data length is invalid", Assert.Throws(Of myAppException)(Sub() oMessage.Validate()).Message)
    End Sub
End Class
