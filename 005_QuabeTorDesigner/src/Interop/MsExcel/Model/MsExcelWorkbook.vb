Imports QuabeTor.Interop

Namespace Interop.MsExcel.Model
''' <summary>
''' Represents a Excel Workbook
''' </summary>
Friend Class MsExcelWorkbook
  Inherits ComObject

#Region "Events"
#End Region

#Region "Members"
  ''' <summary>
  ''' Holds the worksheet collection
  ''' </summary>
  Private m_WorksheetCollection As MsExcelWorksheetCollection = Nothing
#End Region

#Region "Properties"
  ''' <summary>
  ''' Gets the Application
  ''' </summary>
  Private ReadOnly Property Application As MsExcelApplication = Nothing

  ''' <summary>
  ''' Gets whether there is any unsaved content in the workbook
  ''' </summary>
  ''' <remarks>
  ''' NOTE: Only returns false if the workbook is not active
  ''' </remarks>
  Friend ReadOnly Property HasUnsavedChanges As Boolean
    Get
      Try
        ' Saved is inverted, so True means there are unsaved edits.
        Return Not Me.GetComProperty(Of Boolean)("Saved")
      Catch E As Global.System.Runtime.InteropServices.COMException
        ' A rejected call is raised as ComCallRejectedException so callers can tell it apart from
        ' other COM failures. All other errors are rethrown unchanged.
        If E.HResult = -2147418111 Then
          Throw New ComCallRejectedException()
        Else
          Throw
        End If
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Gets the worksheet collection
  ''' </summary>
  Friend ReadOnly Property Worksheets As MsExcelWorksheetCollection
    Get
      If Me.m_WorksheetCollection Is Nothing Then
        ' Created once and registered as a child so it is released with the workbook.
        Me.m_WorksheetCollection = New MsExcelWorksheetCollection(Me.GetComProperty(Of Object)("Worksheets"))
        Me.RegisterChildObject(Me.m_WorksheetCollection)
      End If
      Return Me.m_WorksheetCollection
    End Get
  End Property
#End Region

#Region "Constructors"
  ''' <summary>
  ''' Creates a new instance
  ''' </summary>
  ''' <param name="pProxyObject">The proxyobject</param>
  ''' <param name="pApplication">The application collection</param>
  Friend Sub New(ByVal pProxyObject As Object, ByVal pApplication As MsExcelApplication)
    MyBase.New(pProxyObject)
    Me._Application = pApplication
  End Sub
#End Region

#Region "Methods"
  ''' <summary>
  ''' Closes the Workbook
  ''' </summary>
  Friend Sub Close()
    'Prevent the display of "Save Alert" messages
    Me.Application.DisplayAlerts = False

    ' DisplayAlerts was set to False above and is not restored, so it stays False on the
    ' application.
    Me.InvokeComMethod("Close")
    Me.Release()
  End Sub

  ''' <summary>
  ''' Saves the content of the workbook with a specific fileapth and type
  ''' </summary>
  ''' <param name="pFilePath">The filepath</param>
  ''' <param name="pFileType">The type of the file</param>
  Friend Sub SaveAs(ByVal pFilePath As String, ByVal pFileType As FileType)
    Dim OldDisplayValue As Boolean = False

    'Store the current displayalerts and set new value
    Try
      ' Only these two calls map the rejected-call HResult. A COMException from SaveAs itself
      ' propagates unchanged.
      OldDisplayValue = Me.Application.DisplayAlerts
      Me.Application.DisplayAlerts = False
    Catch E As Global.System.Runtime.InteropServices.COMException
      If E.HResult = -2147418111 Then
        Throw New ComCallRejectedException()
      Else
        Throw
      End If
    End Try

    'Save the content
    Me.InvokeComMethod("SaveAs", pFilePath, If(pFileType = FileType.AdobePdfDocument, 51, 52), String.Empty, String.Empty, False, False, 1, 2, False)

    'Restore DisplayAlerts
    Me.Application.DisplayAlerts = OldDisplayValue
  End Sub
#End Region

End Class
End Namespace
