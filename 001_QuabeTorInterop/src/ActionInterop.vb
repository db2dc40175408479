''' <summary>
''' Names the datasource object to initialize through a reference structure, which stays Nothing
''' until assigned.
''' </summary>
Public Class InitializeDatasourceObjectActionStructure
    Inherits ActionStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The datasource object which should be initialized.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property DatasourceObject As DatasourceObjectReferenceStructure = Nothing
#End Region
End Class

''' <summary>
''' The button is addressed with the same object reference type used for other datasource objects.
''' </summary>
Public Class ClickDatasourceButtonActionStructure
    Inherits ActionStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The datasource button which should be clicked.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Button As DatasourceObjectReferenceStructure = Nothing
#End Region
End Class

''' <summary>
''' Targets a datasource field through a reference, which stays Nothing until assigned.
''' </summary>
Public Class RemoveDatasourceFieldFilterRestrictionsActionStructure
    Inherits ActionStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The datasource field that the filter restriction should be removed from / reset.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property DatasourceField As DatasourceFieldReferenceStructure = Nothing
#End Region
End Class

''' <summary>
''' Removes the filter restrictions of the fields of a datasource that FieldSelector names; "*"
''' names every field.
''' </summary>
Public Class RemoveMultipleDatasourceFieldFilterRestrictionsActionStructure
    Inherits ActionStructure

    <InteropStructurePropertyAttribute(False)>
    Public Property Datasource As DatasourceStructure = Nothing
    <InteropStructurePropertyAttribute(False)>
    Public Property FieldSelector As String = String.Empty
End Class

''' <summary>
''' TargetFileType defaults to an Adobe PDF document. Dpi applies to pages rendered as images and is
''' a Short, so it holds at most 32767. OutputPath is an expression rather than a fixed path string.
''' </summary>
Public Class SaveSplittedReportDocumentToFileSystemActionStructure
    Inherits ActionStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Name of the defined report document.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property ReportDocumentName As String = String.Empty
    ''' <summary>
    ''' File type of the result file.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property TargetFileType As FileType = FileType.AdobePdfDocument
    ''' <summary>
    ''' The dpi resolution of the report result page(s) converted to image.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Dpi As Short = 300
    ''' <summary>
    ''' Path of the file system where the result file(s) should be saved to.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property OutputPath As ExpressionStructure = Nothing
#End Region
End Class

''' <summary>
''' Both the variable reference and the value expression stay Nothing until assigned.
''' </summary>
Public Class SetDatasourceVariableActionStructure
    Inherits ActionStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The datasource variable of which the value should be set.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property DatasourceVariable As DatasourceVariableReferenceStructure = Nothing
    ''' <summary>
    ''' The visualization filter value.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Value As ExpressionStructure = Nothing
#End Region
End Class

''' <summary>
''' ThemeId is given as an expression rather than a literal identifier, and the target datasource is
''' carried as a full structure.
''' </summary>
Public Class ActivateDatasourceThemeActionStructure
    Inherits ActionStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The datasource (report / dashboard) which should be changed.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Datasource As DatasourceStructure = Nothing
    ''' <summary>
    ''' The id of the theme to activate.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property ThemeId As ExpressionStructure = Nothing
#End Region
End Class

''' <summary>
''' BookmarkName is an expression, and the target datasource is carried as a full structure rather
''' than a reference.
''' </summary>
Public Class ActivateDatasourceBookmarkActionStructure
    Inherits ActionStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The datasource (report / dashboard) which should be changed.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Datasource As DatasourceStructure = Nothing
    ''' <summary>
    ''' The name of the bookmark to activate.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property BookmarkName As ExpressionStructure = Nothing
#End Region
End Class
