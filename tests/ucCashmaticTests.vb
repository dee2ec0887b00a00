Imports Cashmatic_PI
Imports IBSPI

''' <summary>The plug-in and its control in a shown form, as the host runs them, against the cash-machine stand-in.</summary>
Public Class ucCashmaticTests
    Implements IDisposable

    Private ReadOnly oMachine As New CashMachine(0, 2000, 3000)
    Private ReadOnly oPlugin As New clsCashmaticPlugin
    Private ReadOnly oForm As New Form
    Private ReadOnly uc As ucCashmatic
    Private iChanged As Integer, iPropertyChanged As Integer, lStarted As Boolean, lDone As Boolean

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with its own form, plugin,
    ''' control and machine, and with zeroed counters.
    ''' </summary>
    Public Sub New()
        J2.Project_Public.oApp = New J2.Project_Public.clsApp
        AddHandler oPlugin.SettingAction, Sub(sender, e) e.SettingValue = If(e.SettingName = "General", SettingsXml(oMachine.Port), Nothing)
        uc = oPlugin.GetTenderedOptionControl
        uc.ShortAmount = 12.5D
        AddHandler uc.TenderedAmountChanged, Sub(sender, e)
                                                 iChanged += 1
                                                 ' lDone turns true only on a change raised after the
                                                 ' control has stopped authorising, following one
                                                 ' raised while it was authorising, so a change
                                                 ' before the run starts cannot end the wait.
                                                 If uc.GettingAuthorisation Then lStarted = True Else lDone = lStarted
                                             End Sub
        AddHandler uc.PropertyChanged, Sub(sender, e) iPropertyChanged += 1
        oForm.Controls.Add(uc)
        oForm.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oForm.Dispose()
        oMachine.Stop()
    End Sub

    ''' <summary>Starts a run as the host or the cashier would, and pumps until it ends.</summary>
    Private Sub RunToEnd(start As Action)
        ' Both flags are cleared for each run, so a second run in one test, as in the reversal
        ' test, waits for its own end and not for the first run's lDone.
        lStarted = False
        lDone = False
        start()
        PumpUntil(Function() lDone)
    End Sub

    <Fact>
    Public Sub LoadShowsTheTenderAndFillsTheShortAmount()
        Assert.Same(oPlugin.ButtonImage, uc.PictureBox1.Image)
        Assert.Equal(oPlugin.AboutDescription, uc.lblDescription.Text)
        Assert.Equal("12.5", uc.txtTenderedAmount.Text)
    End Sub

    <Fact>
    Public Sub SaleFromTheButtonIsAuthorisedAndLocked()
        RunToEnd(AddressOf uc.btnGetAuthorisation.PerformClick)
        Assert.Equal("Authorised", uc.lblStatus.Text)
        Assert.Equal(12.5D, uc.TenderedAmount)
        Assert.Equal("12.5", uc.txtTenderedAmount.Text)
        Assert.True(uc.IsLocked)
        Assert.False(uc.IsNew)
        ' A completed sale is expected to raise PropertyChanged once and TenderedAmountChanged
        ' three times.
        Assert.Equal(1, iPropertyChanged)
        Assert.Equal(3, iChanged)
        Assert.Equal(CLng(3000 + 1250), oMachine.FloatCents)
    End Sub

    <Fact>
    Public Sub ReversalPaysTheSaleBackAndUnlocks()
        RunToEnd(AddressOf uc.btnGetAuthorisation.PerformClick)
        RunToEnd(AddressOf uc.GetReversal)
        Assert.Equal("Authorised", uc.lblStatus.Text)
        Assert.Equal(0D, uc.TenderedAmount)
        Assert.False(uc.HasValues)
        Assert.False(uc.IsLocked)
        Assert.Equal(CLng(3000), oMachine.FloatCents)
    End Sub

    <Fact>
    Public Sub RefundChangesTheCaptionsAndRecordsOnlyWhatWasPaidOut()
        ' The Returns setter switches the captions at once, and clearing it restores them, as the
        ' asserts here and below check.
        uc.Returns = True
        Assert.Equal("Get Refund", uc.btnGetAuthorisation.Text)
        Assert.Equal("Refund", uc.lblAmount.Text)
        uc.txtTenderedAmount.Text = "50"
        RunToEnd(AddressOf uc.btnGetAuthorisation.PerformClick)
        Assert.Equal("Authorised", uc.lblStatus.Text)
        Assert.Equal(30D, uc.TenderedAmount)
        uc.Returns = False
        Assert.Equal("Get Authorisation", uc.btnGetAuthorisation.Text)
        Assert.Equal("Amount", uc.lblAmount.Text)
    End Sub

    <Fact>
    Public Sub AbortDuringSaleIsDeclined()
        oMachine.NoteCents = 0
        RunToEnd(Sub()
                     uc.btnGetAuthorisation.PerformClick()
                     ' Waits for the "Tendered" status, so the abort lands while the machine's
                     ' transaction is still open.
                     PumpUntil(Function() uc.lblStatus.Text.StartsWith("Tendered"))
                     uc.AbortAuthorisation()
                 End Sub)
        Assert.Equal("Declined!", uc.lblStatus.Text)
        Assert.Equal(0D, uc.TenderedAmount)
        Assert.False(oMachine.TransactionOpen)
    End Sub

    ''' <summary>An empty or unparsable amount goes out as 0: the machine's OutOfRange ends in an error, not a throw.</summary>
    <Fact>
    Public Sub UnparsableAmountEndsInError()
        uc.txtTenderedAmount.Text = "abc"
        RunToEnd(AddressOf uc.btnGetAuthorisation.PerformClick)
        Assert.Equal("Declined!", uc.lblStatus.Text)
        Assert.False(uc.HasValues)
    End Sub

    <Fact>
    Public Sub SlipLineAndBreakdownCarryTheTenderedAmount()
        RunToEnd(AddressOf uc.btnGetAuthorisation.PerformClick)
        ' 29 characters of description, a colon and 10 of amount make exactly the 40-character
        ' width passed in.
        Assert.Equal("Cashmatic".PadRight(29) & ":" & "12.50".PadLeft(10), uc.SlipPrinterTenderedText(40))
        Dim oLine As TenderedPaymentBreakdown = uc.GetTenderedPaymentBreakdownList.Single
        Assert.Equal(12.5D, oLine.PaymentAmount)
        Assert.Equal("Cashmatic", oLine.PaymentDescription)
    End Sub
End Class
