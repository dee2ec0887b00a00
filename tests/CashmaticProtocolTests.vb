Imports System.Net
Imports System.Net.Sockets
Imports Cashmatic_PI
Imports IBSPI

''' <summary>CashmaticProtocol against the cash-machine stand-in, on a free loopback port.</summary>
Public Class CashmaticProtocolTests
    Implements ILogToEventViewer

    ''' <summary>
    ''' Receives what the protocol logs through this class as its ILogToEventViewer.
    ''' </summary>
    Private ReadOnly lstLog As New List(Of String)
    ''' <summary>
    ''' Written from whichever thread raises Progress. The abort tests read it while Run is still
    ''' going on a task, hence the SyncLock around each access.
    ''' </summary>
    Private ReadOnly lstProgress As New List(Of String)
    Private WithEvents oProtocol As New CashmaticProtocol

    Public Sub LogErrorToEventViewer(ex As Exception) Implements ILogToEventViewer.LogErrorToEventViewer
        lstLog.Add("Error: " & ex.Message)
    End Sub

    Public Sub LogInfoToEventViewer(msg As String) Implements ILogToEventViewer.LogInfoToEventViewer
        lstLog.Add(msg)
    End Sub

    Private Sub oProtocol_Progress(StatusType As enumLogType, strMessage As String) Handles oProtocol.Progress
        SyncLock lstProgress
            lstProgress.Add(strMessage)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs GetAuthorisation synchronously on the calling thread; lReturns True asks for a refund
    ''' instead of a sale.
    ''' </summary>
    Private Function Run(port As Integer, amount As Decimal, lReturns As Boolean) As Boolean
        oProtocol.Settings = Settings(port)
        oProtocol.oLogToEventViewer = Me
        oProtocol.TenderedAmount = amount
        Return oProtocol.GetAuthorisation(lReturns)
    End Function

    <Fact>
    Public Sub SaleTakesNotesUntilPaidAndGivesChange()
        ' Each poll adds a 5.00 note. 12.50 takes three notes (5, 10, 15), leaving 2.50 change.
        ' The float grows by 15.00 − 2.50 = 12.50.
        Dim oMachine As New CashMachine(0, 500, 10000)
        Assert.True(Run(oMachine.Port, 12.5D, False))
        Dim oLast As CashmaticMessage = oProtocol.lstCashmaticMessages.Last
        Assert.Equal(enumCommandOrResponse.OK, oLast.CommandResponse)
        Assert.Equal(enumTransactionStatus.Closed, oLast.TransactionStatus)
        Assert.Equal({12.5D, 15D, 2.5D, 0D}, {oLast.TransactionRequestedAmount, oLast.TransactionInsertedAmount, oLast.TransactionDispensedAmount, oLast.TransactionNotDispensedAmount})
        Assert.Equal({"Tendered 5.00", "Tendered 10.00", "Tendered 12.50"}, lstProgress.Where(Function(s) s.StartsWith("Tendered")))
        Assert.Equal(CLng(10000 + 1250), oMachine.FloatCents)
    End Sub

    <Fact>
    Public Sub RefundBeyondTheFloatLeavesTheRestNotDispensed()
        ' The machine pays out min(50.00, 30.00) = 30.00 from a 30.00 float and reports 20.00 as
        ' not dispensed. Progress shows the withdrawal as a negative amount.
        Dim oMachine As New CashMachine(0, 500, 3000)
        Assert.True(Run(oMachine.Port, 50D, True))
        Dim oLast As CashmaticMessage = oProtocol.lstCashmaticMessages.Last
        Assert.Equal(enumTransactionStatus.Closed, oLast.TransactionStatus)
        Assert.Equal(30D, oLast.TransactionDispensedAmount)
        Assert.Equal(20D, oLast.TransactionNotDispensedAmount)
        Assert.Contains("Withdrawn -30.00", lstProgress)
    End Sub

    ''' <summary>Each failure comes back as False and an Error progress, logged, never thrown.</summary>
    <Theory>
    <InlineData(0, &HAA, False, "Error: OutOfRange")>
    <InlineData(5, &HAA, True, "Cash Machine is in use!")>
    <InlineData(5, &HAC, False, "Error: CoinsMechanismError")>
    Public Sub MachineErrorsAreReportedNotThrown(amount As Decimal, device As Byte, busy As Boolean, expected As String)
        ' The cases are: an amount of 0, which the machine rejects with OutOfRange; a machine
        ' already holding an open 10.00 transaction; and a coins-mechanism fault reported in the
        ' status byte.
        Dim oMachine As New CashMachine(0, 500, 10000, device, busy)
        Assert.False(Run(oMachine.Port, amount, False))
        Assert.Equal(expected, lstProgress.Last)
        Assert.Contains("Error: " & expected, lstLog)
        ' A transaction found open belongs to another sale or refund: it is left open.
        Assert.Equal(busy, oMachine.TransactionOpen)
    End Sub

    <Fact>
    Public Sub UnreachableMachineIsReportedNotThrown()
        Dim oMachine As New CashMachine(0, 500, 10000)
        ' With the listener stopped the connection fails, so exactly one progress message and an
        ' error log entry are expected.
        oMachine.Stop()
        Assert.False(Run(oMachine.Port, 5D, False))
        Assert.Single(lstProgress)
        Assert.StartsWith("Error: ", lstLog.First)
    End Sub

    ''' <summary>Waits until the machine has reported the sale open (a "Tendered" progress).</summary>
    Private Sub PumpUntilTendered()
        PumpUntil(Function()
                      ' Locked because Progress is raised on the task that runs Run.
                      SyncLock lstProgress
                          Return lstProgress.Any(Function(s) s.StartsWith("Tendered"))
                      End SyncLock
                  End Function)
    End Sub

    <Fact>
    Public Sub AbortDuringSaleCancelsTheMachinesTransaction()
        ' NoteCents 0 means no note is ever inserted, so the sale stays open until it is aborted.
        Dim oMachine As New CashMachine(0, 0, 10000)
        ' Run goes on a task so this thread stays free to call AbortTransaction while
        ' GetAuthorisation is polling.
        Dim tRun As Task(Of Boolean) = Task.Run(Function() Run(oMachine.Port, 5D, False))
        PumpUntilTendered()
        Assert.True(oMachine.TransactionOpen)
        oProtocol.AbortTransaction()
        Assert.False(tRun.Result)
        Assert.Equal("User cancelled the transaction manually!", lstProgress.Last)
        ' 0x23 is the cancel command. The machine closes the transaction and pays back what was
        ' inserted, which is nothing here.
        Assert.Equal(&H23, oMachine.Commands.Last)
        Assert.False(oMachine.TransactionOpen)
    End Sub

    <Fact>
    Public Sub AbortEndsWhenTheMachineDoesNotAnswerTheCancel()
        Dim oMachine As New CashMachine(0, 0, 10000)
        ' Behind the proxy the cancel never reaches the machine and gets no reply. The test still
        ' expects GetAuthorisation to end within 30 seconds.
        Dim tRun As Task(Of Boolean) = Task.Run(Function() Run(MuteCancelProxy(oMachine.Port), 5D, False))
        PumpUntilTendered()
        oProtocol.AbortTransaction()
        Assert.True(tRun.Wait(30000), "no end after the unanswered cancel")
        Assert.False(tRun.Result)
        Assert.Equal("User cancelled the transaction manually!", lstProgress.Last)
    End Sub

    ''' <summary>Passes one connection on to the machine, but swallows cancel requests (0x23).</summary>
    Private Function MuteCancelProxy(port As Integer) As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Task.Run(Sub()
                     ' Only one connection is accepted, and it is passed on to the machine's
                     ' address taken from the test settings.
                     Using oClient As TcpClient = oListener.AcceptTcpClient, oMachine As New TcpClient(Settings(port).CashmaticIP, port)
                         Dim oIn As NetworkStream = oClient.GetStream, oOut As NetworkStream = oMachine.GetStream
                         ' Replies from the machine are copied back to the protocol on a separate
                         ' task.
                         Task.Run(Sub() oOut.CopyTo(oIn))
                         Dim b(1023) As Byte
                         Dim n As Integer = oIn.Read(b, 0, b.Length)
                         While n > 0
                             ' Byte 4 of a request frame is its command (after STX, ADDR, ID and
                             ' LEN). A read whose byte 4 is 0x23 is dropped rather than forwarded.
                             If b(4) <> &H23 Then oOut.Write(b, 0, n)
                             n = oIn.Read(b, 0, b.Length)
                         End While
                     End Using
                 End Sub)
        Return CType(oListener.LocalEndpoint, IPEndPoint).Port
    End Function

    <Fact>
    Public Sub ExchangeLogHoldsEveryMessagesBytes()
        Dim oMachine As New CashMachine(0, 2000, 10000)
        ' A 20.00 note covers 5.00 on the first poll after the start. The status sent before the
        ' start inserts nothing, because no sale is open yet.
        Assert.True(Run(oMachine.Port, 5D, False))
        ' Sync, status, start and one poll: a request and a reply each.
        Assert.Equal(8, oProtocol.lstCashmaticMessages.Count)
        Dim sLog As String = lstLog.Single
        ' STX 02, ADDR 32, the first ID 0x20, then LEN 0x21 for the Sync request's single data
        ' byte.
        Assert.StartsWith("02 32 20 21 ", sLog)
        For Each oMessage As CashmaticMessage In oProtocol.lstCashmaticMessages
            Assert.Contains(oMessage.FriendlyMessage, sLog)
        Next
    End Sub
End Class
