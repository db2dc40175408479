''' <summary>
''' Carries an exception as plain strings (type name, message, stack trace) plus an optional
''' localized notification; one constructor fills the trace, another the notification instead. The
''' constructor taking an Exception uses the short type Name and only that exception's own trace,
''' not its inner ones. GetStackTrace flattens the whole chain from outermost inward: each level
''' contributes "Name: Message", a newline and its trace, with a newline between levels, so an
''' exception with one inner one gives two such blocks; Nothing yields an empty string.
''' </summary>
Public Class ExceptionStructure
    Inherits InteropStructure

#Region "Properties"

    <InteropStructureProperty(False)>
    Public Property Type() As String = String.Empty

    <InteropStructureProperty(False)>
    Public Property Message() As String = String.Empty

    <InteropStructureProperty(False)>
    Public Property StackTrace() As String = String.Empty

    <InteropStructureProperty(False)>
    Public Property Notification() As LocalizedNotificationStructure = Nothing

#End Region

#Region "Constructors/Destructors"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(pType As String, pMessage As String, pStackTrace As String)
        MyBase.New()
        Me.Type = pType
        Me.Message = pMessage
        Me.StackTrace = pStackTrace
    End Sub

    Public Sub New(pType As String, pMessage As String, pNotification As LocalizedNotificationStructure)
        MyBase.New()
        Me.Type = pType
        Me.Message = pMessage
        Me.Notification = pNotification
    End Sub

    Public Sub New(pException As Exception)
        Me.New(pException.GetType().Name, pException.Message, pException.StackTrace)
    End Sub

#End Region

    Public Shared Function GetStackTrace(pException As System.Exception) As String
        Dim lException As System.Exception = pException
        Dim lReturnValue As String = String.Empty
        Dim lPrefix As String = String.Empty

        Do
            If lException Is Nothing Then
                Exit Do
            End If
            lReturnValue += lPrefix & lException.GetType().Name & ": " & lException.Message & System.Environment.NewLine & lException.StackTrace
            lPrefix = System.Environment.NewLine
            lException = lException.InnerException
        Loop
        Return lReturnValue
    End Function
End Class
