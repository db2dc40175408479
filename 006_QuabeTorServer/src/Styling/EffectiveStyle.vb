' Base class for effective styles: subclasses expose typed properties, and this class records
' whether each one is applicable in a byte array indexed by property position. The list of
' properties for each runtime type comes from EffectiveStyleModel through Definition. Reflection
' on each property's PropertyInfo returns the wrapper objects that GetProperty, GetProperties and
' GetCopy work with.
Imports QuabeTor.Server.Styling.Model
Imports QuabeTor.Server.Web


Namespace Styling
Friend MustInherit Class EffectiveStyle

#Region " Methods "
    Friend MustOverride Function GetCssStylePropertyCollection() As CssStylePropertyCollection
#End Region

#Region " Definition "
    Protected ReadOnly Property Definition() As EffectiveStyleDefinition
        Get
            Return EffectiveStyleModel.GetEffectiveStyleDefinition(Me.GetType())
        End Get
    End Property
#End Region

#Region " Applicable States "
    Private Property ApplicableStates As Byte()
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Sizes the flag array from the type's property count and fills it with 0, so a new style
    ''' starts with nothing applicable. A type with no properties gets an empty array.
    ''' </summary>
    Friend Sub New()
        ApplicableStates = Nothing

        Dim lApplicableStates As New List(Of Byte)
        For lCounter As Integer = 1 To Definition.GetPropertyCount()
            lApplicableStates.Add(0)
        Next
        ApplicableStates = lApplicableStates.ToArray()
    End Sub
#End Region

#Region " Set Not Applicable "
    Friend Sub SetNotApplicable(ByVal pIndex As Integer)
        ApplicableStates(pIndex) = 0
    End Sub
#End Region

#Region " Set Applicable "
    Friend Sub SetApplicable(ByVal pIndex As Integer)
        ApplicableStates(pIndex) = 1
    End Sub
#End Region

#Region " Is Applicable "
    ''' <summary>
    ''' Only the value 1 counts as applicable. An index outside the property count throws.
    ''' </summary>
    Friend Function IsApplicable(ByVal pIndex As Integer) As Boolean
        If ApplicableStates(pIndex) = 1 Then Return True
        Return False
    End Function
#End Region

#Region " Set All Properties To Not Applicable "
    Friend Sub SetAllPropertiesToNotApplicable()
        For lCounter As Integer = 0 To ApplicableStates.Length - 1
            ApplicableStates(lCounter) = 0
        Next
    End Sub
#End Region

#Region " Get Property "
    Friend Function GetProperty(ByVal pName As String) As EffectiveStylePropertyBase
        Return DirectCast(Definition.GetPropertyDefinition(pName).PropertyInfo.GetValue(Me), EffectiveStylePropertyBase)
    End Function
#End Region

#Region " Get Properties "
    Friend Function GetProperties() As IEnumerable(Of EffectiveStylePropertyBase)
        Dim lRet As New List(Of EffectiveStylePropertyBase)
        For Each lPropertyDefinition As EffectiveStylePropertyDefinition In Definition.GetPropertyDefinitions()
            lRet.Add(DirectCast(lPropertyDefinition.PropertyInfo.GetValue(Me), EffectiveStylePropertyBase))
        Next
        Return lRet
    End Function
#End Region

#Region " Get Copy "
    ''' <summary>
    ''' Creates a new instance of the same runtime type and copies only the applicable values,
    ''' matching properties by name. SetValueAsObject also marks each copied property applicable, so
    ''' the copy's flags match the source and all other properties keep their defaults.
    ''' </summary>
    Friend Function GetCopy() As EffectiveStyle
        Dim lRet As EffectiveStyle = Nothing

        lRet = DirectCast(Activator.CreateInstance(Me.GetType()), EffectiveStyle)

        For Each lEffectiveStyleProperty As EffectiveStylePropertyBase In lRet.GetProperties()
            With lEffectiveStyleProperty
                Dim lSourceEffectiveStyleProperty As EffectiveStylePropertyBase = GetProperty(.Name)
                If lSourceEffectiveStyleProperty.IsApplicable() Then .SetValueAsObject(lSourceEffectiveStyleProperty.ValueAsObject)
            End With
        Next

        Return lRet
    End Function
#End Region

End Class
End Namespace
