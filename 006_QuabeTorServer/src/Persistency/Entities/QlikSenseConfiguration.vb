Imports QuabeTor.Server.Connectors.QlikSense
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents a configuration holding the object types that can be encountered in
  ''' Qlik Sense QVF files, for which metadata can be extracted.
  ''' </summary>
  Friend Class QlikSenseConfiguration
    Inherits SingletonEntity

#Region "Public Constructors"

    Public Sub New()
    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Contains the list of object types that are supported for extracting metadata from Qlik Sense
    ''' QVF files.
    ''' </summary>
    <ChildEntityList()>
    Friend ReadOnly Property SupportedObjectTypes As New EntityList(Of QlikSenseDatasourceObjectType)

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Provides access to the QlikSense configuration object in the Repository.
    ''' </summary>
    ''' <returns>An instance of the QlikSenseConfiguration entity.</returns>
    Friend Shared Function Read() As QlikSenseConfiguration

      ' Only the first stored configuration is used; this returns Nothing when none has been
      ' stored, so callers must check for Nothing.
      Dim lRepository As Persistency.Repository = RuntimeContext.Repository
      Dim lConfiguration As QlikSenseConfiguration = lRepository.QueryEntities(Of QlikSenseConfiguration)().
        FirstOrDefault()

      Return lConfiguration

    End Function

    ''' <summary>
    ''' Finds the QlikSense Datasource Object Type which matches the type identifier of the
    ''' provided generic object.
    ''' </summary>
    ''' <param name="pGenericObject">The generic object being created, whose type will be
    ''' matched.</param>
    ''' <returns>An instance of the matching QlikSense Datasource Object Type, or Nothing in
    ''' case no matching Datasource Object Type could be found.</returns>
    Friend Function FindObjectType(pGenericObject As IQsGenericObject) As QlikSenseDatasourceObjectType

      ' The first object type in list order whose pattern matches wins, so the order of
      ' SupportedObjectTypes decides between overlapping patterns. Returns Nothing when no pattern
      ' matches or the list is empty.
      For Each lObjectType In SupportedObjectTypes
        If lObjectType.Matches(pGenericObject.TypeIdentifier) Then
          Return lObjectType
        End If
      Next

      Return Nothing

    End Function

#End Region

  End Class
End Namespace
