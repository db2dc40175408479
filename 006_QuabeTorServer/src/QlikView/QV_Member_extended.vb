' Declares COM interfaces for reaching the objects on a sheet, getting from an object back to its
' sheet, and exporting a sheet or text object as a bitmap file. Each interface pairs ComImport
' with a Guid and TypeIdentifier. Casting a wrapped object to one of them queries the server for
' that Guid, and the runtime allows type equivalence with other declarations that carry the same
' identity.
Imports QuabeTor.Server
Imports System.Runtime.InteropServices

Namespace Global.QlikView
''' <summary>
''' Casting a wrapped COM object to Sheet works only if the server answers for this Guid.
''' SheetObjects declares its selector as a String marshalled as a BSTR, so a number passed there
''' reaches the server as text.
''' </summary>
<System.Runtime.InteropServices.ComImport(),
    System.Runtime.InteropServices.Guid("787645B6-415E-11D1-934D-0040333C91CC"),
     System.Runtime.InteropServices.TypeIdentifier()>
Public Interface Sheet

    '
    ' Summary:
    '     Remove
    <System.Runtime.InteropServices.DispId(1610743811)>
    Sub Remove()

    '
    ' Returns:
    '     GetProperties
    <System.Runtime.InteropServices.DispId(1610743816)>
    Function GetProperties() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> ISheetProperties

    '
    ' Summary:
    '     Activate
    <System.Runtime.InteropServices.DispId(1610743820)>
    Sub Activate()

    '
    ' Parameters:
    '   _NameOrNumber:
    '     String or int
    '
    ' Returns:
    '     SheetObjects
    <System.Runtime.InteropServices.DispId(1610743832)>
    Function SheetObjects(<System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)>
        ByVal _NameOrNumber As String) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> SheetObject

    <System.Runtime.InteropServices.DispId(1610743866)>
    Function NoOfSheetObjects() As Integer

    ''' <summary>
    ''' The result arrives as a VARIANT unpacked into Object, so the caller must inspect or cast it
    ''' before use; this declaration fixes no element type.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1610743869)>
    Function GetSheetObjects() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Object

    ''' <summary>
    ''' OptionalAttribute marks _Zoom optional in metadata only; the Boolean result is marshalled as
    ''' a VARIANT_BOOL, the default for COM interfaces.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1610743881)>
    Function ExportBitmapToFileEx(<System.Runtime.InteropServices.[In]()>
                        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)>
                        ByVal _FileName As String,
                        <System.Runtime.InteropServices.[In]()> ByVal _Width As Integer,
                        <System.Runtime.InteropServices.[In]()> ByVal _Height As Integer,
                        <System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.[Optional]()> ByVal _Zoom As Integer) As Boolean


End Interface


<System.Runtime.InteropServices.ComImport(),
    System.Runtime.InteropServices.Guid("F635DA63-415E-11D1-934D-0040333C91CC"),
     System.Runtime.InteropServices.TypeIdentifier()>
Public Interface SheetObject

    <System.Runtime.InteropServices.DispId(1610743812)>
    Function GetObjectId() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> String

    <System.Runtime.InteropServices.DispId(1610743814)>
    Function GetObjectType() As Short

    <System.Runtime.InteropServices.DispId(1610743815)>
    Function GetCaption() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> ICaption

    <System.Runtime.InteropServices.DispId(1610743817)>
    Function GetSheet() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Sheet

    ''' <summary>
    ''' Restore reuses 1610743832, the number of Sheet.SheetObjects; dispatch IDs are scoped to one
    ''' interface, so the two do not clash.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1610743832)>
    Sub Restore()

End Interface


''' <summary>
''' The same bitmap export shape carries 1610743870 here but 1610743881 on Sheet, so a member copied
''' between interfaces must take the target interface's number.
''' </summary>
<System.Runtime.InteropServices.ComImport(),
    System.Runtime.InteropServices.Guid("9CC70CFB-415E-11D1-934D-0040333C91CC"),
     System.Runtime.InteropServices.TypeIdentifier()>
Public Interface TextObject

    '
    ' Summary:
    '     ExportBitmapToFileEx
    <System.Runtime.InteropServices.DispId(1610743870)>
    Function ExportBitmapToFileEx(<System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)>
        ByVal _FileName As String, <System.Runtime.InteropServices.[In]()> ByVal _Width As Integer, <System.Runtime.InteropServices.[In]()> ByVal _Height As Integer, <System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.[Optional]()> ByVal _Zoom As Integer) As Boolean

End Interface
End Namespace
