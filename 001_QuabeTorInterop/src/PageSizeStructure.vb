Imports Newtonsoft.Json

''' <summary>
''' Holds information of any defined page size with detailed metadata
''' </summary>
Public Class PageSizeStructure
    Inherits EntityStructure


    ''' <summary>
    ''' The width of the page
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property Width() As Decimal = 21

    ''' <summary>
    ''' The height of the page
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property Height() As Decimal = 29.7D

    ''' <summary>
    ''' The defaults give a portrait page, with Height 29.7 greater than Width 21 and 1 on each
    ''' margin. Each side has its own margin property so the sides can differ.
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property MarginTop() As Decimal = 1

    <InteropStructureProperty(False)> _
    Public Property MarginBottom() As Decimal = 1

    <InteropStructureProperty(False)> _
    Public Property MarginLeft() As Decimal = 1

    <InteropStructureProperty(False)> _
    Public Property MarginRight() As Decimal = 1

End Class
