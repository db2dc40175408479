' Keeps a shared table of named UI layout settings as strings and saves it to a per-user registry
' value as XML. GetSetting and SetSetting convert between typed values and stored text, storing
' enums as numbers. LoadFromRegistry merges stored entries into the table, and SaveToRegistry
' writes the whole table back in the same Setting/Name/Value shape. The disposable class beside it
' marks the application as processing for the lifetime of a Using block.
Imports System.Xml
Imports QuabeTor.Designer.Platform.Windows

Namespace Ui
    Friend Class UiLayout
        Private Shared ReadOnly _SettingsByName As New Dictionary(Of String, String)

        Friend Shared ReadOnly Property SettingsByName As Dictionary(Of String, String)
            Get
                Return _SettingsByName
            End Get
        End Property

        ''' <summary>
        ''' A missing name yields pDefaultValue. For enums, stored text such as "2" is converted to
        ''' the enum's underlying integer type, which matches how SetSetting stores enums.
        ''' </summary>
        Friend Shared Function GetSetting(Of T)(ByVal pName As String, Optional ByVal pDefaultValue As T = Nothing) As T
            If Not UiLayout.SettingsByName.ContainsKey(pName) Then Return pDefaultValue
            If GetType(T).IsEnum Then
                Return Convert.ChangeType(UiLayout.SettingsByName(pName), GetType(T).GetEnumUnderlyingType)
            Else
                Return Convert.ChangeType(UiLayout.SettingsByName(pName), GetType(T))
            End If
        End Function

        Friend Shared Sub SetSetting(ByVal pName As String, ByVal pValue As Object)
            ' Enums are stored by numeric value, not member name, so a member whose value is 2 is
            ' stored as "2".
            If pValue.GetType.IsEnum Then
                UiLayout.SettingsByName(pName) = Convert.ChangeType(pValue, pValue.GetType.GetEnumUnderlyingType)
            Else
                UiLayout.SettingsByName(pName) = pValue.ToString
            End If
        End Sub

        Friend Shared Sub LoadFromRegistry()
            Dim aXml As New XmlDocument
            Dim aXmlString As String = String.Empty

            aXmlString = WindowsSupporter.ReadRegistryString(Microsoft.Win32.RegistryHive.CurrentUser, "SOFTWARE\Mail & Deploy\Designer", "UiLayout", String.Empty)
            ' If nothing is stored, the table is left as it is. Otherwise loaded entries overwrite
            ' same-named ones and other entries remain.
            If aXmlString = String.Empty Then Exit Sub
            aXml = New XmlDocument
            aXml.LoadXml(aXmlString)
            For Each aSettingNode As XmlElement In aXml.DocumentElement.ChildNodes
                UiLayout.SettingsByName(aSettingNode.GetAttribute("Name")) = aSettingNode.GetAttribute("Value")
            Next
        End Sub

        Friend Shared Sub SaveToRegistry()
            Dim aXml As New XmlDocument
            Dim aSettingNode As XmlElement = Nothing

            aXml.AppendChild(aXml.CreateElement("UiLayout"))
            For Each aSetting As KeyValuePair(Of String, String) In UiLayout.SettingsByName
                aSettingNode = aXml.CreateElement("Setting")
                aSettingNode.SetAttribute("Name", aSetting.Key)
                aSettingNode.SetAttribute("Value", aSetting.Value)
                aXml.DocumentElement.AppendChild(aSettingNode)
            Next
            WindowsSupporter.WriteRegistryString(Microsoft.Win32.RegistryHive.CurrentUser, "SOFTWARE\Mail & Deploy\Designer", "UiLayout", aXml.OuterXml)
        End Sub
    End Class

    Friend Class UiProcessingStatusContext
        Implements IDisposable

        ''' <summary>
        ''' Paired with Dispose, a Using block keeps the status at processing until the block ends,
        ''' even when it ends through an exception.
        ''' </summary>
        Friend Sub New()
            Runtime.RuntimeContext.SetApplicationStatusProcessing()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Runtime.RuntimeContext.SetApplicationStatusReady()
        End Sub
    End Class
End Namespace
