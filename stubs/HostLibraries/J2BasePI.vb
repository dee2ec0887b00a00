' Stand-in for the host's library J2BasePI: the base of a plug-in; only the members that the
' plug-in calls.
Imports J2.J2Errors

Namespace J2BasePI

    Public Class PluginSettingsEventArgs
        Inherits EventArgs
        Public Enum enumSettingAction
            Read = 1
        End Enum

        Public Property SettingAction As enumSettingAction
        Public Property Plugin As PI
        Public Property SettingName As String
        ''' <summary>Filled by the host that answers a Read.</summary>
        Public Property SettingValue As String
    End Class

    ''' <summary>A plug-in: asks the host for its stored settings, and writes its event log to standard output.</summary>
    Public Class PI
        Implements IBSPI.ILogToEventViewer

        ''' <summary>The host answers it by filling e.SettingValue.</summary>
        Public Event SettingAction(sender As PI, e As PluginSettingsEventArgs)

        Public Sub RaiseSettingAction(e As PluginSettingsEventArgs)
            RaiseEvent SettingAction(Me, e)
        End Sub

        ''' <summary>The host keeps no settings of its own for a plug-in here; nothing to read.</summary>
        Public Overridable Sub GetSettings()
        End Sub

        Public Sub LogErrorToEventViewer(ex As Exception) Implements IBSPI.ILogToEventViewer.LogErrorToEventViewer
            Console.WriteLine($"[{Me.GetType.Name}] Error: {ex.GetFullErrorMessage(False)}")
        End Sub

        Public Sub LogInfoToEventViewer(msg As String) Implements IBSPI.ILogToEventViewer.LogInfoToEventViewer
            Console.WriteLine($"[{Me.GetType.Name}] {msg}")
        End Sub
    End Class

End Namespace
