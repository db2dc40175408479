Namespace Connectors.QlikSense
    ''' <summary>
    ''' Represents a Qlik Sense application reference.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class QlikSenseAppReference

        ''' <summary>
        ''' Gets the unique ID of the app.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property Id() As String = String.Empty

        ''' <summary>
        ''' Gets the name of the app.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property Name() As String = String.Empty

        ''' <summary>
        ''' Gets the name of the stream the app belongs to.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property StreamName() As String = String.Empty

        Friend ReadOnly Property FullName() As String
            Get
                ' Joins with a backslash, so an app without a stream gets a leading backslash.
                ' Example: stream Sales and name Budget give "Sales\Budget"; with no stream the
                ' result is "\Budget".
                Return StreamName & "\" & Name
            End Get
        End Property

        ''' <summary>
        ''' Creates a new QlikSenseAppReference object.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub New(ByVal pId As String, ByVal pName As String, ByVal pStreamName As String)
            ' Read-only auto-properties can only be assigned here, so a reference never changes
            ' after creation.
            Id = pId
            Name = pName
            StreamName = pStreamName
        End Sub
    End Class

End Namespace
