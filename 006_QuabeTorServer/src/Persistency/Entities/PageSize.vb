Imports QuabeTor.Server.Persistency.Model
Imports System.Drawing.Printing

Namespace Persistency.Entities

''' <summary>
''' Represents a page size component.
''' </summary>
Friend Class PageSize
    Inherits ComponentEntity

#Region "Properties"
    ''' <summary>
    ''' The width of the page in units of 1/300 inch.
    ''' </summary>
    <EntityProperty>
    Friend Property Width As Decimal = 0

    ''' <summary>
    ''' The height of the page in units of 1/300 inch.
    ''' </summary>
    <EntityProperty>
    Friend Property Height As Decimal = 0

    ''' <summary>
    ''' The margin between the top edge of the page and its content in units of 1/300 inch.
    ''' </summary>
    <EntityProperty>
    Friend Property MarginTop As Decimal = 0

    ''' <summary>
    ''' The margin between the bottom edge of the page and its content in units of 1/300 inch.
    ''' </summary>
    <EntityProperty>
    Friend Property MarginBottom As Decimal = 0

    ''' <summary>
    ''' The margin between the left edge of the page and its content in units of 1/300 inch.
    ''' </summary>
    <EntityProperty>
    Friend Property MarginLeft As Decimal = 0

    ''' <summary>
    ''' The margin between the right edge of the page and its content in units of 1/300 inch.
    ''' </summary>
    <EntityProperty>
    Friend Property MarginRight As Decimal = 0
#End Region

#Region "Methods"
    ''' <summary>
    ''' Gets width available for the content in the page (in units of 1/300 inch).
    ''' </summary>
    ''' <returns></returns>
    Friend Function GetAvailableContentWidth() As Decimal
        ' The result is not clamped, so margins wider than the page give zero or a negative width.
        ' For example, 2550 - 150 - 150 = 2250, which is 7.5 inch.
        Return Width - MarginLeft - MarginRight
    End Function

    ''' <summary>
    ''' Gets height available for the content in the page (in units of 1/300 inch).
    ''' </summary>
    ''' <returns></returns>
    Friend Function GetAvailableContentHeight() As Decimal
        ' The result is not clamped either. For example, a 3300 height with 150 top and 150 bottom
        ' margins leaves 3000, which is 10 inch.
        Return Height - MarginBottom - MarginTop
    End Function
#End Region

End Class
End Namespace
