' Stand-in for the automation interfaces of the QlikView desktop program that the server's
' QlikView connector calls and does not declare itself (the program is a Windows host, not to be
' had here). Only the called members are declared. Where a member hands back one of the
' interfaces that the server declares itself (Sheet, SheetObject, Variable, IUserPreferences,
' IStringExpr, ITableProperties, IVariableDescription), it is typed Object here; the object it
' returns answers a cast to that interface as a COM object would (see ComObject.vb).

Namespace QlikView

  Public Interface Application
    Sub RevokeClassObjects()
    Sub WaitForIdle(pMilliseconds As Integer)
    Function GetProcessId() As Integer
    Function OpenDocEx(pPath As String, pMode As Integer, pReadOnly As Boolean, pUser As String, pPassword As String, pSerial As Object, pNoData As Boolean, pNoActivate As Boolean) As Document
    Sub Quit(pMode As Integer)
    Function QvVersion() As String
    Function GetUserPreferences() As Object
    Sub SetUserPreferences(pPreferences As Object)
  End Interface

  Public Interface Doc
    Function Evaluate(pExpression As String) As String
  End Interface

  Public Interface Document
    Inherits Doc
    Sub Activate()
    ReadOnly Property ActiveSheet As Object
    Sub CloseDoc()
    Sub SaveAs(pPath As String, pFormat As Integer)
    Sub ReduceAndSaveAs(pPath As String, pState As Object, pOptions As Object)
    Function ReloadEx(pErrorMode As Integer, pMode As Integer) As Integer
    Function GetField(pName As String, pState As Object) As Field
    Function GetFieldDescriptions() As IArrayOfFieldDescription
    Function GetFieldDescription(pName As String) As IFieldDescription
    Sub ClearAll(pLockedAlso As Boolean, pState As Object)
    Function GetCurrentSelections(pState As Object) As IReturn5
    Function CreateSheet() As Object
    Function NoOfSheets() As Integer
    Function GetSheet(pNameOrNumber As String) As Object
    Function GetSheetById(pSheetId As String) As Object
    Function GetSheetObject(pObjectId As String) As Object
    Function GetDocReport(pReportId As String) As IReport
    Function GetDocReports() As IArrayOfReport
    Sub PrintReport(pReportId As String, pPrinter As String, pShowDialog As Boolean)
    Function GetVariable(pName As String) As Object
    Function GetVariableDescriptions() As IArrayOfVariableDescription
    Function CreateVariable(pName As String) As Object
    Function GetDocBookmarkNames() As Object
    Sub RecallDocBookmark(pName As String)
    Function EvaluateEx(pExpression As String) As IFieldValue
  End Interface

  Public Interface Field
    ReadOnly Property Name As String
    Function GetPossibleValues(pMaxValues As Integer, pState As Boolean) As IArrayOfFieldValue
    Function GetSelectedValues(pMaxValues As Integer, pState As Boolean) As IArrayOfFieldValue
    Function GetExcludedValues(pMaxValues As Integer, pState As Boolean) As IArrayOfFieldValue
    Function GetAlternativeValues(pMaxValues As Integer, pState As Boolean) As IArrayOfFieldValue
    Function GetNoValues() As IArrayOfFieldValue
    Function SelectValues(pValues As IArrayOfFieldValue, pToggleMode As Boolean, pSoftLock As Boolean) As Boolean
    Function ToggleSelect(pSearch As String, pSoftLock As Boolean, pMode As Integer) As Boolean
    Function SelectPossible(pSoftLock As Boolean) As Boolean
    Function SelectExcluded(pSoftLock As Boolean) As Boolean
    Function Clear() As Boolean
    Function GetProperties() As IFieldProperties
    Sub SetProperties(pProperties As IFieldProperties)
    Function Lock() As Boolean
    Function Unlock() As Boolean
  End Interface

  Public Interface IFieldProperties
    Property OneAndOnlyOne As Boolean
  End Interface

  Public Interface IFieldValue
    Property IsNumeric As Boolean
    Property Number As Double
    Property Text As String
  End Interface

  Public Interface IArrayOfFieldValue
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(pIndex As Integer) As IFieldValue
    Sub Add()
  End Interface

  Public Interface IFieldDescription
    ReadOnly Property Name As String
    ReadOnly Property IsNumeric As Boolean
    ReadOnly Property Tags As Object
  End Interface

  Public Interface IArrayOfFieldDescription
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(pIndex As Integer) As IFieldDescription
  End Interface

  Public Interface IReturn5
    ReadOnly Property VarId As Object
  End Interface

  Public Interface ISheetProperties
    ReadOnly Property SheetId As String
    ReadOnly Property Name As String
  End Interface

  Public Interface ICaption
    ReadOnly Property Name As Object
  End Interface

  Public Interface Container
    Function GetProperties() As IContainerProperties
    Sub ShowSingleObject(pIndex As Integer)
  End Interface

  Public Interface IContainerProperties
    ReadOnly Property ContainedObjects As IArrayOfContainerItemDef
  End Interface

  Public Interface IArrayOfContainerItemDef
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(pIndex As Integer) As IContainerItemDef
  End Interface

  Public Interface IContainerItemDef
    ReadOnly Property Def As IContainerItemObjectDef
  End Interface

  Public Interface IContainerItemObjectDef
    ReadOnly Property ObjectId As String
  End Interface

  Public Interface Button
    Sub Press()
  End Interface

  Public Interface Graph
    Function ExportBitmapToFileEx(pFileName As String, pWidth As Integer, pHeight As Integer, pZoom As Integer) As Boolean
    Sub ExportBiff(pPath As String)
    Sub ExportXlsx(pPath As String)
  End Interface

  Public Interface IReport
    ReadOnly Property Id As String
    ReadOnly Property Name As String
  End Interface

  Public Interface IArrayOfReport
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(pIndex As Integer) As IReport
  End Interface

  Public Interface IArrayOfVariableDescription
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(pIndex As Integer) As Object
  End Interface

  Public Interface IGraphProperties
    ReadOnly Property Expressions As IArrayOfArrayOfExpressionData
    ReadOnly Property Dimensions As IArrayOfChartDimensionDataDef
    ReadOnly Property TableProperties As Object
  End Interface

  Public Interface IArrayOfArrayOfExpressionData
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(pIndex As Integer) As IArrayOfExpressionData
  End Interface

  Public Interface IArrayOfExpressionData
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(pIndex As Integer) As IMainExpressionData
  End Interface

  Public Interface IMainExpressionData
    ReadOnly Property Data As IExpressionData
  End Interface

  Public Interface IExpressionData
    ReadOnly Property ExpressionData As IExpressionDataDef
    ReadOnly Property ExpressionVisual As IExpressionVisualDef
    ReadOnly Property EnableCondition As ICondExDef
  End Interface

  Public Interface IExpressionDataDef
    Property Enable As Boolean
    Property UsePartialSum As Boolean
  End Interface

  Public Interface IExpressionVisualDef
    ReadOnly Property Label As Object
    ReadOnly Property ImageRepresentation As IImageRepresentation
  End Interface

  Public Interface IImageRepresentation
    Property Presentation As Integer
  End Interface

  Public Interface ICondExDef
    Property Type As Integer
    Property Expression As String
  End Interface

  Public Interface IArrayOfChartDimensionDataDef
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(pIndex As Integer) As IChartDimensionDataDef
  End Interface

  Public Interface IChartDimensionDataDef
    ReadOnly Property EnableCondition As ICondExDef
    Property ShowPartialSums As Integer
  End Interface

  Public Interface IRect
    Property Left As Integer
    Property Top As Integer
    Property Width As Integer
    Property Height As Integer
  End Interface

  Public Interface IExportCellsData
    ReadOnly Property Cells As IArrayOfArrayOfExportCell
  End Interface

  Public Interface IArrayOfArrayOfExportCell
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(pIndex As Integer) As IArrayOfExportCell
  End Interface

  Public Interface IArrayOfExportCell
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(pIndex As Integer) As IExportCell
  End Interface

  Public Interface IExportCell
    ReadOnly Property t As String
    ReadOnly Property ct As Integer
  End Interface

End Namespace
