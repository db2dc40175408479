''' <summary>
''' User entity with identity, contact, locale and sign-in details; every string defaults to empty
''' and Type defaults to StandardUser.
''' </summary>
Public Class UserStructure
	Inherits UserContainerStructure

    <InteropStructureProperty>
    Public Property Name As String = String.Empty

    <InteropStructureProperty>
    Public Property Type As UserType = UserType.StandardUser

    <InteropStructureProperty>
    Public Property MatchCode As String = String.Empty

    <InteropStructureProperty>
    Public Property Language As LanguageStructure = Nothing

	<InteropStructureProperty>
	Public Property EMailAddress As String = String.Empty

	<InteropStructureProperty>
	Public Property TimeZone As String = String.Empty

    <InteropStructureProperty>
    Public Property Culture As String = String.Empty


    ''' <summary>
    ''' Flag paired with WindowsAccountName below; they are separate properties, so nothing here
    ''' keeps them consistent.
    ''' </summary>
    <InteropStructureProperty>
    Public Property HasWindowsAccount As Boolean = False

    <InteropStructureProperty>
    Public Property WindowsAccountName As String = String.Empty


    ''' <summary>
    ''' Flag paired with CustomUsername and CustomPassword; the password is a plain String property.
    ''' </summary>
    <InteropStructureProperty>
    Public Property HasCustomCredentials As Boolean = False

    <InteropStructureProperty>
    Public Property CustomUsername As String = String.Empty

    <InteropStructureProperty>
    Public Property CustomPassword As String = String.Empty


End Class
