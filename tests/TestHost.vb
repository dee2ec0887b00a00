Imports System.IO
Imports System.Xml.Linq
Imports Cashmatic_PI

''' <summary>The host's part in the tests: the shipped settings pointed at a stand-in's port, and a message pump.</summary>
Public Module TestHost
    Public Function SettingsXml(port As Integer) As String
        Dim oXml As XElement = XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "General.xml"))
        oXml.Element("CashmaticPort").Value = port.ToString
        Return oXml.ToString
    End Function

    Public Function Settings(port As Integer) As clsCashmaticPluginSettings
        Return clsCashmaticPluginSettings.DeserializeFromXML(SettingsXml(port))
    End Function

    ''' <summary>Pumps the UI thread's messages until the condition holds (20 s at most).</summary>
    Public Sub PumpUntil(condition As Func(Of Boolean))
        Dim oWatch As Stopwatch = Stopwatch.StartNew
        While Not condition() AndAlso oWatch.Elapsed.TotalSeconds < 20
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(condition(), "timed out")
    End Sub
End Module
