' Declares COM property interfaces for string wrappers, user preferences, table-box layout, table
' display settings, a variable description and a variable whose content can be set. Every
' interface here except Variable exposes a read-only Default member under DispId 0, marked with
' DefaultMember, so the COM default value is also reachable through .NET reflection and late
' binding. ITableBoxProperties.Layout is the route to the ITableBoxLayout line settings.
Imports QuabeTor.Server
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Global.QlikView
''' <summary>
''' IStringExpr and IStringValue share the same shape and dispatch IDs, 0 and 1610743809, but have
''' different Guids. The runtime therefore treats them as distinct types, and a cast from one to the
''' other works only if the COM object answers for both.
''' </summary>
<ComImport(), Guid("60080A52-415E-11D1-934D-0040333C91CC"),
TypeIdentifier()>
<DefaultMember("Default")>
Public Interface IStringExpr

    ''' <summary>
    ''' DispId 0 is the COM default member; it is marshalled as a bare IUnknown, so the caller gets
    ''' an Object with no typed members and must cast it to use it.
    ''' </summary>
    <DispId(0)>
    ReadOnly Property [Default]() As <MarshalAs(UnmanagedType.IUnknown)> Object

    '
    ' Summary:
    '     Get V
    <DispId(1610743809)>
    Property v() As <MarshalAs(UnmanagedType.BStr)> String
End Interface

''' <summary>
''' Both settings are read-write Booleans, marshalled as VARIANT_BOOL by default for COM interfaces.
''' </summary>
<System.Runtime.InteropServices.ComImport>
<System.Runtime.InteropServices.Guid("BDED9872-415E-11D1-934D-0040333C91CC")>
<System.Runtime.InteropServices.TypeIdentifier>
<System.Reflection.DefaultMember("Default")>
Public Interface IUserPreferences

    <System.Runtime.InteropServices.DispId(0)>
    ReadOnly Property [Default]() As <MarshalAs(UnmanagedType.IUnknown)> Object

    '
    ' Summary:
    '     ChartUseCapNBorder
    <System.Runtime.InteropServices.DispId(1610743884)>
    Property ChartUseCapNBorder() As Boolean

    '
    ' Summary:
    '     SelectionStampInBIFFExport
    <System.Runtime.InteropServices.DispId(1610744017)>
    Property SelectionStampInBIFFExport() As Boolean


End Interface


<ComImport(),
DefaultMember("Default"),
Guid("02BFF156-415E-11D1-934D-0040333C91CC"),
TypeIdentifier()>
Public Interface IStringValue

    <DispId(0)>
    ReadOnly Property [Default]() As <MarshalAs(UnmanagedType.IUnknown)> Object

    '
    ' Summary:
    '     Get V
    <DispId(1610743809)>
    Property v() As <MarshalAs(UnmanagedType.BStr)> String

End Interface

''' <summary>
''' MultiLine and HeaderMultiLine are Short, so VB raises an overflow before the call for any value
''' outside -32768 to 32767.
''' </summary>
<System.Runtime.InteropServices.ComImport()>
<System.Runtime.InteropServices.Guid("BBB02CF2-415E-11D1-934D-0040333C91CC")>
<System.Runtime.InteropServices.TypeIdentifier()>
<System.Reflection.DefaultMember("Default")>
Public Interface ITableBoxLayout

    <System.Runtime.InteropServices.DispId(0)>
    ReadOnly Property [Default]() As <MarshalAs(UnmanagedType.IUnknown)> Object

    '
    ' Summary:
    '     MultiLine
    <System.Runtime.InteropServices.DispId(1610743812)>
    Property MultiLine() As Short

    '
    ' Summary:
    '     HeaderMultiLine
    <System.Runtime.InteropServices.DispId(1610743814)>
    Property HeaderMultiLine() As Short
End Interface

''' <summary>
''' Layout has no setter, so the layout object cannot be replaced here, though the returned
''' ITableBoxLayout declares setters for its own properties.
''' </summary>
<System.Runtime.InteropServices.ComImport()>
<System.Runtime.InteropServices.Guid("BDAD3CC3-415E-11D1-934D-0040333C91CC")>
<System.Runtime.InteropServices.TypeIdentifier()>
<System.Reflection.DefaultMember("Default")>
Public Interface ITableBoxProperties

    <System.Runtime.InteropServices.DispId(0)>
    ReadOnly Property [Default]() As <MarshalAs(UnmanagedType.IUnknown)> Object

    '
    ' Summary:
    '     Layout
    <System.Runtime.InteropServices.DispId(1610743809)>
    ReadOnly Property Layout() As <MarshalAs(UnmanagedType.Interface)> ITableBoxLayout
End Interface


''' <summary>
''' TableTotalPosition is a 32-bit Integer while PivotTableTotalPosition is a 16-bit Short.
''' MultiLine and HeaderMultiLine use 1610743817 and 1610743819 here against 1610743812 and
''' 1610743814 on ITableBoxLayout, so they are separate members.
''' </summary>
<ComImport(),
DefaultMember("Default"),
Guid("CA8E1FE6-415E-11D1-934D-0040333C91CC"),
TypeIdentifier()>
Public Interface ITableProperties

    <DispId(0)>
    ReadOnly Property [Default]() As <MarshalAs(UnmanagedType.IUnknown)> Object

    '
    ' Summary:
    '     MultiLine
    <DispId(1610743817)>
    Property MultiLine() As Short

    '
    ' Summary:
    '     HeaderMultiLine
    <DispId(1610743819)>
    Property HeaderMultiLine() As Short

    '
    ' Summary:
    '     TableTotalPosition
    <DispId(1610743823)>
    Property TableTotalPosition() As Integer

    '
    ' Summary:
    '     NumberOfLeftDimensions
    <DispId(1610743835)>
    Property NumberOfLeftDimensions() As Short


    '
    ' Summary:
    '     PivotAlwaysFullyExpanded
    <DispId(1610743839)>
    Property [PivotAlwaysFullyExpanded]() As Boolean

    '
    ' Summary:
    '     Horizontal
    <DispId(1610743858)>
    Property [Horizontal]() As Boolean


    '
    ' Summary:
    '     PivotTableTotalPosition
    <DispId(1610743864)>
    Property PivotTableTotalPosition() As Short


    '
    ' Summary:
    '     SuppressHeader
    <DispId(1610743868)>
    Property [SuppressHeader]() As Boolean

End Interface


<ComImport(),
DefaultMember("Default"),
Guid("0F29CA3A-415E-11D1-934D-0040333C91CC"),
TypeIdentifier()>
Public Interface IVariableDescription

    <DispId(0)>
    ReadOnly Property [Default]() As <MarshalAs(UnmanagedType.IUnknown)> Object

    '
    ' Summary:
    '     Name
    <DispId(1610743809)>
    Property Name() As <MarshalAs(UnmanagedType.BStr)> String

End Interface


''' <summary>
''' SetContent takes the content as a BSTR and a Boolean marshalled as VARIANT_BOOL; its Boolean
''' result comes in addition to any COM error raised as an exception.
''' </summary>
<ComImport>
<Guid("00788EED-415E-11D1-934D-0040333C91CC")>
<TypeIdentifier>
Public Interface [Variable]

    ' Summary:
    '     SetContent
    <DispId(1610743813)>
    Function SetContent(<[In], MarshalAs(UnmanagedType.BStr)>
ByVal _Content As String, <[In]> ByVal _UpdateMRU As Boolean) As Boolean

End Interface

End Namespace
