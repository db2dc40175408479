''' <summary>
''' Describes the connection settings of Qlik Sense apps (desktop, SaaS or server) and QlikView
''' documents (local or server) as typed structures, each setting a property tagged with
''' InteropStructureProperty(False). Shared settings sit in two abstract bases, Qlik Sense app
''' settings and QlikView section-access credentials, and each concrete class adds the location
''' fields for its kind of datasource. Each hierarchy reports what its datasources support through a
''' GetFeatures override: a subclass either inherits its base's list or extends it.
''' </summary>
Public MustInherit Class QlikSenseAppDatasourceStructure
	Inherits DatasourceStructure

	<InteropStructureProperty(False)> Public Property DefaultThemeId As String = String.Empty
	<InteropStructureProperty(False)> Public Property PreloadApp As Boolean = False
	<InteropStructureProperty(False)> Public Property HasDynamicCulture As Boolean = False
	<InteropStructureProperty(False)> Public Property DynamicThousandsSeparator As String = String.Empty
	<InteropStructureProperty(False)> Public Property DynamicDecimalSeparator As String = String.Empty

	Public Overrides Function GetFeatures() As DatasourceFeature()
		' The array literal builds a new six-entry array on every call. None of the three Qlik
		' Sense subclasses overrides this, so desktop, SaaS and server apps report the same
		' features.
		Return {DatasourceFeature.Expressions, DatasourceFeature.Themes, DatasourceFeature.Reloading, DatasourceFeature.Saving, DatasourceFeature.FieldFilterRestrictions, DatasourceFeature.Filterable}
	End Function
End Class

Public Class QlikSenseDatasourceObjectTypeStructure
	Inherits DatasourceObjectTypeStructure

	<InteropStructureProperty(False)> Public Property Pattern As String = String.Empty
End Class

Public Class QlikSenseDesktopAppDatasourceStructure
	Inherits QlikSenseAppDatasourceStructure

	<InteropStructureProperty(False)> Public Property AppId As String = String.Empty
End Class

Public Class QlikSenseSaasAppDatasourceStructure
	Inherits QlikSenseAppDatasourceStructure

	<InteropStructureProperty(False)> Public Property Url As String = String.Empty
	<InteropStructureProperty(False)> Public Property ApiKey As String = String.Empty
	<InteropStructureProperty(False)> Public Property AppId As String = String.Empty
End Class

Public Class QlikSenseServerAppDatasourceStructure
	Inherits QlikSenseAppDatasourceStructure

	''' <summary>
	''' The enum is backed by Byte. The AuthenticationType property below defaults to ServiceAccount
	''' (0).
	''' </summary>
	Public Enum QlikSenseServerAppDatasourceAuthenticationType As Byte
		ServiceAccount = 0
		CustomWindowsAccount = 1
		Impersonation = 2
	End Enum

	<InteropStructureProperty(False)> Public Property Host As String = String.Empty
	<InteropStructureProperty(False)> Public Property Protocol As WebProtocol = WebProtocol.Https
	<InteropStructureProperty(False)> Public Property VirtualProxyPath As String = String.Empty
	<InteropStructureProperty(False)> Public Property AuthenticationType As QlikSenseServerAppDatasourceAuthenticationType = QlikSenseServerAppDatasourceAuthenticationType.ServiceAccount
	''' <summary>
	''' Unlike the string properties, which start as String.Empty, Credentials starts as Nothing, so
	''' any reader must handle a null value.
	''' </summary>
	<InteropStructureProperty(False)> Public Property Credentials As CredentialsStructure = Nothing
	<InteropStructureProperty(False)> Public Property JwtPrivateKeyPem As String = String.Empty
	<InteropStructureProperty(False)> Public Property DefaultUserDirectory As String = String.Empty
	<InteropStructureProperty(False)> Public Property DefaultUserId As String = String.Empty
	<InteropStructureProperty(False)> Public Property AppId As String = String.Empty
End Class

Public Class QlikViewDatasourceObjectTypeStructure
	Inherits DatasourceObjectTypeStructure

	''' <summary>
	''' Defaults to Short.MinValue (-32768) rather than zero.
	''' </summary>
	<InteropStructureProperty(False)> Public Property ObjectType As Short = Short.MinValue
End Class

Public Class QlikViewLocalDocumentDatasourceStructure
	Inherits QlikViewDocumentDatasourceStructure

	<InteropStructureProperty(False)> Public Property QvwPath As String = String.Empty

	''' <summary>
	''' Starts from the base list and appends five entries in a fixed order. For example, the base's
	''' Expressions, FieldFilterRestrictions and Filterable come first, then SaveAsQvw through
	''' NPrintingConnections, giving eight entries.
	''' </summary>
	Public Overrides Function GetFeatures() As DatasourceFeature()
		Dim lFeatures As New List(Of DatasourceFeature)
		lFeatures.AddRange(MyBase.GetFeatures())
		lFeatures.Add(DatasourceFeature.SaveAsQvw)
		lFeatures.Add(DatasourceFeature.VariableDefinitions)
		lFeatures.Add(DatasourceFeature.InlineTables)
		lFeatures.Add(DatasourceFeature.QlikViewUiAlerts)
		lFeatures.Add(DatasourceFeature.NPrintingConnections)
		Return lFeatures.ToArray()
	End Function
End Class

Public Class QlikViewServerDocumentDatasourceStructure
	Inherits QlikViewDocumentDatasourceStructure

	<InteropStructureProperty(False)> Public Property QvpUrl As String = String.Empty
End Class

''' <summary>
''' The abstract base is declared after its two subclasses, which Visual Basic permits.
''' </summary>
Public MustInherit Class QlikViewDocumentDatasourceStructure
	Inherits DatasourceStructure

	<InteropStructureProperty(False)> Public Property UseCustomSectionAccessCredentials As Boolean = False
	<InteropStructureProperty(False)> Public Property SectionAccessUsername As String = String.Empty
	<InteropStructureProperty(False)> Public Property SectionAccessPassword As String = String.Empty

	Public Overrides Function GetFeatures() As DatasourceFeature()
		' QlikViewServerDocumentDatasourceStructure does not override this, so server documents
		' report only these three features.
		Return {DatasourceFeature.Expressions, DatasourceFeature.FieldFilterRestrictions, DatasourceFeature.Filterable}
	End Function
End Class
