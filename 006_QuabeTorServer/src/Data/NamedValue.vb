' Pairs a name with a list of values, so a single object is stored the same way as many:
' FromScalar wraps it in a one-item ObjectList before calling the constructor.
Imports QuabeTor.Server.Collections

Namespace Data

    ''' <summary>
    ''' Represents a named value which is used in workflows.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class NamedValue

        Friend ReadOnly Property Name As String = String.Empty

        Friend ReadOnly Property Value As New ObjectList

        Friend Sub New(ByVal pName As String, ByVal pValue As ObjectList)

            Me.Name = pName
            ' The constructor fills this instance's own Value list from pValue rather than keeping
            ' the passed list.
            Me.Value.AddRange(pValue)

        End Sub

        Friend Shared Function FromScalar(ByVal pName As String, ByVal pValue As Object) As NamedValue

            Return New NamedValue(pName, New ObjectList(pValue))

        End Function

    End Class

End Namespace
