' Drives a Cashmatic cash machine over TCP for one sale or refund, and records every request and
' reply as a CashmaticMessage in lstCashmaticMessages. GetAuthorisation opens the connection and
' sends a sync request. It then checks through GetStatus that no transaction is open, sends the
' start request, and polls GetStatus until the machine reports the transaction Closed.
' GetAuthorisation, GetStatus, CancelTransaction and IsConnected all share oClient and oStream, so
' the helpers work only while GetAuthorisation holds the connection open. If anything fails after
' the start request is built, CancelTransaction runs before the connection closes, and the
' collected messages are logged at the end.
Imports System.Net.Sockets
Imports IBSPI
Imports J2
Imports J2.J2Errors

Public Class CashmaticProtocol

    ''' <summary>
    ''' Set by each GetAuthorisation call from its lReturns argument. While it is DispensingCash,
    ''' AbortTransaction does nothing.
    ''' </summary>
    Public Property enuCashType As enumCashType = enumCashType.Unknown
    Public Property oLogToEventViewer As ILogToEventViewer = Nothing

    Public Event Progress As delProgress

    Public Property Settings As clsCashmaticPluginSettings = Nothing

    ''' <summary>
    ''' Amount sent in the start transaction request; set it before calling GetAuthorisation.
    ''' </summary>
    Public Property TenderedAmount As Decimal = 0
    Public Property CashbackAmount As Decimal = 0

    ''' <summary>
    ''' Largest number of bytes taken from the stream in one read.
    ''' </summary>
    Const K_BufferSize As Integer = 1024
    ''' <summary>
    ''' Milliseconds that CancelTransaction waits for the first byte of the cancel reply before it
    ''' gives up.
    ''' </summary>
    Const K_CancelReplyTimeout As Integer = 10000

    ''' <summary>
    ''' Every request and reply of the current GetAuthorisation call, in send and receive order.
    ''' GetStatus and CancelTransaction append to it too. It is cleared at the start of each call
    ''' and joined into the log in the Finally block.
    ''' </summary>
    Public ReadOnly lstCashmaticMessages As New List(Of CashmaticMessage)
    ''' <summary>
    ''' Passed to every request builder; ResetMessageID sets it back to 32 at the start of each
    ''' authorisation.
    ''' </summary>
    Private iMessageID As Byte = 32
    ''' <summary>
    ''' Set by AbortTransaction and cleared at the start of GetAuthorisation. The wait loops there
    ''' throw when they see it, which leads to the cancel path in the Catch block. GetStatus does
    ''' not read it.
    ''' </summary>
    Private _AbortingTransaction As Boolean = False

    Private oClient As TcpClient = Nothing
    Private oStream As NetworkStream = Nothing

    ''' <summary>
    ''' Does not talk to the machine; it only sets _AbortingTransaction, which the running
    ''' GetAuthorisation notices at its next wait or poll check.
    ''' </summary>
    Public Sub AbortTransaction()
        Trace.WriteLine("Requested Transaction Cancel by user.", "Cashmatic")
        If enuCashType.Equals(enumCashType.DispensingCash) Then
            Trace.WriteLine("Cancel Transaction ignored as machine is dispensing cash!", "Cashmatic")
        Else
            _AbortingTransaction = True
        End If
    End Sub

    Dim _LogRowNumber As Object = 0

#Region "Methods"

    Private Sub ResetMessageID()
        iMessageID = 32
    End Sub

    ''' <summary>
    ''' Runs one whole cash transaction. It returns True when the transaction completed and False
    ''' after any exception; the exception is traced, raised as an Error Progress event and logged,
    ''' not rethrown. lReturns False starts a sale (AcceptingCash) and True a refund
    ''' (DispensingCash). Settings, TenderedAmount and oLogToEventViewer must be set first. The call
    ''' blocks its thread, sleeping between polls, until the machine reports Closed or a cancel or
    ''' error occurs.
    ''' </summary>
    Public Function GetAuthorisation(lReturns As Boolean) As Boolean

        Trace.WriteLine("Starting Authorisation ...", "Cashmatic")
        enuCashType = If(lReturns = False, enumCashType.AcceptingCash, enumCashType.DispensingCash)
        Trace.WriteLine($"Type:  {enuCashType.GetDescription}", "Cashmatic")

        Trace.WriteLine("Initialising variables ...", "Cashmatic")
        Dim blnError As Boolean = False
        Dim blnTransactionStarted As Boolean = False
        ' Cleared so that an abort requested during an earlier call does not cancel this one.
        _AbortingTransaction = False

        Trace.WriteLine("Clearing Message list...", "Cashmatic")
        lstCashmaticMessages.Clear()

        Try
            Trace.WriteLine("Resetting Message ID...", "Cashmatic")
            ResetMessageID()

            Trace.WriteLine($"Starting new transaction with MessageID: {iMessageID}", "Cashmatic")

            ' The constructor connects at once, so an unreachable machine throws here and reaches
            ' the Catch before any transaction has started.
            oClient = New TcpClient(Settings.CashmaticIP, Settings.CashmaticPort)
            If Not IsConnected() Then
                Throw New myAppException("TCP Client Not connected!")
            End If

            ' Kept in the field so that GetStatus and CancelTransaction reuse this stream.
            oStream = oClient.GetStream

            Dim oMessage As CashmaticMessage = Nothing

#Region "Get Sync"
            ' Each request and each reply gets its own entry in lstCashmaticMessages; the first
            ' exchange is a sync.
            lstCashmaticMessages.Add(New CashmaticMessage)
            oMessage = lstCashmaticMessages.Last
            Call oMessage.SetAsSyncRequest(iMessageID)
            Trace.WriteLine($">>> Sync {oMessage.FriendlyMessage}", "Cashmatic")
            If oStream.CanWrite Then
                oStream.Write(oMessage.bMessage, 0, oMessage.bMessage.Length)
            Else
                Throw New myAppException("Cannot write to Network Stream!")
            End If

            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request Sent! Waiting for reply!")

            ' Waits in 200 ms steps for the first reply byte. The condition reads as (left Ctrl
            ' AndAlso Shift held) OrElse aborting, so either the key chord or AbortTransaction
            ' ends the wait with an exception.
            While Not oStream.DataAvailable

                If J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_LCONTROL) AndAlso J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_SHIFT) OrElse _AbortingTransaction Then
                    Throw New myAppException("User cancelled the transaction manually!")
                End If

                Threading.Thread.Sleep(200)

            End While

            lstCashmaticMessages.Add(New CashmaticMessage)
            oMessage = lstCashmaticMessages.Last

            If oStream.CanRead Then
                Do
                    If J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_LCONTROL) AndAlso J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_SHIFT) OrElse _AbortingTransaction Then
                        Throw New myAppException("User cancelled the transaction manually!")
                    End If

                    If Not IsConnected() Then
                        Throw New myAppException("TCP Client Disconnected!")
                    End If

                    If oStream.DataAvailable Then
                        ' Incoming message may be larger than the buffer size.
                        Dim bBuffer As Byte() = New Byte(K_BufferSize) {}
                        ' Only the bytes actually read are passed on, so ReceivedData builds up a
                        ' message split over several reads until AllDataReceived is True.
                        Dim iNumberOfBytesRead As Integer = oStream.Read(bBuffer, 0, K_BufferSize)
                        oMessage.ReceivedData(bBuffer.Take(iNumberOfBytesRead).ToArray)
                    End If

                Loop Until oMessage.AllDataReceived()

                Trace.WriteLine($"<<< {oMessage.FriendlyMessage}", "Cashmatic")
                oMessage.Validate()

                ' A non-OK sync reply aborts before any transaction exists, so the Catch sends no
                ' cancel.
                If Not oMessage.CommandResponse.Equals(enumCommandOrResponse.OK) Then
                    Throw New myAppException($"Error: {oMessage.CommandResponse.GetDescription}")
                End If
            Else
                Throw New myAppException($"Cannot read from Network Stream!")
            End If

#End Region

#Region "Get Status"

            ' Refuses to start while the machine reports a transaction Open.
            oMessage = GetStatus()
            oMessage.Validate(True)
            If oMessage.TransactionStatus.Equals(enumTransactionStatus.Open) Then
                Throw New myAppException($"Cash Machine is in use!")
            End If

#End Region

#Region "Start Transaction"

            ' Set before the start request is sent, so even a failed write or a rejected start
            ' leads to CancelTransaction. That method checks the status itself and throws if
            ' nothing is open, and the Catch only traces that error.
            blnTransactionStarted = True
            lstCashmaticMessages.Add(New CashmaticMessage)
            oMessage = lstCashmaticMessages.Last

            ' The amount is sent in EUR, the only enumCurrency member, and lReturns selects sale
            ' or refund within the request.
            Call oMessage.SetAsStartTransaction(iMessageID, TenderedAmount, enumCurrency.EUR, lReturns)
            Trace.WriteLine($"{If(lReturns = False, "Sale", "Refund")} for {TenderedAmount.ToString("F2")}", "Cashmatic")
            Trace.WriteLine($">>> {If(lReturns = False, "Sale", "Refund")} {oMessage.FriendlyMessage}", "Cashmatic")
            If oStream.CanWrite Then
                oStream.Write(oMessage.bMessage, 0, oMessage.bMessage.Length)
            Else
                Throw New myAppException("Cannot write to Network Stream!")
            End If

            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request Sent! Waiting for reply!")

            While Not oStream.DataAvailable

                If J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_LCONTROL) AndAlso J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_SHIFT) OrElse _AbortingTransaction Then
                    Throw New myAppException("User cancelled the transaction manually!")
                End If

                Threading.Thread.Sleep(200)

            End While

            lstCashmaticMessages.Add(New CashmaticMessage)
            oMessage = lstCashmaticMessages.Last

            If oStream.CanRead Then
                Do
                    If J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_LCONTROL) AndAlso J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_SHIFT) OrElse _AbortingTransaction Then
                        Throw New myAppException("User cancelled the transaction manually!")
                    End If

                    If Not IsConnected() Then
                        Throw New myAppException("TCP Client Disconnected!")
                    End If

                    If oStream.DataAvailable Then
                        ' Incoming message may be larger than the buffer size.
                        Dim bBuffer As Byte() = New Byte(K_BufferSize) {}
                        Dim iNumberOfBytesRead As Integer = oStream.Read(bBuffer, 0, K_BufferSize)
                        oMessage.ReceivedData(bBuffer.Take(iNumberOfBytesRead).ToArray)
                    End If

                Loop Until oMessage.AllDataReceived()

                Trace.WriteLine($"<<< {oMessage.FriendlyMessage}", "Cashmatic")
                ' Any bytes left in bUnusedMessage after validation are fed into a new message and
                ' validated the same way until none remain. Every reply must be OK, and oMessage
                ' ends as the last one parsed.
                Do
                    oMessage.Validate()

                    If Not oMessage.CommandResponse.Equals(enumCommandOrResponse.OK) Then
                        Throw New myAppException($"Error: {oMessage.CommandResponse.GetDescription}")
                    End If

                    If oMessage.bUnusedMessage.Count = 0 Then Exit Do

                    Dim arrTempUnusedMessage As Byte() = oMessage.bUnusedMessage
                    lstCashmaticMessages.Add(New CashmaticMessage)
                    oMessage = lstCashmaticMessages.Last
                    oMessage.ReceivedData(arrTempUnusedMessage)

                Loop
            Else
                Throw New myAppException($"Cannot read from Network Stream!")
            End If

            ' Polls status every 400 ms and reports the running net amount until a reply is OK and
            ' Closed. The user checks come after the exit test, so a Closed reply ends the loop
            ' even if a cancel was requested.
            Do

                oMessage = GetStatus()
                oMessage.Validate(True)

                ' Net amount is inserted minus dispensed. Inserted 10.00 and dispensed 0 reports
                ' Tendered 10.00; inserted 20.00 and dispensed 25.00 gives -5.00 and reports
                ' Withdrawn -5.00.
                RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, $"{If((oMessage.TransactionInsertedAmount - oMessage.TransactionDispensedAmount) < 0, "Withdrawn", "Tendered")} {(oMessage.TransactionInsertedAmount - oMessage.TransactionDispensedAmount).ToString("F2")}")

                If oMessage.CommandResponse.Equals(enumCommandOrResponse.OK) AndAlso oMessage.TransactionStatus.Equals(enumTransactionStatus.Closed) Then Exit Do

                If J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_LCONTROL) AndAlso J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_SHIFT) OrElse _AbortingTransaction Then
                    Throw New myAppException("User cancelled the transaction manually!")
                End If

                Threading.Thread.Sleep(400)

            Loop

#End Region

            oStream.Close()
            oStream.Dispose()
            oClient.Close()
            oClient.Dispose()

        Catch oex As Exception
            blnError = True
            Try
                ' Runs before Finally closes the connection, so the cancel request can still reach
                ' the machine. Only a transaction that this call started is cancelled, never one
                ' found open before it. A failed cancel is only traced, so the original error is
                ' still reported.
                If blnTransactionStarted Then CancelTransaction()
            Catch oCancelEx As Exception
                Trace.WriteLine($"Error: {oCancelEx.Message}", "Cashmatic")
            End Try
            Trace.WriteLine($"Error: {oex.GetFullErrorMessage(True)}", "Cashmatic")
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, oex.Message)
            Call oLogToEventViewer.LogErrorToEventViewer(oex)

        Finally
            If oStream Is Nothing = False Then
                oStream.Close()
                oStream.Dispose()
            End If
            If oClient Is Nothing = False Then
                oClient.Close()
                oClient.Dispose()
            End If
            Trace.WriteLine("Transaction closed!", "Cashmatic")
            ' Writes each recorded message's FriendlyMessage as one info entry, with blank lines
            ' between messages, through Log, which ignores an ObjectDisposedException from the
            ' logger.
            Call Log(String.Join(Environment.NewLine & Environment.NewLine, lstCashmaticMessages.Select(Function(f) f.FriendlyMessage).ToArray))
        End Try

        ' True only when no exception reached the Catch block.
        Return Not blnError

    End Function

    ''' <summary>
    ''' Sends one status request and returns the reply, which is read and validated like the other
    ''' exchanges. It throws on the left Ctrl plus Shift chord, on a disconnect or on a non-OK
    ''' reply. It needs oStream open. It does not check _AbortingTransaction, so an abort is seen
    ''' only by the checks in GetAuthorisation.
    ''' </summary>
    Private Function GetStatus() As CashmaticMessage
        Dim oRetVal As CashmaticMessage = Nothing

        lstCashmaticMessages.Add(New CashmaticMessage)
        oRetVal = lstCashmaticMessages.Last

        Call oRetVal.SetAsGetStatus(iMessageID)
        Trace.WriteLine($">>> Status {oRetVal.FriendlyMessage}", "Cashmatic")
        If oStream.CanWrite Then
            oStream.Write(oRetVal.bMessage, 0, oRetVal.bMessage.Length)
        Else
            Throw New myAppException("Cannot write to Network Stream!")
        End If

        RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request Sent! Waiting for reply!")

        ' Unlike the first wait in GetAuthorisation, this one also throws when the connection
        ' drops.
        While Not oStream.DataAvailable

            If J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_LCONTROL) AndAlso J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_SHIFT) Then
                Throw New myAppException("User cancelled the transaction manually!")
            End If

            If Not IsConnected() Then
                Throw New myAppException("TCP Client Disconnected!")
            End If

            Threading.Thread.Sleep(200)

        End While

        lstCashmaticMessages.Add(New CashmaticMessage)
        oRetVal = lstCashmaticMessages.Last

        If oStream.CanRead Then
            Do
                If J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_LCONTROL) AndAlso J2.VirtualKey.KeyState(J2.VirtualKey.enumVKey.VK_SHIFT) Then
                    Throw New myAppException("User cancelled the transaction manually!")
                End If

                If Not IsConnected() Then
                    Throw New myAppException("TCP Client Disconnected!")
                End If

                If oStream.DataAvailable Then
                    ' Incoming message may be larger than the buffer size.
                    Dim bBuffer As Byte() = New Byte(K_BufferSize) {}
                    Dim iNumberOfBytesRead As Integer = oStream.Read(bBuffer, 0, K_BufferSize)
                    oRetVal.ReceivedData(bBuffer.Take(iNumberOfBytesRead).ToArray)
                End If

            Loop Until oRetVal.AllDataReceived()

            Trace.WriteLine($"<<< {oRetVal.FriendlyMessage}", "Cashmatic")
            Do
                oRetVal.Validate()

                If Not oRetVal.CommandResponse.Equals(enumCommandOrResponse.OK) Then
                    Throw New myAppException($"Error: {oRetVal.CommandResponse.GetDescription}")
                End If

                If oRetVal.bUnusedMessage.Count = 0 Then Exit Do

                Dim arrTempUnusedMessage As Byte() = oRetVal.bUnusedMessage
                lstCashmaticMessages.Add(New CashmaticMessage)
                oRetVal = lstCashmaticMessages.Last
                oRetVal.ReceivedData(arrTempUnusedMessage)

            Loop
        Else
            Throw New myAppException($"Cannot read from Network Stream!")
        End If

        Return oRetVal

    End Function

    ''' <summary>
    ''' Called from the Catch block of GetAuthorisation while the connection is still open. It first
    ''' asks for status and throws unless a transaction is Open, then sends the cancel request and
    ''' returns the last validated reply. Its waits ignore the key chord and _AbortingTransaction,
    ''' so an abort cannot interrupt the cancel itself.
    ''' </summary>
    Private Function CancelTransaction() As CashmaticMessage
        Dim oRetVal As CashmaticMessage = Nothing

        Trace.WriteLine("Cancelling Transaction", "Cashmatic")

        oRetVal = GetStatus()

        oRetVal.Validate(True)
        If Not oRetVal.TransactionStatus.Equals(enumTransactionStatus.Open) Then
            Trace.WriteLine("Error: Cash machine is NOT in use!", "Cashmatic")
            Throw New myAppException($"Cash Machine is NOT in use!")
        End If

        lstCashmaticMessages.Add(New CashmaticMessage)
        oRetVal = lstCashmaticMessages.Last

        Call oRetVal.SetAsCancelTransaction(iMessageID)
        Trace.WriteLine($">>> {J2.mod_Caller_Info.GetCurrentMethodInfo.MethodDetail} {oRetVal.FriendlyMessage}", "Cashmatic")

        If oStream IsNot Nothing AndAlso oStream.CanWrite Then
            oStream.Write(oRetVal.bMessage, 0, oRetVal.bMessage.Length)
        Else
            Trace.WriteLine("Error: Cannot write to Network Stream!", "Cashmatic")
            Throw New myAppException("Cannot write to Network Stream!")
        End If

        RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Cancel Request Sent! Waiting for reply!")
        Trace.WriteLine("Cancel request sent. Waiting for reply.", "Cashmatic")

        ' This wait has no cancel check. It ends when the machine answers, disconnects or has not
        ' answered within K_CancelReplyTimeout ms.
        Dim oWatch As Stopwatch = Stopwatch.StartNew
        While Not oStream.DataAvailable

            If Not IsConnected() OrElse oWatch.ElapsedMilliseconds > K_CancelReplyTimeout Then
                Trace.WriteLine("Error: No reply to the cancel request", "Cashmatic")
                Throw New myAppException("No reply to the cancel request!")
            End If

            Threading.Thread.Sleep(200)

        End While

        lstCashmaticMessages.Add(New CashmaticMessage)
        oRetVal = lstCashmaticMessages.Last

        ' This read loop has no timeout of its own; it ends when the whole reply has arrived or
        ' the connection drops.
        If oStream.CanRead Then
            Do
                If Not IsConnected() Then
                    Trace.WriteLine("Error: TCP Client Disconnected", "Cashmatic")
                    Throw New myAppException("TCP Client Disconnected!")
                End If

                If oStream.DataAvailable Then
                    ' Incoming message may be larger than the buffer size.
                    Dim bBuffer As Byte() = New Byte(K_BufferSize) {}
                    Dim iNumberOfBytesRead As Integer = oStream.Read(bBuffer, 0, K_BufferSize)
                    oRetVal.ReceivedData(bBuffer.Take(iNumberOfBytesRead).ToArray)
                End If

            Loop Until oRetVal.AllDataReceived()

            Trace.WriteLine($"<<< {J2.mod_Caller_Info.GetCurrentMethodInfo.MethodDetail} {oRetVal.FriendlyMessage}", "Cashmatic")
            ' Replies that arrive together are split and checked as in GetStatus.
            Do
                oRetVal.Validate()

                If Not oRetVal.CommandResponse.Equals(enumCommandOrResponse.OK) Then
                    Trace.WriteLine($"Error: {oRetVal.CommandResponse.GetDescription}", "Cashmatic")
                    Throw New myAppException($"Error: {oRetVal.CommandResponse.GetDescription}")
                End If

                If oRetVal.bUnusedMessage.Count = 0 Then Exit Do

                Dim arrTempUnusedMessage As Byte() = oRetVal.bUnusedMessage
                lstCashmaticMessages.Add(New CashmaticMessage)
                oRetVal = lstCashmaticMessages.Last
                oRetVal.ReceivedData(arrTempUnusedMessage)

            Loop

        Else
            Trace.WriteLine("Error: Cannot read from Network Stream!", "Cashmatic")
            Throw New myAppException($"Cannot read from Network Stream!")
        End If

        Return oRetVal

    End Function

    ''' <summary>
    ''' Returns False when the client reports itself disconnected, or when Poll finds the socket
    ''' readable with zero bytes available, which is how a remote close shows. Poll waits at most 1
    ''' microsecond and needs oClient to exist.
    ''' </summary>
    Private Function IsConnected() As Boolean
        ' This works in most cases...
        If Not oClient.Connected Then
            Return False
        End If
        ' ...but not in all. Check whether socket was closed remotely. 
        Return Not (oClient.Client.Poll(1, SelectMode.SelectRead) AndAlso oClient.Available = 0)
    End Function

    ''' <summary>
    ''' Both Log overloads ignore only an ObjectDisposedException from the logger; any other
    ''' exception propagates.
    ''' </summary>
    Private Sub Log(oException As Exception)
        Try
            oLogToEventViewer.LogErrorToEventViewer(oException)
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Log(msg As String)
        Try
            oLogToEventViewer.LogInfoToEventViewer(msg)
        Catch ex As ObjectDisposedException
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Signature of the Progress event: Warning for request and amount updates, and Error with the
    ''' exception message when GetAuthorisation fails.
    ''' </summary>
    Public Delegate Sub delProgress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String)

End Class
