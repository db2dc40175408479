Imports QuabeTor.Interop.DatasourceObjectTypeFeatureStructure
Imports Newtonsoft.Json

''' Contains info on a DatasourceObject.  The reason for this being a class
''' is to allow more flexibility if we ever want to enhance this structure.
'''
''' Note: See comments for DefinitionStructure regarding inheriting.
Public Class DatasourceObjectStructure
  Inherits EntityStructure

  ''' <summary>
  ''' Byte-backed with None = 0, but the ContainerType property below defaults to Sheet, not to
  ''' None.
  ''' </summary>
  Public Enum DatasourceObjectContainerType As Byte
    None = 0
    Sheet
  End Enum
  ''' <summary>
  ''' Same as the container enum, plus CustomFolder, which only a parent container can be.
  ''' </summary>
  Public Enum DatasourceObjectParentContainerType As Byte
    None = 0
    Sheet
    CustomFolder
  End Enum
  <InteropStructureProperty(False)>
  Public Property ObjectId As String = String.Empty
  <InteropStructureProperty(False)>
  Public Property Name As String = String.Empty
  <InteropStructureProperty(False)>
  Public Property Type As DatasourceObjectTypeStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property ContainerType As DatasourceObjectContainerType = DatasourceObjectContainerType.Sheet
  <InteropStructureProperty(False)>
  Public Property ParentContainerId As String = String.Empty
  ''' <summary>
  ''' Starts as None with an empty id and name, even though ContainerType starts as Sheet.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property ParentContainerType As DatasourceObjectParentContainerType = DatasourceObjectParentContainerType.None
  <InteropStructureProperty(False)>
  Public Property ParentContainerName As String = String.Empty
End Class
