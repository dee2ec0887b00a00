' An example host: does the host's part only. It loads the plug-in, answers its setting request
' from General.xml, shows its control, and prints what the host would take from it.
Imports System.IO
Imports Cashmatic_PI
Imports IBSPI

Module ExampleHost
    Sub Main()
        ' oApp stays Nothing until a host assigns it, so it is set before any plug-in object is
        ' created.
        J2.Project_Public.oApp = New J2.Project_Public.clsApp
        Dim oPlugin As New clsCashmaticPlugin
        ' Each setting request is answered with the text of a file named after the setting in the
        ' program's folder, so a "General" request reads General.xml. A missing file makes
        ' File.ReadAllText throw inside this handler.
        AddHandler oPlugin.SettingAction, Sub(sender, e) e.SettingValue = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, e.SettingName & ".xml"))
        Dim uc As ITenderedOptionControl = oPlugin.GetTenderedOptionControl
        uc.ShortAmount = 12.5D ' what the sale still lacks
        ' Each change prints what the host would take: the amount, whether authorisation is still
        ' running, the slip text at 40 characters a line, and each payment line.
        AddHandler uc.TenderedAmountChanged,
            Sub(sender, e)
                Console.WriteLine($"TenderedAmount {uc.TenderedAmount}, GettingAuthorisation {uc.GettingAuthorisation}")
                Console.WriteLine($"Slip: [{uc.SlipPrinterTenderedText(40)}]")
                For Each oLine As TenderedPaymentBreakdown In uc.GetTenderedPaymentBreakdownList
                    Console.WriteLine($"Breakdown: {oLine.PaymentType} {oLine.PaymentDescription} {oLine.PaymentAmount}")
                Next
            End Sub

        Dim chkRefund As New CheckBox With {.Text = "Refund"}
        AddHandler chkRefund.CheckedChanged, Sub() uc.Returns = chkRefund.Checked
        Dim btnReverse As New Button With {.Text = "Reverse"}
        ' GetReversal belongs to the base control, not to ITenderedOptionControl, so a cast is
        ' needed. The base control runs OnGetReversal on a background thread.
        AddHandler btnReverse.Click, Sub() CType(uc, ucTenderedGetAuthorisation).GetReversal()
        Dim btnAbort As New Button With {.Text = "Abort"}
        AddHandler btnAbort.Click, Sub() uc.AbortAuthorisation()
        Dim pnlHost As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36}
        pnlHost.Controls.AddRange({chkRefund, btnReverse, btnAbort})

        Dim oForm As New Form With {.Text = "Example host", .ClientSize = New Size(400, 230)}
        ' Adding the filled control first puts it at the front of the z-order. WinForms then docks
        ' the bottom panel first, and the control fills the space that is left.
        CType(uc, Control).Dock = DockStyle.Fill
        oForm.Controls.AddRange({CType(uc, Control), pnlHost})
        Application.Run(oForm)
    End Sub
End Module
