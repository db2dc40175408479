Namespace Connectors.QlikSense.Model
    ''' <summary>
    ''' Base for wrappers around engine JSON structures.
    ''' </summary>
    Friend MustInherit Class QsNxProperties

#Region "Properties"

        ''' <summary>
        ''' The wrapped JSON object.
        ''' </summary>
        Protected ReadOnly Property JsonObject As Json.JsonObject = Nothing

#End Region

#Region "Constructors and terminators"

        ''' <summary>
        ''' Provides a common and basic constructor for all class members.
        ''' </summary>
        ''' <param name="pJsonObject">The <see cref="Json.JsonObject"/> wrapped inside the current instance.</param>
        Protected Sub New(ByVal pJsonObject As Json.JsonObject)
            Me.JsonObject = pJsonObject
        End Sub

#End Region

#Region "Methods"

        Friend Function ToJsonObject() As Json.JsonObject
            ' Round-tripping through a JSON string yields a separate copy, so edits to the result
            ' never reach the wrapped object.
            Return Json.JsonObject.FromJsonString(Me.JsonObject.ToJsonString())
        End Function

#End Region

    End Class
End Namespace
