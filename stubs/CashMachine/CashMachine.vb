' Stand-in for the Cashmatic cash machine: a TCP server on 127.0.0.1 that frames and checks
' messages as CashmaticMessage does and works out every reply from what it was sent and what
' it holds. Amounts are kept in cents.
' Start: CashMachine.exe [--port 50301] [--note 20] [--float 100] [--fault notes|coins] [--busy]
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

Public Class CashMachine
    Const K_Password = "password_di_24_caratteri"
    Const OK As Byte = &HF0, Unknown As Byte = &HF2, OutOfRange As Byte = &HF4, CannotBeProcessed As Byte = &HF5, ChecksumError As Byte = &HF7
    Const Open As Byte = &H50, Closed As Byte = &H51

    ''' <summary>The note that the customer puts in at each status poll of a sale; 0 puts in nothing.</summary>
    Public Property NoteCents As Long
    ''' <summary>The cash that the machine can pay out.</summary>
    Public Property FloatCents As Long
    ''' <summary>&amp;HAA, or the mechanism fault &amp;HAB (notes) / &amp;HAC (coins).</summary>
    Public Property DeviceStatus As Byte = &HAA
    Public Property TransactionOpen As Boolean
    Public Property RequestedCents As Long
    Public Property InsertedCents As Long
    Public Property DispensedCents As Long
    Public Property NotDispensedCents As Long
    ''' <summary>The command byte of every request that passed its checks, in order.</summary>
    Public ReadOnly Commands As New List(Of Byte)

    Private ReadOnly oListener As TcpListener
    ''' <summary>A sale started here is open: its customer puts notes in (a busy machine's transaction has none).</summary>
    Private lPaying As Boolean

    ''' <summary>Port 0 takes a free one (see Port).</summary>
    Public Sub New(port As Integer, noteCents As Long, floatCents As Long, Optional deviceStatus As Byte = &HAA, Optional busy As Boolean = False)
        Me.NoteCents = noteCents
        Me.FloatCents = floatCents
        Me.DeviceStatus = deviceStatus
        If busy Then
            TransactionOpen = True
            RequestedCents = 1000
        End If
        oListener = New TcpListener(IPAddress.Loopback, port)
        oListener.Start()
        Dim t As New Threading.Thread(AddressOf Accept) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(oListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub [Stop]()
        oListener.Stop()
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim oClient As TcpClient = oListener.AcceptTcpClient()
                Dim t As New Threading.Thread(Sub() Serve(oClient)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As Exception ' stopped
        End Try
    End Sub

    ''' <summary>Answers each frame (up to its ETX) that the client sends, until it closes.</summary>
    Private Sub Serve(oClient As TcpClient)
        Using oClient
            Dim oStream As NetworkStream = oClient.GetStream
            Dim lstBuffer As New List(Of Byte)
            Dim b(1023) As Byte
            Try
                Do
                    Dim n As Integer = oStream.Read(b, 0, b.Length)
                    If n = 0 Then Exit Do
                    lstBuffer.AddRange(b.Take(n))
                    Dim iEnd As Integer = lstBuffer.IndexOf(&H3)
                    While iEnd >= 0
                        Dim bReply() As Byte = Reply(lstBuffer.Take(iEnd + 1).ToArray)
                        lstBuffer.RemoveRange(0, iEnd + 1)
                        oStream.Write(bReply, 0, bReply.Length)
                        iEnd = lstBuffer.IndexOf(&H3)
                    End While
                Loop
            Catch ex As IO.IOException
            End Try
        End Using
    End Sub

    ''' <summary>The reply to one request frame, echoing its ID.</summary>
    Private Function Reply(bFrame() As Byte) As Byte()
        Dim iLength As Integer = If(bFrame.Length > 3, bFrame(3) - &H20, -1)
        Dim bId As Byte = If(bFrame.Length > 2, bFrame(2), 0)
        If bFrame(0) <> &H2 OrElse iLength < 1 OrElse bFrame.Length <> iLength + 23 Then Return Frame(bId, {ChecksumError})
        Dim bSigned() As Byte = bFrame.Skip(1).Take(3 + iLength).ToArray
        Dim bHMAC() As Byte = bFrame.Skip(4 + iLength).Take(16).ToArray
        Dim bCRC() As Byte = bFrame.Skip(20 + iLength).Take(2).ToArray
        If Not bHMAC.SequenceEqual(HMAC(bSigned)) OrElse Not bCRC.SequenceEqual(CRC(bSigned.Concat(bHMAC).ToArray)) Then
            Return Frame(bId, {ChecksumError})
        End If
        Dim bData() As Byte = bSigned.Skip(3).ToArray
        SyncLock Me
            Commands.Add(bData(0))
            Return Frame(bId, Answer(bData))
        End SyncLock
    End Function

    Private Function Answer(bData() As Byte) As Byte()
        Select Case bData(0)
            Case &H21 ' Sync
                Return {OK}
            Case &H2C ' Status: a sale in progress takes one more note
                If lPaying AndAlso NoteCents > 0 Then
                    InsertedCents += NoteCents
                    If InsertedCents >= RequestedCents Then
                        DispensedCents = InsertedCents - RequestedCents
                        FloatCents += InsertedCents - DispensedCents
                        TransactionOpen = False
                        lPaying = False
                    End If
                End If
                Dim sAmounts As String = String.Concat({RequestedCents, InsertedCents, DispensedCents, NotDispensedCents}.Select(Function(c) c.ToString("00000000")))
                Return New Byte() {OK, If(TransactionOpen, Open, Closed), DeviceStatus}.Concat(Encoding.ASCII.GetBytes(sAmounts)).ToArray
            Case &H22 ' Start transaction: amount, currency, "0255"
                Dim lAmount As Long = Amount(bData)
                If lAmount = 0 Then Return {OutOfRange}
                If TransactionOpen Then Return {CannotBeProcessed}
                Begin(lAmount)
                TransactionOpen = True
                lPaying = True
                Return {OK}
            Case &H26 ' Start withdrawal: pays out what the float allows
                Begin(Amount(bData))
                DispensedCents = Math.Min(RequestedCents, FloatCents)
                NotDispensedCents = RequestedCents - DispensedCents
                FloatCents -= DispensedCents
                Return {OK}
            Case &H23 ' Cancel: pays back what was put in
                If Not TransactionOpen Then Return {CannotBeProcessed}
                DispensedCents = InsertedCents
                TransactionOpen = False
                lPaying = False
                Return {OK}
            Case Else
                Return {Unknown}
        End Select
    End Function

    Private Sub Begin(lAmount As Long)
        RequestedCents = lAmount
        InsertedCents = 0
        DispensedCents = 0
        NotDispensedCents = 0
    End Sub

    Private Shared Function Amount(bData() As Byte) As Long
        Return Long.Parse(Encoding.ASCII.GetString(bData, 1, 8))
    End Function

    ''' <summary>STX, ADDR, ID, LEN (data + 0x20), data, HMAC, CRC, ETX.</summary>
    Public Shared Function Frame(bId As Byte, bData() As Byte) As Byte()
        Dim bSigned() As Byte = New Byte() {&H32, bId, CByte(bData.Length + &H20)}.Concat(bData).ToArray
        Dim bHMAC() As Byte = HMAC(bSigned)
        Return New Byte() {&H2}.Concat(bSigned).Concat(bHMAC).Concat(CRC(bSigned.Concat(bHMAC).ToArray)).Concat({CByte(&H3)}).ToArray
    End Function

    ''' <summary>The last 8 bytes of the HMAC-SHA256, as 16 upper-case hex characters.</summary>
    Private Shared Function HMAC(bSigned() As Byte) As Byte()
        Dim bHash() As Byte = New HMACSHA256(Encoding.ASCII.GetBytes(K_Password)).ComputeHash(bSigned)
        Return Encoding.ASCII.GetBytes(String.Concat(bHash.Skip(24).Select(Function(b) b.ToString("X2"))))
    End Function

    ''' <summary>0x55 XOR every byte, as 2 upper-case hex characters.</summary>
    Private Shared Function CRC(bBytes() As Byte) As Byte()
        Return Encoding.ASCII.GetBytes(bBytes.Aggregate(CByte(&H55), Function(c, b) c Xor b).ToString("X2"))
    End Function

    Public Shared Sub Main(args() As String)
        Dim Arg = Function(name As String, sDefault As String) If(Array.IndexOf(args, name) >= 0 AndAlso Array.IndexOf(args, name) + 1 < args.Length, args(Array.IndexOf(args, name) + 1), sDefault)
        Dim sFault As String = Arg("--fault", "")
        Dim oMachine As New CashMachine(CInt(Arg("--port", "50301")),
                                        CLng(Decimal.Parse(Arg("--note", "20"), Globalization.CultureInfo.InvariantCulture) * 100),
                                        CLng(Decimal.Parse(Arg("--float", "100"), Globalization.CultureInfo.InvariantCulture) * 100),
                                        If(sFault = "notes", &HAB, If(sFault = "coins", &HAC, &HAA)),
                                        args.Contains("--busy"))
        Console.WriteLine($"Cash machine stand-in listening on {oMachine.oListener.LocalEndpoint}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class
