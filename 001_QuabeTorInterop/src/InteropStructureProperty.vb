' Pairs one structure instance with one reflected property so callers can read and write that
' property by name without reflection code of their own. Value goes through PropertyInfo on every
' access, so it is a live view, not a snapshot.
Imports System.Reflection

Public Class InteropStructureProperty
    Private _Owner As InteropStructure = Nothing
    Private _PropertyInfo As PropertyInfo = Nothing
    Private _Name As String = String.Empty

    Public ReadOnly Property Owner As InteropStructure
        Get
            Return _Owner
        End Get
    End Property

    Public ReadOnly Property PropertyInfo As PropertyInfo
        Get
            Return _PropertyInfo
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Public Property Value As Object
        Get
            Return PropertyInfo.GetValue(Owner)
        End Get
        Set(ByVal pValue As Object)
            PropertyInfo.SetValue(Owner, pValue)
        End Set
    End Property

    ''' <summary>
    ''' Decided by the declared property type, not the current value: true for InteropStructure or
    ''' any subclass, so a property declared as Object that holds a structure counts as a plain
    ''' value.
    ''' </summary>
    Public ReadOnly Property IsReference As Boolean
        Get
            If GetType(InteropStructure).IsAssignableFrom(PropertyInfo.PropertyType) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Friend Sub New(ByVal pOwner As InteropStructure, ByVal pPropertyInfo As PropertyInfo)
        _Owner = pOwner
        _PropertyInfo = pPropertyInfo
        _Name = PropertyInfo.Name
    End Sub
End Class
