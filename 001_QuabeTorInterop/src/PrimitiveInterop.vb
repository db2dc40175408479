''' <summary>
''' Wraps primitive values as interop structures: a byte array, a 64-bit integer, and a localizable
''' phrase. Each exposes its data through attributed properties, and the first two take the value
''' directly in a second constructor.
''' </summary>
Public Class ByteArrayStructure
    Inherits InteropStructure

#Region "Properties"
    ''' <summary>
    ''' The value.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Value As Byte() = Nothing
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Keeps the caller's array instance rather than a copy, so later changes to that array show
    ''' through Value.
    ''' </summary>
    Public Sub New(pValue As Byte())
        Me.Value = pValue
    End Sub
#End Region
End Class

Public Class Int64Structure
    Inherits InteropStructure

#Region "Properties"
    ''' <summary>
    ''' The value.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Value As Long = Long.MinValue
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Leaves Value at Long.MinValue, which therefore marks an instance never given a value.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(pValue As Long)
        Me.Value = pValue
    End Sub
#End Region
End Class

''' <summary>
''' Parameters holds further localizable strings, so phrase parameters can themselves nest
''' parameters to any depth; the collection is read-only but its items can change.
''' </summary>
Public Class LocalizableStringStructure
    Inherits InteropStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The phrase.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Phrase As String = String.Empty
    ''' <summary>
    ''' The parameters of the phrase.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public ReadOnly Property Parameters As New InteropStructureCollection(Of LocalizableStringStructure)
#End Region
End Class
