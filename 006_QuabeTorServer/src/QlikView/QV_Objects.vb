' Declares COM interfaces for three table objects and their export calls. StraightTableBox and
' PivotTableBox read and write settings through the same IGraphProperties type, while TableBox
' returns ITableBoxProperties. All three take a delimited export with separator, optional code
' page and append flag, plus ExportBiff and ExportXlsx on a path; only the first two also export
' bitmaps. The Subs return nothing, so a failing HRESULT from the server surfaces only as an
' exception raised by the runtime callable wrapper.
Imports QuabeTor.Server
Imports System.Runtime.InteropServices

Namespace Global.QlikView
''' <summary>
''' SetProperties, GetProperties and Export use 1610743852, 1610743853 and 1610743871 on both
''' StraightTableBox and PivotTableBox. Dispatch IDs are resolved per interface, so the matching
''' numbers create no link between the two types.
''' </summary>
<System.Runtime.InteropServices.ComImport(),
        System.Runtime.InteropServices.Guid("45A03AF0-415E-11D1-934D-0040333C91CC"),
         System.Runtime.InteropServices.TypeIdentifier()>
Public Interface StraightTableBox

    ''' <summary>
    ''' Accepts the same IGraphProperties type that GetProperties returns, so an object read there
    ''' can be passed back in here as a COM interface pointer.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1610743852)>
    Sub SetProperties(<System.Runtime.InteropServices.[In]()>
                      <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> ByVal _Properties As IGraphProperties)

    <System.Runtime.InteropServices.DispId(1610743853)>
    Function GetProperties() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> IGraphProperties

    '
    ' Summary:
    '     Export
    <System.Runtime.InteropServices.DispId(1610743871)>
    Sub Export(<System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)>
        ByVal _FileName As String, <System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)>
        ByVal _Separator As String, <System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.[Optional]()> ByVal _CodePage As Integer, <System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.[Optional]()> ByVal _Append As Boolean)

    ''' <summary>
    ''' ExportBiff is 1610743895 here, but on PivotTableBox it is 1610743894 and 1610743895 belongs
    ''' to GetRect. Moving a member between these interfaces means taking the number from the target
    ''' interface.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1610743895)>
    Sub ExportBiff(<System.Runtime.InteropServices.[In]()>
                   <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal _Path As String)

    ' Summary:
    '     ExportBitmapToFileEx
    <System.Runtime.InteropServices.DispId(1610743913)>
    Function ExportBitmapToFileEx(<System.Runtime.InteropServices.[In]()>
                                  <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal _FileName As String,
                                  <System.Runtime.InteropServices.[In]()> ByVal _Width As Integer,
                                  <System.Runtime.InteropServices.[In]()> ByVal _Height As Integer,
                                  <System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.[Optional]()> ByVal _Zoom As Integer
                                  ) As Boolean

    '
    ' Summary:
    '     ExportXlsx
    <System.Runtime.InteropServices.DispId(1610743914)>
    Sub ExportXlsx(<System.Runtime.InteropServices.[In]()>
                   <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal _Path As String)


End Interface

''' <summary>
''' Unlike StraightTableBox, this interface can return a rectangle and fetch cell data for a given
''' rectangle, besides the export members whose shapes match.
''' </summary>
<System.Runtime.InteropServices.ComImport(),
         System.Runtime.InteropServices.Guid("65D355EF-415E-11D1-934D-0040333C91CC"),
         System.Runtime.InteropServices.TypeIdentifier()>
Public Interface PivotTableBox

    <System.Runtime.InteropServices.DispId(1610743816)>
    Function GetDoc() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Doc

    <System.Runtime.InteropServices.DispId(1610743852)>
    Sub SetProperties(<System.Runtime.InteropServices.[In]()>
                      <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> ByVal _Properties As IGraphProperties)

    '
    ' Returns:
    '     GetProperties
    <System.Runtime.InteropServices.DispId(1610743853)>
    Function GetProperties() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> IGraphProperties

    '
    ' Summary:
    '     Export
    <System.Runtime.InteropServices.DispId(1610743871)>
    Sub Export(<System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)>
        ByVal _FileName As String, <System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)>
        ByVal _Separator As String, <System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.[Optional]()> ByVal _CodePage As Integer, <System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.[Optional]()> ByVal _Append As Boolean)

    <System.Runtime.InteropServices.DispId(1610743894)>
    Sub ExportBiff(<System.Runtime.InteropServices.[In]()>
                   <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal _Path As String)

    ''' <summary>
    ''' GetRect returns the same IRect type that GetCellsDataForExport takes, so its result can be
    ''' passed straight into that call.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1610743895)>
    Function GetRect() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> IRect

    ''' <summary>
    ''' The file name goes in as a BSTR and nothing comes back, so a server error appears only as an
    ''' exception.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1610743900)>
    Sub WriteXmlPropertiesFile(<System.Runtime.InteropServices.[In]()>
                               <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal _FileName As String)

    ''' <summary>
    ''' Same parameters and marshalling as StraightTableBox.ExportBitmapToFileEx, but under
    ''' 1610743910 rather than 1610743913.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1610743910)>
    Function ExportBitmapToFileEx(<System.Runtime.InteropServices.[In]()>
                                  <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal _FileName As String,
                                  <System.Runtime.InteropServices.[In]()> ByVal _Width As Integer,
                                  <System.Runtime.InteropServices.[In]()> ByVal _Height As Integer,
                                  <System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.[Optional]()> ByVal _Zoom As Integer
                                  ) As Boolean

    ''' <summary>
    ''' ExportXlsx is 1610743911 here and 1610743914 on StraightTableBox.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1610743911)>
    Sub ExportXlsx(<System.Runtime.InteropServices.[In]()>
                   <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal _Path As String)

    ''' <summary>
    ''' The rectangle goes in as a COM interface pointer, not a value, and the result is returned
    ''' wrapped as IExportCellsData.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1610743912)>
    Function GetCellsDataForExport(<System.Runtime.InteropServices.[In]()>
                                   <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> ByVal _Rect As IRect) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> IExportCellsData


End Interface

''' <summary>
''' TableBox declares its members under lower dispatch IDs, 1610743856 to 1610743887, than the two
''' tables above. Its GetProperties yields ITableBoxProperties, whose Layout leads on to the
''' MultiLine and HeaderMultiLine settings.
''' </summary>
<System.Runtime.InteropServices.ComImport(),
         System.Runtime.InteropServices.Guid("3EE125C5-415E-11D1-934D-0040333C91CC"),
         System.Runtime.InteropServices.TypeIdentifier()>
Public Interface TableBox

    <System.Runtime.InteropServices.DispId(1610743856)>
    Function GetProperties() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> ITableBoxProperties

    ''' <summary>
    ''' The first parameter is named _Path here but _FileName on the other tables. Parameter names
    ''' play no part in the COM call; only order, types and marshalling do, so the BSTR path, BSTR
    ''' separator, Integer code page and Boolean append must keep this sequence.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1610743864)>
    Sub Export(<System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)>
        ByVal _Path As String, <System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)>
        ByVal _Separator As String, <System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.[Optional]()> ByVal _CodePage As Integer, <System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.[Optional]()> ByVal _Append As Boolean)

    ''' <summary>
    ''' ExportBiff and ExportXlsx take only the path as a BSTR; their numbers 1610743876 and
    ''' 1610743887 apply to TableBox alone.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1610743876)>
    Sub ExportBiff(<System.Runtime.InteropServices.[In]()>
                   <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal _Path As String)

    <System.Runtime.InteropServices.DispId(1610743887)>
    Sub ExportXlsx(<System.Runtime.InteropServices.[In]()>
                   <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal _Path As String)

End Interface

End Namespace
