' Keeps the single stored SQL configuration. Its child list of object types is used to classify
' SQL object type names by pattern.
Option Strict On
Option Explicit On
Option Infer Off

Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Runtime
Imports System
Imports System.Linq

Namespace Persistency.Entities


    Friend Class SqlConfiguration
        Inherits SingletonEntity

        ''' <summary>
        ''' Parameterless constructor for serialization support.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub


        <ChildEntityList>
        Friend ReadOnly Property SupportedObjectTypes As New EntityList(Of SqlDatasourceObjectType)


        Friend Shared Function Read() As SqlConfiguration
            ' Returns Nothing when no configuration has been stored.
            Return RuntimeContext.Repository.QueryEntities(Of SqlConfiguration)().FirstOrDefault()
        End Function

        Friend Function FindObjectType(pType As String) As SqlDatasourceObjectType
            ' List order decides the result when several patterns match: the first matching entry
            ' wins. Nothing is returned if none match.
            For Each x As SqlDatasourceObjectType In Me.SupportedObjectTypes
                If x.Matches(pType) Then Return x
            Next

            Return Nothing
        End Function
    End Class


End Namespace
