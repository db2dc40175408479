Namespace Connectors.GoogleDrive

  ''' <summary>
  ''' The Google file type an upload is converted to; UnknownOrDontConvert keeps the file as it is.
  ''' </summary>
  Public Enum TargetGoogleDriveFileType As Byte
    UnknownOrDontConvert
    Spreadsheet
    Document
    Presentation
  End Enum

End Namespace
