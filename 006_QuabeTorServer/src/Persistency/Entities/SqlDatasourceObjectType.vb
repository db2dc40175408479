' Describes one SQL object type recognised by the regular expression in Pattern, which Matches
' applies to a given type name.
Option Strict On
Option Explicit On
Option Infer Off

Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Text

Namespace Persistency.Entities


    Friend Class SqlDatasourceObjectType
        Inherits DatasourceObjectType

        ''' <summary>
        ''' Parameterless constructor for serialization support.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Pattern = String.Empty
        End Sub


        <EntityProperty>
        Friend Property Pattern As String


        Friend Function Matches(pType As String) As Boolean
            ' The result comes entirely from RegularExpressionSupporter.Matches, with Pattern as
            ' the expression and pType as the input.
            If Not RegularExpressionSupporter.Matches(Me.Pattern, pType) Then
                Return False
            Else
                Return True
            End If
        End Function
    End Class


End Namespace
