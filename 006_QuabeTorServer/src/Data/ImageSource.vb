' Two image origins in one Byte: Uri is 0 and the default, AwsS3 is 1.
Namespace Data
Public Enum ImageSource As Byte

#Region "Values"

  Uri

  AwsS3

#End Region

End Enum
End Namespace
