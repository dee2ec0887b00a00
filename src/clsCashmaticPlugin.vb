Imports IBSPI

''' <summary>
''' The plug-in that the host loads: the Cashmatic tender. Its control takes the cash through
''' the machine; its settings and event log go through the host (J2BasePI.PI).
''' </summary>
Public Class clsCashmaticPlugin
    Inherits J2BasePI.PI
    Implements ITenderedOption

    ''' <summary>A blank white placeholder.</summary>
    Public ReadOnly Property ButtonImage As Image = BlankImage() Implements ITenderedOption.ButtonImage

    Public ReadOnly Property AboutDescription As String = "Cashmatic: takes and pays out cash through a Cashmatic cash machine over TCP." Implements ITenderedOption.AboutDescription

    Public Function GetTenderedOptionControl() As ITenderedOptionControl Implements ITenderedOption.GetTenderedOptionControl
        Return New ucCashmatic With {.TenderedOption = Me}
    End Function

    Private Shared Function BlankImage() As Image
        Dim oImage As New Bitmap(64, 64)
        Using g As Graphics = Graphics.FromImage(oImage)
            g.Clear(Color.White)
        End Using
        Return oImage
    End Function
End Class
