Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The plug-in's "General" setting, stored by the host as XML: where the cash machine listens.
''' </summary>
Public Class clsCashmaticPluginSettings
    Public Property CashmaticIP As String
    Public Property CashmaticPort As Integer

    Public Shared Function DeserializeFromXML(xml As String) As clsCashmaticPluginSettings
        Using oReader As New StringReader(xml)
            Return CType(New XmlSerializer(GetType(clsCashmaticPluginSettings)).Deserialize(oReader), clsCashmaticPluginSettings)
        End Using
    End Function
End Class
