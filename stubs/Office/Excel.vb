' Stand-in for Microsoft Excel's automation objects (Office is not to be had here), created by
' their ProgId. A workbook is its .xlsx/.xlsm file, read with the Open XML SDK; the window lists
' its worksheets. Nothing can be edited in it, so a workbook stays saved, and SaveAs writes the
' file as it is, in the format it has.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Namespace Office

    <ComVisible(True), ProgId("Excel.Application")>
    Public Class ExcelApplication

        Friend ReadOnly Window As New OfficeWindow("Excel")
        Public Property DisplayAlerts As Boolean = True

        Public ReadOnly Property Workbooks As ExcelWorkbooks
            Get
                Return New ExcelWorkbooks(Me)
            End Get
        End Property

        Public ReadOnly Property hWnd As Long
            Get
                Return Me.Window.Handle.ToInt64()
            End Get
        End Property

        Public WriteOnly Property Visible As Boolean
            Set(value As Boolean)
                Me.Window.Visible = value
            End Set
        End Property

        ''' <summary>
        ''' xlMaximized is -4137, xlMinimized -4140, xlNormal -4143.
        ''' </summary>
        Public WriteOnly Property WindowState As Integer
            Set(value As Integer)
                Me.Window.WindowState = If(value = -4137, FormWindowState.Maximized, If(value = -4140, FormWindowState.Minimized, FormWindowState.Normal))
            End Set
        End Property

        Public Sub Quit()
            Me.Window.Dispose()
        End Sub

    End Class

    Public Class ExcelWorkbooks

        Private ReadOnly Application As ExcelApplication

        Friend Sub New(ByVal pApplication As ExcelApplication)
            Me.Application = pApplication
        End Sub

        Public Function Open(ByVal Filename As String) As ExcelWorkbook
            Dim lWorkbook As New ExcelWorkbook(Filename)

            Me.Application.Window.ShowFile(Filename, Enumerable.Range(1, lWorkbook.Worksheets.Count).Select(Function(q) lWorkbook.Worksheets(q).Name))
            Return lWorkbook
        End Function

    End Class

    Public Class ExcelWorkbook

        Public ReadOnly Property FullName As String
        Public ReadOnly Property Saved As Boolean = True
        Public ReadOnly Property Worksheets As ExcelWorksheets

        Friend Sub New(ByVal pFilePath As String)
            Me._FullName = Path.GetFullPath(pFilePath)
            Using lDocument As SpreadsheetDocument = SpreadsheetDocument.Open(Me.FullName, False)
                Me._Worksheets = New ExcelWorksheets(lDocument.WorkbookPart.Workbook.Sheets.Elements(Of Sheet)().Select(Function(q) New ExcelWorksheet(q.Name.Value)))
            End Using
        End Sub

        Public Sub Close()
        End Sub

        Public Sub SaveAs(ByVal Filename As Object, ByVal FileFormat As Object, ByVal Password As Object, ByVal WriteResPassword As Object, ByVal ReadOnlyRecommended As Object, ByVal CreateBackup As Object, ByVal AccessMode As Object, ByVal ConflictResolution As Object, ByVal AddToMru As Object)
            Dim lFilePath As String = Path.GetFullPath(CStr(Filename))

            If lFilePath <> Me.FullName Then File.Copy(Me.FullName, lFilePath, True)
            Me._FullName = lFilePath
        End Sub

    End Class

    Public Class ExcelWorksheets

        Private ReadOnly Items As List(Of ExcelWorksheet)

        Friend Sub New(ByVal pItems As IEnumerable(Of ExcelWorksheet))
            Me.Items = pItems.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Me.Items.Count
            End Get
        End Property

        ''' <summary>
        ''' One-based, as in Excel.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As ExcelWorksheet
            Get
                Return Me.Items(Index - 1)
            End Get
        End Property

    End Class

    Public Class ExcelWorksheet

        Public ReadOnly Property Name As String

        Friend Sub New(ByVal pName As String)
            Me._Name = pName
        End Sub

    End Class

End Namespace
