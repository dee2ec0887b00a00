' A payment control for the tendering screen that runs a sale or refund through a
' CashmaticProtocol session and reports the outcome through ITenderedOptionControl. The base class
' drives it through the OnGetAuthorisation and OnGetReversal overrides, which may run off the UI
' thread, so every UI change and every GettingAuthorisation change goes through Invoke. Each
' attempt creates a new protocol object and gives it the lazily read plugin settings and the
' amounts typed into the two text boxes. A closed OK final message sets TenderedAmount, which
' raises PropertyChanged and TenderedAmountChanged. HasValues and IsLocked are both derived from
' that amount.
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports IBSPI
Imports J2.Project_Public
Imports J2BasePI
Imports J2.J2Logs
Imports J2.J2Errors
Imports J2.Utility

''' <summary>
''' A control used for the ITenderedOption interface.
''' </summary>
<Bindable(True)>
Public Partial Class ucCashmatic
    Inherits ucTenderedGetAuthorisation
    Implements INotifyPropertyChanged
    Implements ITenderedOptionControl

    Public Event TenderedAmountChanged(sender As ITenderedOptionControl, e As System.EventArgs) Implements ITenderedOptionControl.TenderedAmountChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    '********** Properties *****************************************************************************************************************

    Public Property DecimalPlaces() As Short = 2 Implements ITenderedOptionControl.DecimalPlaces

    ''' <summary>
    ''' Builds a number format with DecimalPlaces zeros after the point, for example 2 gives
    ''' "#,##0.00" because Insert(1, "0", 2) turns "." into ".00", while zero or a negative count
    ''' gives "#,##0".
    ''' </summary>
    Private ReadOnly Property FormatString()
        Get
            Return String.Format("#,##0{0}",
                                 If(DecimalPlaces <= 0,
                                    "",
                                    (New System.Text.StringBuilder(".")).Insert(1, "0", DecimalPlaces)))
        End Get
    End Property

    Private _Settings As Cashmatic_PI.clsCashmaticPluginSettings = Nothing
    ''' <summary>Gets the <see cref="clsCashmaticPluginSettings">Cashmatic</see> settings.</summary>
    ''' <value>Returns an initialised <see cref="clsCashmaticPluginSettings">Cashmatic</see> object.</value>
    Private ReadOnly Property Settings() As clsCashmaticPluginSettings
        Get
            ' The result is cached only once a value has been read, so when no "General" setting
            ' is returned the read is repeated on the next access.
            If _Settings Is Nothing Then
                Dim e As New PluginSettingsEventArgs With {
                    .SettingAction = PluginSettingsEventArgs.enumSettingAction.Read,
                    .Plugin = TenderedOption,
                    .SettingName = "General"}
                ' The read request goes through the plugin cast to PI, and the stored XML comes
                ' back in e.SettingValue.
                CType(TenderedOption, PI).RaiseSettingAction(e)
                If e.SettingValue IsNot Nothing Then
                    _Settings = clsCashmaticPluginSettings.DeserializeFromXML(e.SettingValue)
                End If
            End If
            Return _Settings
        End Get
    End Property


    Dim _oTenderedOption As IBSPI.ITenderedOption = Nothing
    Public Property TenderedOption() As IBSPI.ITenderedOption Implements IBSPI.ITenderedOptionControl.TenderedOption
        Get
            Return _oTenderedOption
        End Get
        Set(value As IBSPI.ITenderedOption)
            ' The value is stored before SetCashback runs, because SetCashback casts
            ' TenderedOption to PI.
            _oTenderedOption = value
            Call SetCashback()
        End Set
    End Property

    Public Property IsNew() As Boolean = True Implements IBSPI.ITenderedOptionControl.IsNew
    Public ReadOnly Property HasValues As Boolean Implements IBSPI.ITenderedOptionControl.HasValues
        Get
            ' For a Decimal, Nothing means 0, so any non-zero amount, negative included, counts as
            ' a value.
            Return TenderedAmount <> Nothing
        End Get
    End Property

    Private _GettingAuthorisation As Boolean = False
    Public ReadOnly Property IsLocked() As Boolean Implements IBSPI.ITenderedOptionControl.IsLocked
        Get
            ' The control stays locked as long as a tendered amount is recorded, and it unlocks
            ' when a reversal clears that amount to 0.
            Return HasValues
        End Get
    End Property

    Public Property GettingAuthorisation As Boolean Implements IBSPI.ITenderedOptionControl.GettingAuthorisation
        Get
            Return _GettingAuthorisation
        End Get
        Set(value As Boolean)
            _GettingAuthorisation = value
            ' Raised on every assignment, even an unchanged one, so listeners re-check the control
            ' when an attempt starts and when it ends.
            RaiseEvent TenderedAmountChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public Property Description As String = "Cashmatic" Implements IBSPI.ITenderedOptionControl.Description
    Public Property PaymentType As TenderedPaymentBreakdown.enumPaymentType = TenderedPaymentBreakdown.enumPaymentType.BankCard Implements IBSPI.ITenderedOptionControl.PaymentType
    Public Property EditableTenderedAmount As Boolean = False Implements IBSPI.ITenderedOptionControl.EditableTenderedAmount
    Public Property CurrencyCode As String = "???" Implements IBSPI.ITenderedOptionControl.CurrencyCode
    Public Property CurrencySDSign As String = "?" Implements IBSPI.ITenderedOptionControl.CurrencySDSign
    Public Property CurrencySign As String = "?" Implements IBSPI.ITenderedOptionControl.CurrencySign
    Public Property ExchangeRate As Decimal = 1.0# Implements IBSPI.ITenderedOptionControl.ExchangeRate

    Private _Returns As Boolean = False
    Public Property Returns As Boolean Implements ITenderedOptionControl.Returns
        Get
            Return _Returns
        End Get
        Set(value As Boolean)
            _Returns = value
            Call SetReturnsDependentControls()
        End Set
    End Property

    ''' <summary>
    ''' Used by uc_Load to prefill an empty tendered amount.
    ''' </summary>
    Private _ShortAmount As Decimal = 0
    Public Property ShortAmount() As Decimal Implements ITenderedOptionControl.ShortAmount
        Get
            Return _ShortAmount
        End Get
        Set(value As Decimal)
            _ShortAmount = value
        End Set
    End Property

    '********** Properties *****************************************************************************************************************

    Private _TenderedAmount As Decimal = 0.0#

    Public Property TenderedAmount() As Decimal Implements IBSPI.ITenderedOptionControl.TenderedAmount
        Get
            Return _TenderedAmount
        End Get
        Set(ByVal value As Decimal)
            ' The guard suppresses both events when the same value is assigned again; when they do
            ' fire, PropertyChanged always comes before TenderedAmountChanged.
            If _TenderedAmount <> value Then
                _TenderedAmount = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(TenderedAmount)))
                RaiseEvent TenderedAmountChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Public Function SlipPrinterTenderedText(PrinterCharactersPerLine As Integer) As String Implements IBSPI.ITenderedOptionControl.SlipPrinterTenderedText
        ' The description is left-aligned in PrinterCharactersPerLine minus 11 columns, followed
        ' by a colon and the amount right-aligned in 10 columns; for 40 characters this gives
        ' "{0,-29}:{1,10}", which is 29 + 1 + 10 = 40.
        Return String.Format("{0,-" & (PrinterCharactersPerLine - 10 - 1).ToString & "}:{1,10}", Description, TenderedAmount.ToString(FormatString))
    End Function

    Public Function GetTenderedPaymentBreakdownList() As System.Collections.Generic.List(Of IBSPI.TenderedPaymentBreakdown) Implements IBSPI.ITenderedOptionControl.GetTenderedPaymentBreakdownList
        ' Returns a single entry, with Description used as both the sub type and the description.
        Return {New TenderedPaymentBreakdown With {.PaymentAmount = TenderedAmount, .PaymentType = PaymentType, .PaymentSubType = Description, .PaymentExtraData = "", .PaymentDescription = Description}}.ToList
    End Function

    Public Sub AbortAuthorisation() Implements ITenderedOptionControl.AbortAuthorisation
        ' Relies on the protocol object from the most recent OnGetAuthorisation or OnGetReversal
        ' call; the field stays Nothing until one of those has run.
        _CashmaticProtocol.AbortTransaction()
    End Sub

    ''' <summary>
    ''' Declared WithEvents so the Progress handler follows each new instance assigned in
    ''' OnGetAuthorisation and OnGetReversal.
    ''' </summary>
    Private WithEvents _CashmaticProtocol As CashmaticProtocol = Nothing

    Protected Overrides Sub OnCancel()

    End Sub


    ''' <summary>
    ''' Progress can arrive on a non-UI thread, so the status is set through Invoke; any exception
    ''' is discarded so progress reporting cannot end the transaction.
    ''' </summary>
    Private Sub _CashmaticProtocol_Progress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String) Handles _CashmaticProtocol.Progress
        Try
            Invoke(Sub()
                       Status(strMessage) = enumAuthorisationStatus.Authorising
                   End Sub)
        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Sub OnGetAuthorisation()

        ' Goes through Invoke so the TenderedAmountChanged handlers run on the UI thread.
        Invoke(Sub()
                   Me.GettingAuthorisation = True
               End Sub)

        ' A new protocol object is used for each attempt, and it logs through the tendered option.
        _CashmaticProtocol = New CashmaticProtocol()
        _CashmaticProtocol.oLogToEventViewer = TenderedOption

        Try
            Status(Nothing) = enumAuthorisationStatus.Authorising

            txtTenderedAmount.Invoke(Sub()
                                         txtTenderedAmount.Enabled = False
                                     End Sub)
            txtCashback.Invoke(Sub()
                                   txtCashback.Enabled = False
                               End Sub)

            CType(TenderedOption, PI).GetSettings()

            With _CashmaticProtocol
                .Settings = Me.Settings
                Dim dec As Decimal
                ' Text that cannot be parsed is sent as 0, and the same rule applies to the
                ' cashback box.
                If Not Decimal.TryParse(txtTenderedAmount.Text, dec) Then
                    dec = 0
                End If
                .TenderedAmount = dec


                If Not Decimal.TryParse(txtCashback.Text, dec) Then
                    dec = 0
                End If
                .CashbackAmount = dec
            End With

            ' Returns is passed so that one call covers both sales and refunds; OnGetReversal
            ' passes the opposite value.
            If _CashmaticProtocol.GetAuthorisation(Me.Returns) Then
                Dim objCM As CashmaticMessage
                ' Only the last message decides the outcome, and it must be both OK and Closed to
                ' count as a success.
                objCM = _CashmaticProtocol.lstCashmaticMessages.Last
                If objCM.CommandResponse.Equals(enumCommandOrResponse.OK) AndAlso objCM.TransactionStatus.Equals(enumTransactionStatus.Closed) Then
                    txtTenderedAmount.Invoke(Sub()
                                                 ' The recorded amount is what was requested less
                                                 ' what was not dispensed, so requesting 20.00 with
                                                 ' 5.00 not dispensed records 15.00.
                                                 TenderedAmount = objCM.TransactionRequestedAmount - objCM.TransactionNotDispensedAmount
                                                 txtTenderedAmount.Text = TenderedAmount
                                             End Sub)
                    IsNew = False
                    Status(Nothing) = enumAuthorisationStatus.Authorised
                Else
                    ' Rejected and declined results both become myAppException, which the first
                    ' Catch turns into an Error_ status carrying the message.
                    Throw New myAppException("Rejected")
                End If
            Else
                Throw New myAppException("Declined!")
            End If
        Catch ex As J2.J2Errors.myAppException
            Status(ex.Message) = enumAuthorisationStatus.Error_
            Call J2.J2Logs.modLog.LogError(ex, Nothing, 701)
        Catch ex As Exception
            Status(ex.Message) = enumAuthorisationStatus.Error_
            Call J2.J2Logs.modLog.LogError(ex, Nothing, 701)
            If J2.Utility.DebugMode OrElse oApp.UserInfo.IsDealer Then
                If J2.Utility.DebugMode Then
                    Stop
                End If
            End If
        Finally
            ' Here the flag is cleared only when running off the control's thread, while
            ' OnGetReversal clears it unconditionally.
            If Me.InvokeRequired Then Invoke(Sub()
                                                 Me.GettingAuthorisation = False
                                             End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' A connected socket that polls as readable with no bytes available means the remote side has
    ''' closed; Poll waits 1 microsecond.
    ''' </summary>
    Private Function IsConnected(oClient As System.Net.Sockets.TcpClient) As Boolean
        'Retturn whether or not the passed client is connected, based on the response of Poll on the client.
        If oClient.Connected = False Then
            Return False
        Else
            Return Not (oClient.Client.Poll(1, Net.Sockets.SelectMode.SelectRead) AndAlso oClient.Available = 0)
        End If
    End Function

    ''' <summary>
    ''' Mirrors OnGetAuthorisation with Returns inverted, so reversing a sale runs a refund and
    ''' reversing a refund runs a sale. On success it clears the amount instead of recording it and
    ''' leaves IsNew unchanged.
    ''' </summary>
    Protected Overrides Sub OnGetReversal()
        Invoke(Sub()
                   Me.GettingAuthorisation = True
               End Sub)

        _CashmaticProtocol = New CashmaticProtocol()
        _CashmaticProtocol.oLogToEventViewer = TenderedOption

        Try
            Status(Nothing) = enumAuthorisationStatus.Authorising

            txtTenderedAmount.Invoke(Sub()
                                         txtTenderedAmount.Enabled = False
                                     End Sub)
            txtCashback.Invoke(Sub()
                                   txtCashback.Enabled = False
                               End Sub)

            CType(TenderedOption, PI).GetSettings()
            With _CashmaticProtocol
                .Settings = Me.Settings
                Dim dec As Decimal
                If Not Decimal.TryParse(txtTenderedAmount.Text, dec) Then
                    dec = 0
                End If
                .TenderedAmount = dec


                If Not Decimal.TryParse(txtCashback.Text, dec) Then
                    dec = 0
                End If
                .CashbackAmount = dec
            End With

            If _CashmaticProtocol.GetAuthorisation(Not Me.Returns) Then
                Dim objCM As CashmaticMessage
                objCM = _CashmaticProtocol.lstCashmaticMessages.Last
                If objCM.CommandResponse.Equals(enumCommandOrResponse.OK) AndAlso objCM.TransactionStatus.Equals(enumTransactionStatus.Closed) Then
                    txtTenderedAmount.Invoke(Sub()
                                                 ' Setting the amount to Nothing stores 0, so
                                                 ' HasValues and IsLocked become false and the change
                                                 ' events fire.
                                                 Me.TenderedAmount = Nothing
                                                 txtTenderedAmount.Text = Me.TenderedAmount
                                             End Sub)
                    Status(Nothing) = enumAuthorisationStatus.Authorised
                Else
                    Throw New myAppException("Rejected")
                End If
            Else
                Throw New myAppException("Declined!")
            End If
        Catch ex As J2.J2Errors.myAppException
            Status(ex.Message) = enumAuthorisationStatus.Error_
            Call J2.J2Logs.modLog.LogError(ex, Nothing, 701)
        Catch ex As Exception
            Status(ex.Message) = enumAuthorisationStatus.Error_
            Call J2.J2Logs.modLog.LogError(ex, Nothing, 701)
            If J2.Utility.DebugMode OrElse oApp.UserInfo.IsDealer Then
                If J2.Utility.DebugMode Then
                    Stop
                End If
            End If
        Finally
            Invoke(Sub()
                       Me.GettingAuthorisation = False
                   End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' The accuracy codes are built from DecimalPlaces at construction, giving "2,2" with the
    ''' default, so a later change to DecimalPlaces does not reach the text boxes.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        txtTenderedAmount.DecimalAccuracyCode = String.Format("{0},{1}", DecimalPlaces, DecimalPlaces)
        ' Option Strict is not on, so the Double 0.0 is converted to the string "0".
        txtTenderedAmount.Text = 0.0#
        txtCashback.DecimalAccuracyCode = String.Format("{0},{1}", DecimalPlaces, DecimalPlaces)
        txtCashback.Text = 0.0#

    End Sub

    ''' <summary>
    ''' The snapshot overrides keep no state, so there is nothing to restore.
    ''' </summary>
    Public Overrides Sub TakeSnapshot()

    End Sub

    Public Overrides Sub ClearSnapshot()

    End Sub

    Public Overrides Sub RestoreSnapshot()

    End Sub

    ''' <summary>
    ''' Runs only when oApp is set. If CDec fails on non-numeric text, the exception is swallowed
    ''' and the text is left as it was.
    ''' </summary>
    Private Sub uc_Load(sender As Object, e As EventArgs) Handles Me.Load
        If oApp IsNot Nothing Then
            Me.PictureBox1.Image = TenderedOption.ButtonImage
            Me.lblDescription.Text = TenderedOption.AboutDescription

            'Default the tendered amount to change from the short amount, if required.
            Try
                If txtTenderedAmount.Enabled AndAlso CDec(txtTenderedAmount.Text) = 0 Then
                    txtTenderedAmount.Text = ShortAmount
                End If
            Catch : End Try
        End If
    End Sub

    ''' <summary>
    ''' The captions follow Returns, and the update is skipped when oApp is Nothing, matching
    ''' uc_Load.
    ''' </summary>
    Private Sub SetReturnsDependentControls()
        If oApp IsNot Nothing Then
            Me.btnGetAuthorisation.Text = If(Returns, "Get Refund", "Get Authorisation")
            Me.lblAmount.Text = If(Returns, "Refund", "Amount")

            Call SetCashback()
        End If
    End Sub


    ''' <summary>
    ''' Called whenever TenderedOption or Returns changes; its only step is asking the plugin for
    ''' its settings.
    ''' </summary>
    Private Sub SetCashback()
        CType(TenderedOption, PI).GetSettings()
    End Sub

End Class
