Imports QuabeTor.Designer.Platform

Namespace Interop.MsExcel.Model
''' <summary>
''' Represents the Excel Application
''' </summary>
Friend Class MsExcelApplication
  Inherits ComObject

#Region "Events"
#End Region

#Region "Members"
  ''' <summary>
  ''' Holds the WorkbookCollection
  ''' </summary>
  Private m_WorkbookCollection As MsExcelWorkbookCollection = Nothing
#End Region

#Region "Properties"
  ''' <summary>
  ''' Gets or sets whether alerts will be displayed or not
  ''' </summary>
  Friend Property DisplayAlerts As Boolean
    Get
      Return Me.GetComProperty(Of Boolean)("DisplayAlerts")
    End Get
    Set(value As Boolean)
      Me.SetComProperty("DisplayAlerts", value)
    End Set
  End Property

  ''' <summary>
  ''' Gets the window handle
  ''' </summary>
  Friend ReadOnly Property WindowHandle As Long
    Get
      ' The handle is converted to Long; zero means no window is available.
      Return Me.GetComProperty(Of Long)("hWnd")
    End Get
  End Property

  ''' <summary>
  ''' Gets the collection of open workbooks
  ''' </summary>
  Friend ReadOnly Property Workbooks As MsExcelWorkbookCollection
    Get
      If Me.m_WorkbookCollection Is Nothing Then
        ' Created once and registered as a child, so releasing the application also releases it.
        Me.m_WorkbookCollection = New MsExcelWorkbookCollection(Me.GetComProperty(Of Object)("Workbooks"), Me)
        Me.RegisterChildObject(Me.m_WorkbookCollection)
      End If

      Return Me.m_WorkbookCollection
    End Get
  End Property

  ''' <summary>
  ''' Represents the window of the MsExcel Application
  ''' </summary>
  Friend ReadOnly Property Window As Platform.Windows.Win32Window = Nothing
#End Region

#Region "Constructors"
  ''' <summary>
  ''' Creates a new instance
  ''' </summary>
  ''' <remarks>This method initializes a new instance of the object</remarks>
  Friend Sub New()
    ' Uses the two-instance constructor: one Excel instance is quit and released, and the second
    ' is kept.
    MyBase.New(GetTypeFromProgID("Excel.Application"), "Quit")
    If Me.WindowHandle <> 0 Then
      _Window = New Platform.Windows.Win32Window(New IntPtr(Me.WindowHandle))
    End If
    Me.SetComProperty("WindowState", -4143)
    Me.SetComProperty("Visible", True)

    ' Construction fails when no nonzero window handle was read.
    If Me.Window Is Nothing Then
      Me.Close()
      Throw New Exception("The window of the Microsoft Excel Workbook could not be determined.")
    End If
  End Sub
#End Region

#Region "Methods"
  ''' <summary>
  ''' Close the Microsoft Excel Application
  ''' </summary>
  Friend Sub Close()
    ' Quit must run before Release, because Release sets the proxy to Nothing.
    Me.InvokeComMethod("Quit")
    Me.Release()
  End Sub
#End Region

End Class
End Namespace
