''' <summary>
''' StylePropertyStructure keeps an application mode and an optional expression, and each of its
''' four setter methods updates both together with a typed constant held by subclasses, which supply
''' a default through GetDefaultConstant. StyleApplicationSettingsStructure picks per mode between a
''' custom and a global style. The remaining classes carry SMTP server settings or wrap a single
''' file type or string value.
''' </summary>
Public Class Int16StylePropertyStructure
    Inherits TypedStylePropertyStructure(Of Int16)

    Public Sub New()

    End Sub

    Protected Overrides Function GetDefaultConstant() As Object
        ' The 0S literal boxes a Short zero, matching the Int16 type parameter; a plain 0 would
        ' box as Integer.
        Return 0S
    End Function
End Class

Public Class SmtpEMailServerStructure
    Inherits EMailServerStructure

    Public Sub New()

    End Sub

    <InteropStructureProperty(False)>
    Public Property Host As String = String.Empty

    ''' <summary>
    ''' Defaults to 25, the standard SMTP port.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property Port As Short = 25

    <InteropStructureProperty(False)>
    Public Property SecurityProtocol As NetworkSecurityProtocol = NetworkSecurityProtocol.None

    <InteropStructureProperty(False)>
    Public Property UseCredentials As Boolean = False

    <InteropStructureProperty(False)>
    Public Property Credentials As CredentialsStructure = Nothing
End Class

Public Class FileTypeStructure
    Inherits InteropStructure

    Public Sub New()

    End Sub

    Public Sub New(ByVal pValue As FileType)
        Value = pValue
    End Sub

    <InteropStructureProperty(False)>
    Public Property Value As FileType = FileType.AdobePdfDocument
End Class

Public Class StringStructure
    Inherits InteropStructure

    Public Sub New()

    End Sub

    Public Sub New(ByVal pValue As String)
        Value = pValue
    End Sub

    <InteropStructureProperty(False)>
    Public Property Value As String = String.Empty
End Class

Public Class StringStylePropertyStructure
    Inherits TypedStylePropertyStructure(Of String)

    Public Sub New()

    End Sub

    Protected Overrides Function GetDefaultConstant() As Object
        Return String.Empty
    End Function
End Class

Public MustInherit Class StyleApplicationSettingsStructure(Of TStyle As StyleStructure, TGlobalStyle As GlobalStyleStructure)
    Inherits EntityStructure

    Public Enum StyleApplicationMode As Byte
        DoNotSet
        KeepOriginal
        Custom
        GlobalStyle
    End Enum

    Protected Sub New()

    End Sub

    ''' <summary>
    ''' CustomStyle and GlobalStyle are independent properties, so both may hold values whatever the
    ''' mode.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property ApplicationMode As StyleApplicationMode = StyleApplicationMode.KeepOriginal

    <InteropStructureProperty(False)>
    Public Property CustomStyle As TStyle = Nothing

    <InteropStructureProperty(False)>
    Public Property GlobalStyle As TGlobalStyle = Nothing
End Class

Public MustInherit Class StylePropertyStructure
    Inherits EntityStructure

    Public Enum StylePropertyApplicationMode As Byte
        DoNotSet
        KeepOriginal
        Constant
        Expression
    End Enum

    ''' <summary>
    ''' Value the constant is reset to in every mode except Constant, e.g. 0S for Int16 or
    ''' String.Empty for strings.
    ''' </summary>
    Protected MustOverride Function GetDefaultConstant() As Object
    ''' <summary>
    ''' Subclasses store the value in their typed constant; every mode setter ends up calling this.
    ''' </summary>
    Protected MustOverride Sub SetConstantToObject(ByVal pValue As Object)

    Protected Sub New()

    End Sub

    <InteropStructureProperty(False)>
    Public Property ApplicationMode As StylePropertyApplicationMode = StylePropertyApplicationMode.KeepOriginal

    <InteropStructureProperty(False)>
    Public Property Expression As ExpressionStructure = Nothing

    ''' <summary>
    ''' Each Set method assigns the mode, clears or assigns Expression, and resets or assigns the
    ''' constant, so only data relevant to the current mode remains.
    ''' </summary>
    Public Sub SetDoNotSet()
        ApplicationMode = StylePropertyApplicationMode.DoNotSet
        Expression = Nothing

        SetConstantToDefaultValue()
    End Sub

    Public Sub SetKeepOriginal()
        ApplicationMode = StylePropertyApplicationMode.KeepOriginal
        Expression = Nothing

        SetConstantToDefaultValue()
    End Sub

    Public Sub SetConstant(ByVal pValue As Object)
        ApplicationMode = StylePropertyApplicationMode.Constant
        Expression = Nothing

        SetConstantToObject(pValue)
    End Sub

    ''' <summary>
    ''' The constant is reset alongside, e.g. an Int16 property holds 0 while in Expression mode.
    ''' </summary>
    Public Sub SetExpression(ByVal pExpression As ExpressionStructure)
        ApplicationMode = StylePropertyApplicationMode.Expression
        Expression = pExpression

        SetConstantToDefaultValue()
    End Sub

    Private Sub SetConstantToDefaultValue()
        SetConstantToObject(GetDefaultConstant())
    End Sub
End Class

Public MustInherit Class StyleStructure
    Inherits EntityStructure

    Protected Sub New()

    End Sub
End Class
