' Typed wrapper for a single style property. Its value is read and written on the owning style
' through the definition's FieldInfo, so a new wrapper can be created on every access.
Imports System.Reflection

Namespace Styling
Friend Class EffectiveStyleProperty(Of T)
    Inherits EffectiveStylePropertyBase

#Region " Value "
    Friend Property Value() As T
        Get
            Return DirectCast(Definition.FieldInfo.GetValue(Style), T)
        End Get
        Set
            Definition.FieldInfo.SetValue(Style, Value)
        End Set
    End Property
#End Region

#Region " Value As Object "
    Friend Overrides Property ValueAsObject() As Object
        Get
            Return Value
        End Get
        Set(ByVal pValue As Object)
            Value = DirectCast(pValue, T)
        End Set
    End Property
#End Region

#Region " Constructors "
    Friend Sub New(ByVal pStyle As EffectiveStyle, ByVal pName As String)
        MyBase.New(pStyle, pName)
    End Sub

#End Region


#Region " Set Value "
    ''' <summary>
    ''' Assigning Value alone leaves the applicable flag unchanged; SetValue also marks the property
    ''' applicable.
    ''' </summary>
    Friend Sub SetValue(ByVal pValue As T)
        Value = pValue
        SetApplicable()
    End Sub
#End Region

#Region " Set Value As Object "
    Friend Overrides Sub SetValueAsObject(ByVal pValue As Object)
        ' CType converts a value where the DirectCast in ValueAsObject would throw, for example a
        ' boxed Integer given to a Byte property.
        SetValue(CType(pValue, T))
    End Sub
#End Region
End Class
End Namespace
