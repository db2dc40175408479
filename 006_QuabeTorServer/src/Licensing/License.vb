' Decides whether the server may use each kind of data source under a license. A datasource type
' maps to a package name. GetLicenseStatus looks that name up in the license's package list and
' checks the package's expiry. A package gets its name from its Guid in AllowedComponents when it
' is built through FromId. FromActivationCode is where a License would come from, but it refuses
' every code and returns Nothing, and a Nothing license yields NotInLicense for every package.
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Persistency
Imports System.Xml.Serialization

Namespace Licensing
  Friend Class License
#Region "Properties"
    Friend ReadOnly Property Serial As String
    Friend ReadOnly Property Licensee As String
    Friend ReadOnly Property ComputerName As String
    Friend ReadOnly Property ExpirationDateTimeUtc As Date
    ''' <summary>
    ''' Date.MaxValue marks a license without an expiry; any other value, including the default
    ''' Date.MinValue, counts as having one.
    ''' </summary>
    Friend ReadOnly Property HasExpiration As Boolean
      Get
        Return ExpirationDateTimeUtc <> Date.MaxValue
      End Get
    End Property
    Friend ReadOnly Property ParallelExecutions As Int16
    Friend ReadOnly Property Packages As List(Of LicensePackage)

#End Region
    Private Shared ReadOnly Property LogWriter As New RawLogWriter("")

    ''' <summary>
    ''' Reads the license that an activation code holds. The key that verifies a code is not part
    ''' of this project, so no code can be verified: every code is refused and Nothing returned.
    ''' </summary>
    Friend Shared Function FromActivationCode(pActivationCode As String) As License
      ' The licence is read every few seconds; the refusal is logged once per activation code.
      Dim lCode As String = If(pActivationCode, String.Empty)
      ' A Nothing code is stored as the empty string, so Nothing and "" count as the same code.
      ' The lock makes the compare-and-store on the shared field atomic, so two threads refusing
      ' the same new code log one warning between them.
      SyncLock _RefusalLogLock
        ' Only the most recently refused code is remembered: alternating between codes A and B
        ' logs a warning on every switch, while repeating A logs only once.
        If Not String.Equals(_LastRefusedActivationCode, lCode, StringComparison.Ordinal) Then
          _LastRefusedActivationCode = lCode
          LogWriter.WriteWarning("The activation code cannot be verified. No license is active.")
        End If
      End SyncLock
      Return Nothing
    End Function

    ''' <summary>
    ''' Guards _LastRefusedActivationCode, which all callers of FromActivationCode share.
    ''' </summary>
    Private Shared ReadOnly _RefusalLogLock As New Object
    Private Shared _LastRefusedActivationCode As String = Nothing

    ''' <summary>
    ''' A license is valid on the computer it was issued for and until it expires.
    ''' </summary>
    Friend Function IsValid() As Boolean
      ' Machine names compare ordinally ignoring case, so "SRV01" matches "srv01"; a mismatch
      ' returns False before the expiry is looked at.
      If Not String.Equals(Me.ComputerName, Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then Return False
      ' The expiry is inclusive: at exactly ExpirationDateTimeUtc the license is still valid, and
      ' one tick later it is not. Both sides of the comparison are UTC.
      Return Not Me.HasExpiration OrElse Date.UtcNow <= Me.ExpirationDateTimeUtc
    End Function

  End Class

  Friend Partial Class LicensePackage
    ''' <summary>
    ''' GetLicenseStatus matches these values against LicensePackage.Name by their string content,
    ''' not by which field holds them.
    ''' </summary>
    Friend Shared ReadOnly Package_Qlik As String = "QlikPack"
    Friend Shared ReadOnly Package_PowerBI As String = "PowerBIPack"
    Friend Shared ReadOnly Package_SQL As String = "SqlPack"
    Friend Shared ReadOnly Package_Snowflake As String = "OBBCPack"
    Friend Shared ReadOnly Package_BigQuery As String = "SnowflakePack"
    Friend Shared ReadOnly Package_ODBC As String = "BigQueryPack"
    ''' <summary>
    ''' Each package name maps to one Guid. The constructor finds the name with Single, which would
    ''' throw if two names shared a Guid.
    ''' </summary>
    Friend Shared ReadOnly AllowedComponents As New Dictionary(Of String, Guid) From {{Package_Qlik, New Guid("{4C294DD2-2BD4-4B88-A2BC-F8B1AAA7A956}")},
                                                                                       {Package_PowerBI, New Guid("{B5E0DAA1-E46F-4884-BA09-3EF557EEC5E2}")},
                                                                                       {Package_SQL, New Guid("{C214B49D-3C13-447C-8D16-6584919D6352}")},
                                                                                       {Package_Snowflake, New Guid("{2772195D-F28A-4425-B03E-5E1C3F974AA2}")},
                                                                                       {Package_BigQuery, New Guid("{2a4cb1e4-f40d-4bf2-817b-4b1671da5ff5}")},
                                                                                       {Package_ODBC, New Guid("{BEB35AE7-D0C9-48E6-AEA4-D41C1A6FCEF3}")}}
    Friend ReadOnly Property Id As Guid
    Friend ReadOnly Property Name As String
    ''' <summary>
    ''' Defaults to Date.MaxValue, meaning no expiry; the constructor keeps this default when no
    ''' expiry date is passed.
    ''' </summary>
    Friend ReadOnly Property ExpirationDateTimeUtc As Date = Date.MaxValue
    Friend ReadOnly Property HasExpiration As Boolean
      Get
        Return ExpirationDateTimeUtc <> Date.MaxValue
      End Get
    End Property
#Region "TrueChart package"
    Friend Shared ReadOnly Property CybeToTrueChart As LicensePackage
    Friend Shared ReadOnly Property Ks2Extensions2 As LicensePackage
#End Region


    ''' <summary>
    ''' Matching is by exact type, so a subclass of a listed datasource falls through to
    ''' NotInLicense. It covers the same thirteen types as IsLicenseableType, grouped by package.
    ''' </summary>
    Friend Shared Function GetLicenseStatusForType(pLicense As License, pType As Type) As LicensePackageStatus
      Select Case pType
        Case GetType(Entities.QlikSenseAppDatasource),
             GetType(Entities.QlikSenseServerAppDatasource),
             GetType(Entities.QlikSenseDesktopAppDatasource),
             GetType(Entities.QlikViewLocalDocumentDatasource),
             GetType(Entities.QlikViewServerDocumentDatasource),
             GetType(Entities.QlikSenseSaasAppDatasource)
          Return LicensePackage.GetLicenseStatus(pLicense, LicensePackage.Package_Qlik)
        Case GetType(Entities.PowerBiDatasource)
          Return LicensePackage.GetLicenseStatus(pLicense, LicensePackage.Package_PowerBI)
        Case GetType(Entities.OracleDatabaseDatasource),
             GetType(Entities.MicrosoftSqlServerDatabaseDatasource),
             GetType(Entities.MySqlDatabaseDatasource)
          Return LicensePackage.GetLicenseStatus(pLicense, LicensePackage.Package_SQL)
        Case GetType(Entities.OdbcDatasource)
          Return LicensePackage.GetLicenseStatus(pLicense, LicensePackage.Package_ODBC)
        Case GetType(Entities.SnowflakeDatabaseDatasource)
          Return LicensePackage.GetLicenseStatus(pLicense, LicensePackage.Package_Snowflake)
        Case GetType(Entities.BigQueryDatasource)
          Return LicensePackage.GetLicenseStatus(pLicense, LicensePackage.Package_BigQuery)
      End Select

      ' Any unlisted type, including Nothing, is reported as not licensed rather than raising an
      ' error.
      Return LicensePackageStatus.NotInLicense
    End Function

    ''' <summary>
    ''' Whether the license holds the named package and whether it has expired.
    ''' </summary>
    Friend Shared Function GetLicenseStatus(pLicense As License, pPackageName As String) As LicensePackageStatus
      ' A missing license or package list means nothing is licensed, which covers the Nothing that
      ' FromActivationCode returns.
      If pLicense Is Nothing OrElse pLicense.Packages Is Nothing Then Return LicensePackageStatus.NotInLicense
      ' Only the first package with a matching name counts, so a later duplicate entry with a
      ' later expiry is ignored. A package built from an unknown Guid has no Name and matches none
      ' of the package-name fields.
      Dim lPackage As LicensePackage = pLicense.Packages.FirstOrDefault(Function(pPackage) pPackage.Name = pPackageName)
      If lPackage Is Nothing Then Return LicensePackageStatus.NotInLicense
      ' Presence is checked before expiry, so a package that is listed but has an expiry before
      ' the current UTC time reports Expired rather than NotInLicense.
      If lPackage.HasExpired() Then Return LicensePackageStatus.Expired
      Return LicensePackageStatus.Licensed
    End Function

    ''' <summary>
    ''' Returns True exactly for the types that GetLicenseStatusForType maps to a package, using the
    ''' same exact-type matching.
    ''' </summary>
    Friend Shared Function IsLicenseableType(pType As Type) As Boolean
      Select Case pType
        Case GetType(Entities.QlikSenseAppDatasource),
             GetType(Entities.QlikSenseServerAppDatasource),
             GetType(Entities.QlikSenseDesktopAppDatasource),
             GetType(Entities.QlikViewLocalDocumentDatasource),
             GetType(Entities.QlikViewServerDocumentDatasource),
             GetType(Entities.QlikSenseSaasAppDatasource),
             GetType(Entities.PowerBiDatasource),
             GetType(Entities.OracleDatabaseDatasource),
             GetType(Entities.MicrosoftSqlServerDatabaseDatasource),
             GetType(Entities.MySqlDatabaseDatasource),
             GetType(Entities.OdbcDatasource),
             GetType(Entities.SnowflakeDatabaseDatasource),
             GetType(Entities.BigQueryDatasource)
          Return True
      End Select

      Return False
    End Function

    Friend Function HasExpired() As Boolean
      ' Date.MinValue is treated as no expiry as well; the Date.MaxValue default never compares as
      ' passed either.
      If ExpirationDateTimeUtc = Date.MinValue Then
        Return False
      End If

      ' Only strictly later than the expiry instant counts as expired, matching the inclusive
      ' check in License.IsValid.
      Return Date.UtcNow > Me.ExpirationDateTimeUtc
    End Function

    ''' <summary>
    ''' A Date parameter defaulting to Nothing receives Date.MinValue, so the check below leaves the
    ''' Date.MaxValue default in place when no expiry is given.
    ''' </summary>
    Private Sub New(pId As Guid, Optional pExpiryDateTimeUtc As Date = Nothing)
      Me.Id = pId
      ' Contains is checked first because Single throws when no entry matches; an unknown Guid
      ' leaves Name as Nothing.
      If AllowedComponents.Values.Contains(pId) Then Name = AllowedComponents.Single(Function(pAllowedComponent) pAllowedComponent.Value = pId).Key
      If Not (pExpiryDateTimeUtc = Nothing) Then Me.ExpirationDateTimeUtc = pExpiryDateTimeUtc
    End Sub

    ''' <summary>
    ''' The constructor is private, so this is how packages are built; FromId(id) without a date
    ''' gives a package with no expiry.
    ''' </summary>
    Friend Shared Function FromId(pId As Guid, Optional pExpiryDateTimeUtc As Date = Nothing) As LicensePackage
      Return New LicensePackage(pId, pExpiryDateTimeUtc)
    End Function

  End Class

End Namespace
