Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
    ''' <summary>
    ''' Represents an available localization setting.
    ''' </summary>
    Friend Class Language
        Inherits RootEntity

#Region "Instance construction"

        ''' <summary>
        ''' Creates a new transient instance.
        ''' </summary>
        Public Sub New()
            ' Empty strings instead of Nothing keep string comparisons on a new instance from
            ' failing.
            Me.Code = String.Empty
            Me.Name = String.Empty
        End Sub

#End Region

#Region "Instance properties"

        ''' <summary>
        ''' Gets or sets the language's code.
        ''' </summary>
        <EntityProperty(EntityPropertyFeature.Indexed) >
        Friend Property Code As String

        ''' <summary>
        ''' Gets or sets the language's name.
        ''' </summary>
        <EntityProperty(EntityPropertyFeature.Indexed)>
        Friend Property Name As String

#End Region

#Region "Shared methods"

        ''' <summary>
        ''' Gets a <see cref="Language"/> based on a language code.
        ''' </summary>
        ''' <param name="pCode">A <see cref="String"/> that represents a language code.</param>
        ''' <param name="pDefaultLanguage">A <see cref="Language"/> object to be used as default if a language entity could not be loaded from the given language code.</param>
        ''' <returns>Returns a <see cref="Language"/>.</returns>
        Friend Shared Function FromCode(pCode As String, pDefaultLanguage As Language) As Language
            Dim vLanguage As Language = Nothing

            ' The match ignores case, so "EN-us" finds "en-US". If several rows share a code, the
            ' first returned wins. No match yields Nothing.
            vLanguage = RuntimeContext.Repository.QueryEntities(Of Language)(New EntityQueryComponent() {New EntityPropertyQueryCondition("Code", EntityPropertyQueryOperator.EqualsCaseInsensitive, pCode)}).FirstOrDefault()

            ' The fallback is returned unchanged, so the result is Nothing when the caller passes
            ' Nothing and no code matches.
            If vLanguage Is Nothing Then
                Return pDefaultLanguage
            Else
                Return vLanguage
            End If
        End Function

#End Region

    End Class
End Namespace
