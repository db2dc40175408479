' License package outcomes; Licensed is set to 0, and the other three follow as 1 to 3.
Namespace Licensing
Public Enum LicensePackageStatus
  Licensed = 0
  Unlicensed
  Expired
  NotInLicense
End Enum
End Namespace
