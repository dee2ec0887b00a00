' Stand-in for the host's library IBSPI: the tender interfaces and the base control of a tender
' that asks a device for authorisation; only the members that the plug-in calls.
Namespace IBSPI

    Public Interface ILogToEventViewer
        Sub LogErrorToEventViewer(ex As Exception)
        Sub LogInfoToEventViewer(msg As String)
    End Interface

    ''' <summary>The tender that the host offers on a button.</summary>
    Public Interface ITenderedOption
        ReadOnly Property ButtonImage As Image
        ReadOnly Property AboutDescription As String
        ''' <summary>The control that the host shows when the cashier picks the tender.</summary>
        Function GetTenderedOptionControl() As ITenderedOptionControl
    End Interface

    Public Interface ITenderedOptionControl
        Event TenderedAmountChanged(sender As ITenderedOptionControl, e As EventArgs)
        Property DecimalPlaces As Short
        Property TenderedOption As ITenderedOption
        Property IsNew As Boolean
        ReadOnly Property HasValues As Boolean
        ReadOnly Property IsLocked As Boolean
        Property GettingAuthorisation As Boolean
        Property Description As String
        Property PaymentType As TenderedPaymentBreakdown.enumPaymentType
        Property EditableTenderedAmount As Boolean
        Property CurrencyCode As String
        Property CurrencySDSign As String
        Property CurrencySign As String
        Property ExchangeRate As Decimal
        Property Returns As Boolean
        Property ShortAmount As Decimal
        Property TenderedAmount As Decimal
        Function SlipPrinterTenderedText(PrinterCharactersPerLine As Integer) As String
        Function GetTenderedPaymentBreakdownList() As List(Of TenderedPaymentBreakdown)
        Sub AbortAuthorisation()
    End Interface

    ''' <summary>One line of a sale's payments.</summary>
    Public Class TenderedPaymentBreakdown
        Public Enum enumPaymentType
            BankCard = 2
        End Enum

        Public Property PaymentAmount As Decimal
        Public Property PaymentType As enumPaymentType
        Public Property PaymentSubType As String
        Public Property PaymentExtraData As String
        Public Property PaymentDescription As String
    End Class

    ''' <summary>A text box for an amount with the given decimals ("2,2").</summary>
    Public Class DecimalTextBox
        Inherits TextBox
        Public Property DecimalAccuracyCode As String
    End Class

    ''' <summary>
    ''' The base of a tender's control: the button runs OnGetAuthorisation on a worker thread,
    ''' GetReversal runs OnGetReversal the same way, and Status shows how it goes.
    ''' </summary>
    Public Class ucTenderedGetAuthorisation
        Inherits UserControl

        Public Enum enumAuthorisationStatus
            Authorising = 1
            Authorised = 2
            Error_ = 9
        End Enum

        Public PictureBox1 As New PictureBox With {.Location = New Point(8, 8), .Size = New Size(64, 64), .SizeMode = PictureBoxSizeMode.Zoom}
        Public lblDescription As New Label With {.Location = New Point(80, 8), .Size = New Size(300, 64)}
        Public lblAmount As New Label With {.Location = New Point(8, 84), .Size = New Size(72, 20), .Text = "Amount"}
        Public txtTenderedAmount As New DecimalTextBox With {.Location = New Point(80, 80), .Size = New Size(100, 20)}
        Public txtCashback As New DecimalTextBox With {.Location = New Point(190, 80), .Size = New Size(100, 20)}
        Public WithEvents btnGetAuthorisation As New Button With {.Location = New Point(80, 110), .Size = New Size(210, 28), .Text = "Get Authorisation"}
        Public lblStatus As New Label With {.Location = New Point(8, 146), .Size = New Size(380, 40)}

        Public Sub New()
            Size = New Size(400, 190)
            Controls.AddRange({PictureBox1, lblDescription, lblAmount, txtTenderedAmount, txtCashback, btnGetAuthorisation, lblStatus})
        End Sub

        ''' <summary>Shows the message, or the state where there is none; from any thread.</summary>
        Public WriteOnly Property Status(message As String) As enumAuthorisationStatus
            Set(value As enumAuthorisationStatus)
                If InvokeRequired Then
                    Invoke(Sub() Status(message) = value)
                Else
                    lblStatus.Text = If(message, value.ToString)
                End If
            End Set
        End Property

        Private Sub btnGetAuthorisation_Click(sender As Object, e As EventArgs) Handles btnGetAuthorisation.Click
            RunOnWorker(AddressOf OnGetAuthorisation)
        End Sub

        Public Sub GetReversal()
            RunOnWorker(AddressOf OnGetReversal)
        End Sub

        Private Sub RunOnWorker(work As Action)
            Dim t As New Threading.Thread(Sub() work()) With {.IsBackground = True}
            t.Start()
        End Sub

        Protected Overridable Sub OnGetAuthorisation()
        End Sub
        Protected Overridable Sub OnGetReversal()
        End Sub
        Protected Overridable Sub OnCancel()
        End Sub
        Public Overridable Sub TakeSnapshot()
        End Sub
        Public Overridable Sub ClearSnapshot()
        End Sub
        Public Overridable Sub RestoreSnapshot()
        End Sub
    End Class

End Namespace
